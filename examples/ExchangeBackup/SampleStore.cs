// Makes a small Exchange 2000/2003 organisation in the stand-ins' folders (ADODB.ExOLEDB.FolderStore
// and the directory beside it): domain example.com, the user John Doe with mailbox jdoe (Inbox with two
// messages, Contacts with a contact and a distribution list), the public folder Projects with a post,
// the address list All Users, and the mailbox store. Used by the example and by the tests.
using System;
using System.IO;
using ADODB;
using ADODB.ExOLEDB;

namespace ExchangeBackupExample
{
    public static class SampleStore
    {
        public const string Domain = "example.com";
        public const string Mailbox = "file://./backofficestorage/example.com/MBX/jdoe";
        public const string PublicStore = "file://./backofficestorage/example.com/public folders";
        public const string AllAddressLists = "CN=All Address Lists,CN=Address Lists Container,CN=Example Org,CN=Microsoft Exchange,CN=Services,CN=Configuration,DC=example,DC=com";
        public static readonly byte[][] ListMembers = { new byte[] { 1, 2, 3 }, new byte[] { 4, 5, 6, 7 } };

        /// <summary>Makes the store in root (emptied first) and points the stand-ins at it.</summary>
        public static void Create(string root)
        {
            if (Directory.Exists(root)) Directory.Delete(root, true);
            Environment.SetEnvironmentVariable(FolderStore.RootVariable, root);

            Entry("DC=com", "domainDNS");
            Entry("DC=example,DC=com", "domainDNS");
            Entry("CN=Users,DC=example,DC=com", "container");
            string mdb = "CN=Mailbox Store,CN=First Storage Group,CN=Configuration,DC=example,DC=com";
            Entry("CN=Configuration,DC=example,DC=com", "configuration");
            Entry("CN=First Storage Group,CN=Configuration,DC=example,DC=com", "msExchStorageGroup");
            Entry(mdb, "msExchPrivateMDB");
            PropertyBag user = Entry("CN=John Doe,CN=Users,DC=example,DC=com", "user",
                "name", "John Doe", "displayName", "John Doe", "sAMAccountName", "jdoe",
                "mail", "jdoe@example.com", "mailNickname", "jdoe", "homeMDB", mdb);
            Entry("CN=Services,CN=Configuration,DC=example,DC=com", "container");
            Entry("CN=Microsoft Exchange,CN=Services,CN=Configuration,DC=example,DC=com", "msExchConfigurationContainer");
            Entry("CN=Example Org,CN=Microsoft Exchange,CN=Services,CN=Configuration,DC=example,DC=com", "msExchOrganizationContainer");
            Entry("CN=Address Lists Container,CN=Example Org,CN=Microsoft Exchange,CN=Services,CN=Configuration,DC=example,DC=com", "msExchContainer");
            Entry(AllAddressLists, "addressBookContainer", "cn", "All Address Lists");
            Entry("CN=All Users," + AllAddressLists, "addressBookContainer", "cn", "All Users", "displayName", "All Users",
                "purportedSearch", "(&(objectClass=user)(mail=*))", "systemFlags", 1610612736);

            Directory.CreateDirectory(Path.Combine(root, Domain, "MBX", "jdoe"));
            Directory.CreateDirectory(Path.Combine(root, Domain, "public folders"));
            Folder(Mailbox + "/Inbox", "IPF.Note");
            Folder(Mailbox + "/Contacts", "IPF.Contact");
            Folder(PublicStore + "/Projects", "IPF.Note");
            Item(Mailbox + "/Inbox/Welcome.EML", "urn:content-classes:message", "IPM.Note", "Welcome", new DateTime(2024, 1, 2, 9, 0, 0, DateTimeKind.Utc));
            Item(Mailbox + "/Inbox/Report.EML", "urn:content-classes:message", "IPM.Note", "Monthly report", new DateTime(2024, 1, 3, 9, 0, 0, DateTimeKind.Utc));
            Item(Mailbox + "/Contacts/Jane Roe.EML", "urn:content-classes:person", "IPM.Contact", "Jane Roe", new DateTime(2024, 1, 4, 9, 0, 0, DateTimeKind.Utc));
            Item(Mailbox + "/Contacts/Team.EML", "urn:content-classes:group", "IPM.DistList", "Team", new DateTime(2024, 1, 5, 9, 0, 0, DateTimeKind.Utc));
            Item(PublicStore + "/Projects/Kickoff.EML", "urn:content-classes:message", "IPM.Post", "Kickoff", new DateTime(2024, 1, 6, 9, 0, 0, DateTimeKind.Utc));

            // the list's members are kept where only WebDAV reaches them, as on the server
            StoreLocation team = FolderStore.Locate(Mailbox + "/Contacts/Team.EML");
            PropertyBag stored = FolderStore.ReadStored(team);
            stored.Set(FolderStore.DlMembers, ListMembers);
            FolderStore.WriteStored(team, stored);
        }

        private static PropertyBag Entry(string dn, string objectClass, params object[] attributes)
        {
            string folder = Path.Combine(FolderStore.Root, "directory");
            string[] rdns = dn.Split(',');
            for (int i = rdns.Length - 1; i >= 0; i--) folder = Path.Combine(folder, rdns[i]);
            Directory.CreateDirectory(folder);
            PropertyBag bag = new PropertyBag();
            bag.Set("objectClass", new string[] { "top", objectClass });
            for (int i = 0; i < attributes.Length; i += 2) bag.Set((string)attributes[i], attributes[i + 1]);
            bag.Save(Path.Combine(folder, ".entry"));
            return bag;
        }

        private static void Folder(string url, string folderClass)
        {
            Connection conn = new Connection();
            conn.Provider = "ExOLEDB.DataSource";
            conn.Open(url, "", "", 0);
            Record folder = new Record();
            folder.Open(url, conn, ConnectModeEnum.adModeReadWrite, RecordCreateOptionsEnum.adCreateCollection, RecordOpenOptionsEnum.adOpenSource, null, null);
            folder.Fields["http://schemas.microsoft.com/exchange/outlookfolderclass"].Value = folderClass;
            folder.Fields.Update();
            folder.Close();
            conn.Close();
        }

        private static void Item(string url, string contentClass, string messageClass, string subject, DateTime received)
        {
            CDO.Item item = new CDO.ItemClass();
            item.ContentClass = contentClass;
            item.Fields["http://schemas.microsoft.com/exchange/outlookmessageclass"].Value = messageClass;
            item.Fields["urn:schemas:httpmail:subject"].Value = subject;
            item.Fields["urn:schemas:httpmail:datereceived"].Value = received;
            ADODB.Stream stream = item.GetStream();
            stream.WriteText("Subject: " + subject + "\r\nContent-Class: " + contentClass + "\r\n\r\n" + subject + " body\r\n", StreamWriteEnum.adWriteChar);
            stream.Close();
            item.DataSource.SaveTo(url, null, ConnectModeEnum.adModeWrite, RecordCreateOptionsEnum.adCreateOverwrite, RecordOpenOptionsEnum.adOpenSource, null, null);
        }
    }
}
