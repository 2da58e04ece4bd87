using System;
using System.Net;

namespace Melretro.RADIUS.Common
{
    public class LogEvent
    {
        private string _clientIP;
        private string _message;

        public string ClientIP
        { get { return _clientIP; } set { _clientIP = value; } }
        public string Message
        { get { return _message; } set { _message = value; } }

        public LogEvent(string clientIP, string message)
        {
            ClientIP = clientIP;
            Message = message;
        }

        public LogEvent(EndPoint client, string message)
        {
            if(client != null)
            {
                // Assumes the endpoint is an IPEndPoint; any other EndPoint type makes this cast
                // throw. A null client leaves ClientIP null.
                ClientIP = ((IPEndPoint)client).Address.ToString();
            }
            Message = message;
        }

        public override string ToString()
        {
            // Every "<ClientIP>" placeholder in the message is replaced with the client address.
            // The timestamp is local time at formatting, not at construction. A null Message
            // throws here.
            return String.Format("[{0}] {1}", DateTime.Now.ToString(), Message.Replace("<ClientIP>", ClientIP));
        }
    }
}
