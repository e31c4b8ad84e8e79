// Stands in for System.DirectoryServices.ActiveDirectory's Forest, Domain and DomainCollection, which Mono does not
// implement (Forest.GetCurrentForest throws NotImplementedException): compiled into 015 (a source type wins over
// System.DirectoryServices', CS0436). The current forest is the one domain of the Exchange stand-in's account
// (EXCHANGE_STANDIN_USER, domain\user); its domain controller answers LDAP where EXCHANGE_STANDIN_LDAP says
// (host:port, stubs/System.Management.Automation/Host/DirectoryServer.cs). Without them this machine is in no
// domain, and GetCurrentForest fails as it does on such a Windows machine.
using System.Collections;
using System.Linq;

namespace System.DirectoryServices.ActiveDirectory
{
    public class Forest
    {
        private Forest(Domain domain)
        {
            Name = domain.Name;
            Domains = new DomainCollection(domain);
        }

        public string Name { get; }
        public DomainCollection Domains { get; }

        public static Forest GetCurrentForest()
        {
            string account = Environment.GetEnvironmentVariable("EXCHANGE_STANDIN_USER");
            string controller = Environment.GetEnvironmentVariable("EXCHANGE_STANDIN_LDAP");
            if (string.IsNullOrEmpty(account) || !account.Contains("\\") || string.IsNullOrEmpty(controller))
                throw new ActiveDirectoryOperationException("Current security context is not associated with an Active Directory domain or forest.");
            return new Forest(new Domain(account.Split('\\')[0], controller));
        }
    }

    public class Domain
    {
        private readonly string m_Controller;

        internal Domain(string name, string controller)
        {
            Name = name;
            m_Controller = controller;
        }

        public string Name { get; }

        public DirectoryEntry GetDirectoryEntry()
        {
            return new DirectoryEntry("LDAP://" + m_Controller + "/" + string.Join(",", Name.Split('.').Select(p => "DC=" + p)));
        }
    }

    public class DomainCollection : ReadOnlyCollectionBase
    {
        internal DomainCollection(params Domain[] domains)
        {
            InnerList.AddRange(domains);
        }

        public Domain this[int index]
        {
            get { return (Domain)InnerList[index]; }
        }
    }
}
