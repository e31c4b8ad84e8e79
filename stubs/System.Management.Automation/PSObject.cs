// Stands in for Windows PowerShell's PSObject (with Members[name].Value), ErrorRecord, ErrorCategoryInfo and
// PSCredential: the members 015 calls. Objects the Exchange stand-in returns are property bags, as a remote
// (deserialized) Exchange object is.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Security;

namespace System.Management.Automation
{
    public class PSMemberInfo
    {
        internal PSMemberInfo(string name, object value)
        {
            Name = name;
            Value = value;
        }

        public string Name { get; }
        public object Value { get; set; }
    }

    public class PSMemberInfoCollection<T> : IEnumerable<T> where T : PSMemberInfo
    {
        private readonly List<T> m_Members = new List<T>();

        internal void Add(T member)
        {
            m_Members.Add(member);
        }

        /// <summary>The member of that name (any case), or null.</summary>
        public T this[string name]
        {
            get { return m_Members.FirstOrDefault(m => string.Equals(m.Name, name, StringComparison.OrdinalIgnoreCase)); }
        }

        public IEnumerator<T> GetEnumerator()
        {
            return m_Members.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    public class PSObject
    {
        internal PSObject(object baseObject = null)
        {
            BaseObject = baseObject;
        }

        internal object BaseObject { get; }

        public PSMemberInfoCollection<PSMemberInfo> Members { get; } = new PSMemberInfoCollection<PSMemberInfo>();

        internal PSObject With(string name, object value)
        {
            Members.Add(new PSMemberInfo(name, value));
            return this;
        }

        public override string ToString()
        {
            if (BaseObject != null) return BaseObject.ToString();
            return "@{" + string.Join("; ", Members.Select(m => m.Name + "=" + m.Value)) + "}";
        }
    }

    public enum ErrorCategory
    {
        NotSpecified = 0, InvalidArgument = 5, InvalidData = 6, InvalidOperation = 7, ObjectNotFound = 13,
        PermissionDenied = 18, ResourceExists = 20, ReadError = 22, WriteError = 23
    }

    public class ErrorCategoryInfo
    {
        internal ErrorCategoryInfo(ErrorCategory category, string reason)
        {
            Category = category;
            Reason = reason;
        }

        public ErrorCategory Category { get; }

        /// <summary>The short name of the exception's type, as a remote error record carries it.</summary>
        public string Reason { get; }
    }

    public class ErrorRecord
    {
        internal ErrorRecord(Exception exception, string reason, ErrorCategory category, object targetObject)
        {
            Exception = exception;
            CategoryInfo = new ErrorCategoryInfo(category, reason);
            TargetObject = targetObject;
        }

        public Exception Exception { get; }
        public ErrorCategoryInfo CategoryInfo { get; }
        public object TargetObject { get; }

        public override string ToString()
        {
            return Exception.Message;
        }
    }

    public sealed class PSCredential
    {
        public PSCredential(string userName, SecureString password)
        {
            UserName = userName;
            Password = password;
        }

        public string UserName { get; }
        public SecureString Password { get; }
    }
}
