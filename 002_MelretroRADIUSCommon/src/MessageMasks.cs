/*
 * Holds the fixed error-message prefix used when ProxyInfo.cfg fails to load.
 */
namespace Melretro.RADIUS.Common
{
    public static class MessageMasks
    {
        public const string PROXYINFO_ERROR = "ProxyInfo.cfg could not be loaded. ";
    }
}
