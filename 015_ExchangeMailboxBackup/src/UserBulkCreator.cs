/*
 * Builds test users in Active Directory and Exchange by running PowerShell commands through a
 * RemoteExec. CreateOUPS makes sure the ActiveDirectory module is loaded and the named
 * organizational unit exists, creating it if a one-level search finds none. CreateUsers loads the
 * Exchange snap-in, ensures the unit through ADStore, picks the first mailbox database and defines
 * a $password session variable. It then creates UserCount mailboxes with random names. Progress
 * goes both to the caller's TextWriter and to Mailbox.WriteLog, and errors inside CreateUsers are
 * logged and rethrown.
 */
using System;
using System.Collections.ObjectModel;
using System.Management.Automation;


namespace Exchange.Mailbox.Backup
{
    public class UserBulkCreator
    {
        private RemoteExec m_Exec;

        public UserBulkCreator(RemoteExec exec)
        {
            m_Exec = exec;
        }

        private const string AdObjectInstanceCmd = @"$domainObj = [ADSI]"" LDAP://{0}:389/ DC=demo, DC=com""";
        private const string AddOUCmd = @"$domainObj.Create(""OrganizationalUnit"",""ou=UsersTest"")";
        private const string AddOUUpdateCmd = @"$domainGroup.SetInfo()";

        private const string GetMailboxDatabase = "Get-MailboxDatabase";

        private const string GetModuleActiveDirectory = "Get-Module ActiveDirectory";
        private const string ImportModuleActiveDirectory = "Import-Module ActiveDirectory";

        /// <summary>
        /// The name goes inside a single-quoted filter, so it is passed through QuoteArg. It is
        /// matched with -like, so wildcard characters in it match other names. OneLevel searches
        /// only direct children, not deeper units.
        /// </summary>
        private const string GetADOrganizationalUnit = @"Get-ADOrganizationalUnit -Filter 'Name -like ""{0}""' -SearchScope OneLevel";

        /// <summary>
        /// This sets $password as a SecureString in the PowerShell session. CreateMailbox refers to
        /// it, so this command must run before any mailbox is created.
        /// </summary>
        private const string UsersPassword = "$password = convertto-securestring -String PASSWORD_PLACEHOLDER -AsPlainText -Force";

        private const string NewADOrganizationalUnit = "New-ADOrganizationalUnit '{0}'";

        private const string CreateMailbox = "New-Mailbox -UserPrincipalName '{0}@{1}' -Alias {0} -Database '{2}' -Name {0} -OrganizationalUnit '{3}' -Password $password -FirstName {0} -LastName {0} -DisplayName {0} -ResetPasswordOnNextLogon $false";

        //Commands

        private const string EXCHANGE_SNAPIN = @"Add-PSSnapin Microsoft.Exchange.Management.PowerShell.E2010";

        private static String QuoteArg(String value)
        {
            // Doubles each single quote, so O'Neil becomes O''Neil. It also doubles the curly
            // quotes U+2018 and U+2019, because PowerShell treats them as single-quote delimiters
            // too. A null stays null.
            return value == null ? value : value.Replace("'", "''").Replace("\u2018", "\u2018\u2018").Replace("\u2019", "\u2019\u2019");
        }

        public bool CreateOUPS(String OUName, String DomainName, int UserCount, System.IO.TextWriter outLog)
        {

            Mailbox.WriteLog("Calling CreateOUPS()...", 0);


            // This loads the system modules before the ActiveDirectory module check.
            m_Exec.ExecPWshellCommand("ImportSystemModules");

            outLog.WriteLine("Checking Active Directory powershell module.");
            Mailbox.WriteLog("Checking Active Directory powershell module.", 0);

            // A false result stops here, before any organizational unit query that needs the AD
            // cmdlets.
            if (CheckAndInstallActiveDirectoryModule())
            {

                outLog.WriteLine("Active Directory powershell module installed.");
                Mailbox.WriteLog("Active Directory powershell module installed.", 0);

            }
            else
            {

                outLog.WriteLine("Failed Active Directory powershell module installation. Make sure that the server have the Active Directory PowerShell Moduled Installed.");
                Mailbox.WriteLog("Failed Active Directory powershell module installation. Make sure that the server have the Active Directory PowerShell Moduled Installed.", 0);
                return false;

            }


            outLog.WriteLine("Checking if the Organizacional Unit {0} exist.", OUName);
            Mailbox.WriteLog("Checking if the Organizacional Unit " + OUName + " exist.", 0);
            Collection<PSObject> results = m_Exec.ExecPWshellCommand(String.Format(GetADOrganizationalUnit, QuoteArg(OUName)));


            // An empty search result means no matching unit exists at one level. Any hit, even a
            // wildcard match, skips creation.
            if ((results.Count == 0))
            {
                outLog.WriteLine("The Organizacional Unit {0} don't exist. Creating it ...", OUName);
                Mailbox.WriteLog("The Organizacional Unit " + OUName + " don't exist. Creating it ...", 0);

                results = m_Exec.ExecPWshellCommand(String.Format(NewADOrganizationalUnit, QuoteArg(OUName)));

                if (results.Count == 1)
                {
                    outLog.WriteLine("The Organizacional Unit {0} created", OUName);
                    Mailbox.WriteLog("The Organizacional Unit " + OUName + " created", 0);
                }
                return true;
            }


            return true;
        }

        /// <summary>
        /// Creates UserCount mailboxes. With zero or a negative count, the loop creates none but
        /// the unit, database and password steps still run.
        /// </summary>
        public void CreateUsers(String OUName, String DomainName, int UserCount, System.IO.TextWriter outLog)
        {
            Mailbox.WriteLog("Calling CreateUsers()...", 0);

            Mailbox.WriteLog("Calling CreateUsers()...", 0);

            Mailbox.WriteLog("OUName : " + OUName, 0);
            Mailbox.WriteLog("DomainName : " + DomainName, 0);
            Mailbox.WriteLog("UserCount : " + UserCount, 0);

            try{

            outLog.WriteLine("Importing exchange snapin powershell modules...");
            Mailbox.WriteLog("Importing exchange snapin powershell modules...", 0);
            m_Exec.ExecPWshellCommand(EXCHANGE_SNAPIN);

            outLog.WriteLine("Organizacional Unit {0}. Creating it ...", OUName);
            Mailbox.WriteLog("Organizacional Unit " + OUName + ". Creating it ...", 0);

            // When ADStore reports failure, the method returns without throwing and creates no
            // users.
            if (!ADStore.Intance.CreateOUInRoot(OUName))
            {
                outLog.WriteLine("Fail creating the Organizacional Unit {0}", OUName);
                Mailbox.WriteLog("Fail creating the Organizacional Unit " + OUName, 0);
                return;
            }

            outLog.WriteLine("Organizacional Unit {0} created or already exist.", OUName);
            Mailbox.WriteLog("Organizacional Unit " + OUName + " created or already exist.", 0);

            outLog.WriteLine("Getting MailBox database");
            Mailbox.WriteLog("Getting MailBox database." , 0);
            String mbDbName = GetMailboxDataBaseName();
            Mailbox.WriteLog("mbx : " + mbDbName, 0);

            outLog.WriteLine("MailBox database used to create users will be: {0}", mbDbName);
            Mailbox.WriteLog("MailBox database used to create users will be: " + mbDbName, 0);


            Mailbox.WriteLog("UsersPassword : ******", 0);

            m_Exec.ExecPWshellCommand(UsersPassword);



            outLog.WriteLine("Creating {0} users and mailboxes...", UserCount);
            Mailbox.WriteLog("UsersPassword : ******", 0);

            // Each name is the prefix, an underscore and a fresh GUID in its 36-character
            // hyphenated form. Repeated runs therefore do not collide on names.
            String userPrefix = "John";

            for (int i = 0; i < UserCount; i++)
            {
                Guid g = System.Guid.NewGuid();

                String userName = userPrefix + "_" + g.ToString();
                Mailbox.WriteLog("UserName : " + userName, 0);

                String createCmd = String.Format(CreateMailbox, userName , QuoteArg(DomainName) , QuoteArg(mbDbName) , QuoteArg(OUName) );
                Mailbox.WriteLog("createCmd : " + createCmd, 0);

                Collection<PSObject> results = m_Exec.ExecPWshellCommand(createCmd);

                // A creation that returns anything other than one object is just not reported as
                // created. The loop goes on to the next user.
                if (results.Count == 1)
                {
                    outLog.WriteLine("Created user {0}", userName);
                    Mailbox.WriteLog("Created user " +  userName, 0);
                }

            }


        }
            catch (Exception e)
            {
                Mailbox.WriteLog("Error in CreateUsers(). Err --- " + e.Message.ToString(), 0);
                throw e;
            }

        }

        /// <summary>
        /// Imports the module only when Get-Module lists none loaded, then checks again. Success
        /// requires exactly one loaded entry.
        /// </summary>
        private bool CheckAndInstallActiveDirectoryModule()
        {

            Mailbox.WriteLog("Error in CheckAndInstallActiveDirectoryModule().", 0);
            Collection<PSObject> results = m_Exec.ExecPWshellCommand(GetModuleActiveDirectory);

            if (results.Count == 0)
            {
                m_Exec.ExecPWshellCommand(ImportModuleActiveDirectory);
            }

            results = m_Exec.ExecPWshellCommand(GetModuleActiveDirectory);

            return (results.Count == 1);

        }

        /// <summary>
        /// When several databases exist, the first one returned is used. When none exist, it
        /// throws, and CreateUsers logs and rethrows that.
        /// </summary>
        private String GetMailboxDataBaseName()
        {
            Mailbox.WriteLog("Error in GetMailboxDataBaseName().", 0);
            Collection<PSObject> results = m_Exec.ExecExchangeCommand(GetMailboxDatabase);

            if (results.Count == 0 )
            {
                Mailbox.WriteLog("Unable to get a mailbox database where the users will be created.", 0);
                throw new Exception("Unable to get a mailbox database where the users will be created.");
              
            }
            return (results[0].Members["Name"].Value as String);
        }
    }


     
}
