// Stand-in for CDO for Exchange Management (CDOEXM) COM interop: IMailboxStore, the interface a
// directory user object offers (DirectoryEntry.NativeObject) to be given a mailbox.
namespace CDOEXM
{
    public interface IMailboxStore
    {
        /// <summary>Gives the user a mailbox in the mailbox store (private MDB) named by its distinguished name.</summary>
        void CreateMailbox(string HomeMDBURL);
    }
}
