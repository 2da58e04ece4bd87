/*
 * Creates, configures and deletes an IIS virtual directory through DirectoryServices entries under
 * IISPath. CreateVirtual adds or opens the child named Virtual and keeps it in VDir. It then
 * commits and calls SaveVirtualDirectory, which writes the path, application, friendly name,
 * default document and authentication flags. Caught failures set ErrorMessage and return false,
 * and create and delete first clear it through SetError(null).
 */
using System;
using System.DirectoryServices;
using System.Management;

namespace Melretro.RADIUS.Common
{
	public class VirtualDirectory
	{
		public string Virtual;
		public string FriendlyName;
		public string Path;
		public string IISPath;
		public string ApplicationPool;
		public bool AuthNTLM;
		public bool AuthAnonymous;
		public bool AuthBasic;
		public string DefaultDocuments;
		public string DomainName;
		public DirectoryEntry VDir;
		public string ErrorMessage;

		public VirtualDirectory()
		{
			this.Virtual = "";
			this.FriendlyName = "";
			this.Path = "";
			this.IISPath = "IIS_PATH";
			this.ApplicationPool = "";
			this.AuthNTLM = true;
			this.AuthAnonymous = true;
			this.AuthBasic = true;
			this.DefaultDocuments = "DEFAULT_DOCUMENTS";
			this.DomainName = "DOMAIN_NAME";
			this.ErrorMessage = "";
		}

		public bool CreateVirtual()
		{
			DirectoryEntry root = null;
			SetError(null);
			root = new DirectoryEntry(this.IISPath);
			if (root == null)
			{
				this.SetError("Base application not found.");
				return false;
			}
			try
			{
				// If the add throws, the fallback opens the entry at IISPath/Virtual instead, so
				// an existing directory is reconfigured.
				this.VDir = (DirectoryEntry)root.Children.Add(this.Virtual, "IIsWebVirtualDir");
			}
			catch
			{
				try
				{
					this.VDir = new DirectoryEntry(this.IISPath + "/" + this.Virtual);
				}
				catch
				{
				}
			}
			if (this.VDir == null)
			{
				this.SetError("No directory can be found in the application.");
				root.Dispose();
				return false;
			}
			// The root is committed first to persist the new child; then the child is committed
			// and its settings are saved.
			root.CommitChanges();
			root.Dispose();
			this.VDir.CommitChanges();
			return this.SaveVirtualDirectory();
		}

		/// <summary>
		/// Requires VDir to be set. Only the path write is guarded; later failures throw to the
		/// caller.
		/// </summary>
		public bool SaveVirtualDirectory()
		{
			PropertyCollection properties = this.VDir.Properties;
			try
			{
				properties["Path"].Value = this.Path;
			}
			catch (Exception ex)
			{
				this.SetError("The following error was reported: " + ex.Message);
				return false;
			}
			// Turns the directory into an application after Path is written and before the
			// AppFriendlyName property is set.
			this.VDir.Invoke("AppCreate", true);
			// With no friendly name, the virtual name is the friendly name.
			if (this.FriendlyName != "")
			{
				this.VDir.Properties["AppFriendlyName"].Value = this.FriendlyName;
			}
			else
			{
				this.VDir.Properties["AppFriendlyName"].Value = this.Virtual;
			}
			if (this.DefaultDocuments != "")
			{
				this.VDir.Properties["DefaultDoc"].Value = this.DefaultDocuments;
			}
			// Each enabled scheme adds its bit: anonymous is 1, basic is 2 and NTLM is 4. With all
			// three on (the constructor defaults) the value is 7, and basic alone gives 2.
			int flags = 0;
			if (this.AuthAnonymous)
			{
				flags = 1;
			}
			if (this.AuthBasic)
			{
				flags += 2;
			}
			if (this.AuthNTLM)
			{
				flags += 4;
			}
			properties["AuthFlags"].Value = flags;
			this.VDir.CommitChanges();
			return true;
		}

		protected void SetError(string ErrorMessage)
		{
			if (ErrorMessage == null)
			{
				this.ErrorMessage = "";
			}
			else
			{
				this.ErrorMessage = ErrorMessage;
			}
		}

		public bool DeleteVirtual()
		{
			SetError(null);
			DirectoryEntry root = new DirectoryEntry(this.IISPath);
			if (root == null)
			{
				SetError("No application configuration found.");
				return false;
			}
			// Looks for the first child whose Name equals Virtual, deletes it through the root and
			// disposes each entry it visits. It returns true even when no child matched.
			foreach (DirectoryEntry entry in root.Children)
			{
				if (entry.Name == this.Virtual)
				{
					root.Invoke("Delete", new string[]
					{
						entry.SchemaClassName,
						this.Virtual
					});
					root.CommitChanges();
					entry.Dispose();
					break;
				}
				entry.Dispose();
			}
			root.Dispose();
			return true;
		}
	}
}
