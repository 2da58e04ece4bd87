namespace Melretro.RADIUS.Service
{
    /// <summary>
    /// OriginIP is stored by reference, not copied. Both authenticators start equal to the given
    /// one; a shorter value leaves the rest zero.
    /// </summary>
    internal class RequestOrigin
    {
        public byte[] OriginIP;
        public int OriginPort;
        public byte[] Authenticator = new byte[0x10];
        public byte[] OriginalAuthenticator = new byte[0x10];

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public RequestOrigin(byte[] OriginIP, int OriginPort, byte[] Authenticator)
        {
            Counters.MetricsHelper.Initialize();
            this.OriginIP = OriginIP;
            this.OriginPort = OriginPort;
            // Input longer than 16 bytes throws; shorter input leaves trailing zeros. Copying
            // keeps the caller's array unshared.
            System.Array.Copy(Authenticator, this.Authenticator, Authenticator.Length);
            System.Array.Copy(Authenticator, this.OriginalAuthenticator, Authenticator.Length);
        }
    }
}
