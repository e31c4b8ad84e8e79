// Part of the System.DirectoryServices stand-in: what a user object offers through
// DirectoryEntry.NativeObject for CDOEXM.IMailboxStore. CreateMailbox sets the user's homeMDB
// (and mailNickname when it has none) and makes the mailbox's root folder in the Exchange store
// kept in folders: file://./backofficestorage/{domain}/MBX/{mailNickname}.
using System;
using System.Collections.Generic;
using ADODB.ExOLEDB;

namespace System.DirectoryServices
{
    internal sealed class MailboxStore : CDOEXM.IMailboxStore, ComStandIn.IComObject
    {
        private readonly DirectoryEntry _user;

        public MailboxStore(DirectoryEntry user) { _user = user; }

        public void CreateMailbox(string HomeMDBURL)
        {
            if (!DirectoryStore.Exists(DirectoryStore.DnOf(HomeMDBURL)))
                throw DirectoryStore.NoSuchObject(HomeMDBURL);
            PropertyBag bag = _user.Properties.Bag;
            bag.Set("homeMDB", DirectoryStore.DnOf(HomeMDBURL));
            if (bag.Get("mailNickname") is DBNull)
                bag.Set("mailNickname", bag.Get("sAMAccountName") is DBNull ? _user.Name.Substring(_user.Name.IndexOf('=') + 1) : bag.Get("sAMAccountName"));
            _user.CommitChanges();
            List<string> dcs = new List<string>();
            foreach (string rdn in DirectoryStore.Rdns(_user.Dn))
                if (rdn.StartsWith("DC=", StringComparison.OrdinalIgnoreCase)) dcs.Add(rdn.Substring(3));
            StoreLocation mailbox = FolderStore.Locate(FolderStore.UrlPrefix + string.Join(".", dcs.ToArray()) + "/MBX/" + bag.Get("mailNickname"));
            if (!mailbox.Exists)
            {
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(mailbox.DiskPath));
                FolderStore.CreateFolder(mailbox);
            }
        }
    }
}
