using System;
using System.DirectoryServices;
using CDO;
using ADODB;
using CDOEXM;

namespace ExchangeBackup
{
	/// <summary>
	/// Summary description for MailboxRestorer.
	/// </summary>
	public class MailBoxRestorer : IRestorer
	{
		private Session _session;
		private Metadata _metadata;
		private string _BackupPath;

		public event RestorerItemFailedEventHandler RestoreItemFailed; 

		public MailBoxRestorer()
		{
		}

		public void Restore(RestoreMode mode)
		{
		}

		public void Init(string backupPath, Metadata metadata, Session session)
		{
			_session = session;
			_metadata = metadata;
			_BackupPath = backupPath;
		}

		public bool DirectoryExist()
		{
			DirectorySearcher search = new DirectorySearcher();

			// define search root
			search.SearchRoot = _session.ActiveDirectoryObject;
			// set search filter to current UID
			string aduid = _metadata.Href;
			if (aduid.IndexOf("@") < 0) 
			{
				aduid += "@" + _session.Domain;
			}
			search.Filter = string.Format("(&(objectClass=user)(mail={0}))", aduid);
			SearchResult result = search.FindOne();
			if (result != null)
			{
				return true;
			}
			else
			{
				return false;
			}
		}

		public void CreateDirectory()
		{
			// create directory entry to browse AD
			DirectoryEntry entry;
			// setup search
			DirectorySearcher search = new DirectorySearcher();

			// define search root
			search.SearchRoot = _session.ActiveDirectoryObject;
			// set search filter to current UID
			search.Filter = string.Format("(&(objectClass=user)(name={0}))", _metadata.GetProperty("name"));
			// execute search
			SearchResult result = search.FindOne();
			// check for user found
			if (result == null)
			{
				//user notfound need to throw exeption
				throw new RestorerCreateDirectoryException("Can't create malbox, because user" + _metadata.GetProperty("name") + " not exist", "MailBox");
			}
			
			//get user directory entry
			entry = result.GetDirectoryEntry();

			//create mailbox		
			IMailboxStore store = (IMailboxStore)entry.NativeObject;
			store.CreateMailbox(_session.HomeMDB);

			//if multidomain mail box
			string mailBoxName;
			string mailBoxDomain;
			string mailBoxStorePath;
			if (_metadata.Href.IndexOf("@") > 0) 
			{
				mailBoxName = _metadata.Href.Substring(0, _metadata.Href.IndexOf("@"));
				mailBoxDomain = _metadata.Href.Substring(_metadata.Href.IndexOf("@") + 1);
				mailBoxStorePath = string.Format("file://backofficestorage/{0}/MBX/{1}/", mailBoxDomain, mailBoxName);
			}
			else
			{
				mailBoxName = _metadata.Href;
				mailBoxDomain = _session.Domain;
				mailBoxStorePath = _session.MailBoxStorePath + "/" + _metadata.Href + "/";
			}

			entry.Properties["mail"].Value = mailBoxName + "@" + mailBoxDomain;
			entry.CommitChanges();

			mailBoxName = entry.Properties["mailnickname"].Value.ToString();

            string smtpAddress = entry.Properties["mail"].Value.ToString();

				
			entry.Close();

			// setup smtp service for mailbox restore
			System.Web.Mail.SmtpMail.SmtpServer = System.Environment.MachineName;
			// setup message
			System.Web.Mail.MailMessage message = new System.Web.Mail.MailMessage();
			// setup sender
			message.From = _session.User + "@" + _session.Domain;
			// setup reciever
			message.To = smtpAddress;
			message.Subject = "test message";
			// setup authenticatin
			message.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate", "1");
			message.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendusername", _session.User);
			message.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendpassword", _session.Password);
			// send test message
			bool success = false;
			int maxTry  = 6; //waits for up to 3minutes for resource creation
			while (!success)
			{
                IFolder folder = new FolderClass();
				try 
				{
					System.Web.Mail.SmtpMail.Send(message);
					// wait some seconds
					System.Threading.Thread.Sleep(30000);
					// try open store root for mailbox
					folder.DataSource.Open(mailBoxStorePath, null, ADODB.ConnectModeEnum.adModeRead, ADODB.RecordCreateOptionsEnum.adFailIfNotExists, ADODB.RecordOpenOptionsEnum.adOpenSource, _session.User, _session.Password);     
					// mailbox exist
					success = true;
				}
				catch (Exception err)
				{
					if ((maxTry = maxTry -1) < 0)
						throw new RestorerCreateDirectoryException("Failed to create mailbox.Timeout","mailboxPath",err);
				}
				finally 
				{
					System.Runtime.InteropServices.Marshal.ReleaseComObject(folder);
				}
			}
		}

		public Metadata Metadata
		{
			get
			{
				return _metadata;
			}
		}
	}
}
