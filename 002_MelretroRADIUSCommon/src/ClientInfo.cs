/*
 * Holds a client's IP string, shared secret and incoming port. The secret can also be read as
 * bytes, and Clone builds a separate instance from the three values.
 */
using System.Xml.Serialization;

namespace Melretro.RADIUS.Common
{
	public class ClientInfo
	{
		private string _IP;

		private string _Secret;

		private int _IncomingPort;

		public string IP
		{
			get
			{
				return this._IP;
			}
			set
			{
				this._IP = value;
			}
		}

		public string Secret
		{
			get
			{
				return this._Secret;
			}
			set
			{
				this._Secret = value;
			}
		}

		public int IncomingPort
		{
			get
			{
				return this._IncomingPort;
			}
			set
			{
				this._IncomingPort = value;
			}
		}

		public ClientInfo()
		{
		}

		public ClientInfo(string ip, string secret, int incomingPort)
		{
			this.IP = ip;
			this.Secret = secret;
			this.IncomingPort = incomingPort;
		}

		/// <summary>
		/// Recomputed from Secret on every read, so it always reflects the current Secret.
		/// </summary>
		public byte[] SecretBytes
		{
			get
			{
				return ByteUtils.StringToByte(this.Secret);
			}
		}

		public ClientInfo Clone()
		{
			return new ClientInfo(this.IP, this.Secret, this.IncomingPort);
		}
	}
}
