#region using

using Melretro.RADIUS.Common;

#endregion

#region namespace CallaVel

namespace CallaVel
{
    #region AppInitializer class

    static class AppInitializer
    {
        public static void Initialize()
        {
            // The first use of Settings loads the service's settings file from this folder, or
            // writes the defaults there when it is missing.
            Settings settings = Settings.Instance;
        }
    }

    #endregion
}

#endregion
