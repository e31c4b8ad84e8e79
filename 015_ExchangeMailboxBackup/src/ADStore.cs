/*
 * Reads and writes Active Directory through DirectoryEntry objects. It lists the current forest's
 * domains and treats the first one as the root where organizational units are created. It collects
 * entries of a given schema class, either one level deep or recursively, and follows memberOf
 * values to find group memberships, optionally through nested groups. It also turns an account
 * name into a full LDAP URI. FirstDomain backs both OU methods, and EscapeLdapFilterValue prepares
 * the value that FindUser puts into its search filter.
 */
using System;
using System.Collections.Generic;
using System.DirectoryServices;
using System.Collections;
using System.DirectoryServices.ActiveDirectory;
using System.Text;

namespace Exchange.Mailbox.Backup
{
    public class ADStore
    {
        /// <summary>
        /// Shared instance; the class has no instance fields, so every instance behaves the same.
        /// </summary>
        public static readonly ADStore Intance = new ADStore();

        /// <summary>
        /// Returns one entry per domain of the current context's forest, in the order the
        /// DomainCollection yields them. The list is empty when there are no domains.
        /// </summary>
        public static List<DirectoryEntry> EnumerateDomains()
        {
            List<DirectoryEntry> domainRoots = new List<DirectoryEntry>();

            Forest thisForest = Forest.GetCurrentForest();
            DomainCollection domains = thisForest.Domains;
            foreach (Domain domain in domains)
            {
                domainRoots.Add(domain.GetDirectoryEntry());
            }

            return domainRoots;
        }

        /// <summary>
        /// Adds the OU directly under FirstDomain and commits it. Unlike CreateOUInRoot, it neither
        /// checks whether the OU already exists nor catches directory errors.
        /// </summary>
        public void AddOUToRoot(string name)
        {
            DirectoryEntry child = FirstDomain.Children.Add("OU=" + name, "OrganizationalUnit");
            child.CommitChanges();
        }


        /// <summary>
        /// Looks only at the immediate children of LdapPath. The class comparison ignores case
        /// through ToLower, so "User" matches a child whose class is "user". A null path returns
        /// null rather than an empty list.
        /// </summary>
        public List<DirectoryEntry> AllADObjectsByClassType(string LdapPath, string schemaClassName)
        {
            if (LdapPath != null)
            {
                List<DirectoryEntry> objectList = new List<DirectoryEntry>();
                DirectoryEntry de = new DirectoryEntry(LdapPath);

                foreach (DirectoryEntry child in de.Children)
                {
                    string schemaName = child.SchemaClassName;
                    if (schemaName.ToLower().Equals(schemaClassName.ToLower()))
                    {
                        objectList.Add(child);
                    }
                }
                return objectList;
            }
            return null;
        }

        /// <summary>
        /// Every read runs EnumerateDomains again. Callers that read it several times get separate
        /// DirectoryEntry objects.
        /// </summary>
        public DirectoryEntry FirstDomain
        {
            get
            {
                List<DirectoryEntry> domains = EnumerateDomains();
                if (domains.Count == 0)
                {
                    return null;
                }

                return domains[0];
            }
        }

        /// <summary>
        /// Returns true when the OU exists or could be created. Find throws when the OU is missing,
        /// and the catch creates it only for that one error code. Any other COM error code falls
        /// through to the second Find, which then decides the result. Exceptions of other types
        /// from the first block propagate to the caller.
        /// </summary>
        public bool CreateOUInRoot(string name)
        {
            try
            {
                if (FirstDomain == null)
                {
                    return false;
                }
                FirstDomain.Children.Find("OU=" + name, "OrganizationalUnit");
                return true;
            }
            catch (DirectoryServicesCOMException ex)
            {
                // if the operation failed because no object was found, create it
                if (ex.ErrorCode == -2147016656)
                {
                    DirectoryEntry child = FirstDomain.Children.Add("OU=" + name, "OrganizationalUnit");
                    child.CommitChanges();
                }
            }
            // Confirms that the OU can now be found. Any exception here yields false.
            try
            {
                FirstDomain.Children.Find("OU=" + name, "OrganizationalUnit");
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Depth-first search that appends matches to the caller's list, each parent before its
        /// descendants. The starting entry itself is never tested, only its descendants.
        /// </summary>
        public void AllADObjectsByClassType(DirectoryEntry de, string schemaClassName, ref List<DirectoryEntry> objectList)
        {
            if (de.Children != null)
            {
                foreach (DirectoryEntry child in de.Children)
                {
                    string schemaName = child.SchemaClassName;
                    if (schemaName.ToLower().Equals(schemaClassName.ToLower()))
                    {
                        objectList.Add(child);
                    }
                    // Recurses into every child whether or not it matched, so matches nested under
                    // containers of other classes are still found.
                    AllADObjectsByClassType(child, schemaClassName, ref objectList);
                }
            }
        }

        /// <summary>
        /// Returns the memberOf values as strings. With recursive set, each group's own memberOf
        /// values are followed too, which adds nested groups.
        /// </summary>
        public ArrayList Groups(string userDn, bool recursive)
        {
            ArrayList groupMemberships = new ArrayList();
            return AttributeValuesMultiString("memberOf", userDn, groupMemberships, recursive);
        }

        private string AttributeValuesSingleString(string attributeName, string objectDn)
        {
            string strValue;

            // Reads one attribute of the object and converts it to a string. The entry is closed
            // and disposed before the value is returned.
            DirectoryEntry ent = new DirectoryEntry(objectDn);

            strValue = ent.Properties[attributeName].Value.ToString();

            ent.Close();
            ent.Dispose();

            return strValue;
        }

        /// <summary>
        /// Accumulates into valuesCollection. The Contains check skips duplicates, which also ends
        /// recursion through cyclic memberships. Example: user U is in A, A is in B, and B is in A.
        /// U adds A, A adds B, and B finds A already present, so the recursion stops.
        /// </summary>
        private ArrayList AttributeValuesMultiString(string attributeName, string objectDn, ArrayList valuesCollection, bool recursive)
        {
            DirectoryEntry ent = new DirectoryEntry(objectDn);
            PropertyValueCollection ValueCollection = ent.Properties[attributeName];
            IEnumerator en = ValueCollection.GetEnumerator();
            while (en.MoveNext())
            {
                if (en.Current != null)
                {
                    if (!valuesCollection.Contains(en.Current.ToString()))
                    {
                        valuesCollection.Add(en.Current.ToString());
                        if (recursive)
                        {
                            AttributeValuesMultiString(attributeName, "LDAP://" + en.Current.ToString(), valuesCollection, true);
                        }
                    }
                }
            }
            ent.Close();
            ent.Dispose();
            return valuesCollection;
        }

        public Uri FindUser(string userAccount, DirectoryEntry root)
        {
            DirectorySearcher searcher = new DirectorySearcher(root);

            String acc = userAccount.Substring(userAccount.IndexOf("\\") + 1);
            searcher.Filter = "(SAMAccountName=" + EscapeLdapFilterValue(acc) + ")";
            searcher.PropertiesToLoad.Add("distinguishedName");

            // Searches beneath root and loads only distinguishedName. When nothing matches, the
            // method returns null.
            SearchResult result = searcher.FindOne();

            if (result != null)
            {
                // This variable holds the distinguish name (Org -> Users), it is appended to the LDAP String
                string dname = result.Properties["distinguishedName"][0].ToString();

                // We need to prepend the fully qualified server name
                Uri ld = new Uri(root.Path);
                string ldap = root.Path.Replace(ld.PathAndQuery, "");

                // This is the complete LDAP string to the user object
                return new Uri(ldap + "/" + dname);
            }
            return null;
        }

        /// <summary>
        /// Replaces each of the five filter-special characters with a backslash and two hex digits,
        /// one character at a time, so an added backslash is never escaped again. Example: "x(y)*"
        /// becomes "x\28y\29\2a".
        /// </summary>
        private static string EscapeLdapFilterValue(string value)
        {
            StringBuilder escaped = new StringBuilder();
            foreach (char ch in value)
            {
                switch (ch)
                {
                    case '\\':
                        escaped.Append("\\5c");
                        break;
                    case '*':
                        escaped.Append("\\2a");
                        break;
                    case '(':
                        escaped.Append("\\28");
                        break;
                    case ')':
                        escaped.Append("\\29");
                        break;
                    case '\0':
                        escaped.Append("\\00");
                        break;
                    default:
                        escaped.Append(ch);
                        break;
                }
            }
            return escaped.ToString();
        }
    }
}
