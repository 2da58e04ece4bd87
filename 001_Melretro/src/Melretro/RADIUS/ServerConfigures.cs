namespace Melretro.RADIUS
{
    /// <summary>
    /// Constants of the licence this build checks.
    /// </summary>
    public static class ServerConfigures
    {
        // The file the registration wizard writes, read from the service's folder.
        public const string LicenseFile = "MelretroLicense.key";

        // The customer this build is licensed to (field 2 of the licence).
        public const string LISENCE_Customer = "Melretro";
    }
}
