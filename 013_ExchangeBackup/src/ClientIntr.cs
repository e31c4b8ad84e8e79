/*
 * Navigates the session's three roots (MailBoxes, Address Lists, Public Folders) to list child
 * names for display and to locate and back up a chosen node. getNodes resolves a '/'-separated
 * path level by level and returns the names under the last node it resolved. checkNode resolves a
 * backslash-separated path instead, starting from the deepest ancestor cached in the caller's
 * tempStor list (found by checkEntry) or from a scan of the root. It hands the node to
 * BackupManager.ExBackup. Session progress counters and SessionError carry status back to the
 * caller. FirstLevel and upFolderLevel do the path trimming both walks rely on.
 */
using System;
using System.Web;
using System.Collections;
using Microsoft.Win32;

namespace ExchangeBackup
{
    public class ClientIntr
    {
        private Session _session;
        private string clError = "test";
        
        public ClientIntr()
        {

        }

        public ClientIntr(Session _sess)
        {
            _session = _sess;
        }

        public string ClientError
        {
            get
            {
                return clError;
            }

        }
        
        public string getTstStr()
        {
            return "Did you get this?";
        }
        
        /// <summary>
        /// Value type for one tree node: nodeType names its root, tag holds the directory object,
        /// and path is its backslash-separated name from the root. checkEntry reports "not cached"
        /// with a NodeState whose nodeType is null. Being a struct, each copy added to an ArrayList
        /// is a boxed snapshot, so later changes to a local NodeState don't alter stored entries.
        /// </summary>
        public struct NodeState
        {
            public string nodeType;
            public Object tag;
            public string path;
        };
       
        /// <summary>
        /// With an empty strNodeName it collects every child's Name. With any other name it
        /// collects nothing and instead points retDir at the child with that Name (the last one, if
        /// several match). retDir is left untouched when no child matches.
        /// </summary>
        public static ArrayList getIDirectories(IDirectories rootDir, string strNodeName, ref IDirectory retDir)
        {
            ArrayList dAlist = new ArrayList();
		

            
                
          
                foreach (IDirectory IBO in rootDir)
                {
                    if (strNodeName == "")
                    {
                        dAlist.Add(IBO.Name);
                    }
                    else if (strNodeName == IBO.Name)
                    {
                        retDir = IBO;
                    }
                }
            


            return dAlist;
        }

        /// <summary>
        /// Same contract as getIDirectories, but over the children of a single directory. Open is
        /// called first because the children are then read through GetDirectories.
        /// </summary>
        public static ArrayList getIDirectory(IDirectory rootDir, string strNodeName, ref IDirectory retDir)
        {
            ArrayList dAlist = new ArrayList();

            rootDir.Open();
            foreach (IDirectory IBO in rootDir.GetDirectories())
            {
                if (strNodeName == "")
                {
                    dAlist.Add(IBO.Name);

                }
                else if (strNodeName == IBO.Name)
                {
                    retDir = IBO;

                }
            }
  

            return dAlist;
        }

        /// <summary>
        /// Returns the child names to show for a node, or the single entry "No Objects Found". The
        /// path is split on '/', each segment is resolved one level down, and only the final pass
        /// lists names. Example: for "A/B", A is found at the root. Pass x=0 looks up B inside A
        /// and gets an empty list. Pass x=1 uses an empty name and lists B's children.
        /// </summary>
        public static string[] getNodes(string strNodeType, string strNodeName, Session _sess)
        {
            NodeState _nodeState;
            string lDomain = _sess.Domain;
            _nodeState.nodeType = "MailBoxes";
            _nodeState.tag = _sess.MailBoxes;
            _nodeState.path = null;
            IDirectory retDir = _nodeState.tag as IDirectory;
            // An unrecognised strNodeType matches no case and keeps the MailBoxes root set just
            // above.
            switch (strNodeType)
            {
                case "MailBoxes": _nodeState.nodeType = "MailBoxes";
                    _nodeState.tag = _sess.MailBoxes;
                    break;
                case "Address Lists": _nodeState.nodeType = "Address Lists";
                    _nodeState.tag = _sess.GetAdressLists();                    
		    break;
                case "Public Folders": _nodeState.nodeType = "Public Folders";
                    _nodeState.tag = _sess.PublicFolders;
                    break;
            }
            
            IDirectories rootDir = _nodeState.tag as IDirectories;
            string[] arrStr;
            
            // get the whole root's first level dirs
            if (strNodeName == "" || strNodeName == null)
            {
                ArrayList dAlist = getIDirectories(rootDir, "", ref retDir);
                if (dAlist.Count > 0)
                {
                    arrStr = convList(dAlist);
                }
                else
                {
                    // The placeholder is returned as the only element when nothing was listed, so
                    // the result always has at least one entry.
                    string[] tempStr = { "No Objects Found" };
                    arrStr = tempStr;
                }
            }
            else
            {
                //get the path as an array of dirs
                string[] nodeDirs = strNodeName.Split('/');
                string nxtNodes = "";
                // A leading '/' makes the first segment empty, so "/A" lists the root's first
                // level instead of descending.
                if (nodeDirs[0] != "")
                {
                    //get the first dir
                    ArrayList dAlist = getIDirectories(rootDir, nodeDirs[0], ref retDir);
                    // tmpDir is the directory examined on the next pass. If a segment is not
                    // found, retDir keeps its previous value and tmpDir stays put, so the
                    // following segment is looked up in that same directory.
                    IDirectory tmpDir = retDir;
                    //loop while retrieveing successive sub dirs
                    for (int x = 0; x < nodeDirs.Length && tmpDir != null; x++)
                    {
                        // On the last segment the lookup name is empty, which makes getIDirectory
                        // return the children's names. Earlier passes pass the next segment and
                        // get an empty list back.
                        if ((x + 1) >= nodeDirs.Length)
                        {
                            nxtNodes = "";
                        }
                        else
                        {
                            nxtNodes = nodeDirs[x + 1];
                        }
                        dAlist = getIDirectory(tmpDir, nxtNodes, ref retDir);
                        tmpDir = retDir;
       
                    }
                    if (dAlist.Count > 0)
                    {
                        arrStr = convList(dAlist);
                    }
                    else
                    {
                        string[] tempStr = { "No Objects Found" };
                        arrStr = tempStr;
                    }
                }
                else
                {
                    // Same root listing as the empty-name branch above.
                    ArrayList dAlist = getIDirectories(rootDir, "", ref retDir);
                    if (dAlist.Count > 0)
                    {
                        arrStr = convList(dAlist); ;
                    }
                    else
                    {
                        string[] tempStr = { "No Objects Found" };
                        arrStr = tempStr;
                    }
                }
            }
            return arrStr;
        }

        /// <summary>
        /// Finds the node at strNodeName under the strNodeType root and backs it up through
        /// bm.ExBackup into strBackupPath, returning true on success. On failure it returns false
        /// with a message in _sess.SessionError. tempStor is a NodeState cache shared across calls:
        /// lookups start from the deepest cached ancestor. This call adds the root's entries and at
        /// most one node on strOldNode's path.
        /// </summary>
        public static bool checkNode(string strNodeType, string strNodeName, string strOldNode, Session _sess, ref ArrayList tempStor, BackupManager bm, string strBackupPath, BackupMode bMode)
        {
            ArrayList _tempStor = new ArrayList();
            NodeState _nodeState, tempstate, tstate;
            string tstpath;
            ArrayList entryList = new ArrayList();
            IDirectories rootDir;
            IDirectory retDir;
            bool foundOld = false;
            bool foundNew = false;
            bool bSuccess = false;
            System.Collections.IEnumerator myEnumerator;
            int cnt = 0;

            // Looks up strNodeName or its nearest ancestor in tempStor. A hit skips the root scan
            // below, and the descent starts from the cached node.
            _nodeState = checkEntry(strNodeName, strNodeType, tempStor);

            if (_nodeState.nodeType == null)
            {
                string lDomain = _sess.Domain;
                _nodeState.tag = strNodeType;
                _nodeState.nodeType = "MailBoxFolder";
                retDir = _nodeState.tag as IDirectory;

                // For a non-empty name with an unrecognised strNodeType no case runs, and tag
                // still holds the type string, so the descent below ends at once with "Error in
                // finding Object".
                switch (strNodeType)
                {
                    case "MailBoxes":
                        entryList.Clear();
                        _nodeState.nodeType = "MailBoxes";
                        _nodeState.tag = _sess.MailBoxes;
                        rootDir = _nodeState.tag as IDirectories;

                        // get the whole root's first level dirs
                        if (strNodeName == "" || strNodeName == null)
                        {
                            // An empty name backs up every first-level entry, each into
                            // AppendBS(strBackupPath) followed by the entry's Name. The first pass
                            // only counts entries; the enumerator is then Reset for the backup
                            // pass.
                            try
                            {
                                myEnumerator = rootDir.GetEnumerator();

                                while (myEnumerator.MoveNext())
                                {
                                    // ObjectCount is added to, not reset, so totals build up on
                                    // the session. For a root with 3 entries it rises by 3, while
                                    // ObjectDoneCount later goes 1, 2, 3.
                                    _sess.ObjectCount = _sess.ObjectCount + 1;
                                }
                                myEnumerator.Reset();

                                _sess.ObjectSet = 1;

                                cnt = 0;

                                while (myEnumerator.MoveNext())
                                {
                                    retDir = myEnumerator.Current as IDirectory;
                                    bm.ExBackup(BackupManager.AppendBS(strBackupPath) + retDir.Name, retDir, bMode);
                                    cnt++;
                                    _sess.ObjectDoneCount = cnt;
                                }
                                bSuccess = true;
                            }
                            catch (Exception exce)
                            {
                                // Any failure skips the remaining entries. The exception text goes
                                // to SessionError and false is returned.
                                _sess.SessionError = exce.ToString();
                                bSuccess = false;
                            }
                            return bSuccess;
                        }

                        // find exact dir
                        else
                        {
                            // Scans all first-level entries. The one whose Name equals the first
                            // segment (FirstLevel of "Alice\Inbox" is "Alice") becomes the
                            // starting node. Every entry not yet cached is added to tempStor, so
                            // later calls can start from the cache.
                            foreach (IDirectory IBO in rootDir)
                            {
                                if (IBO.Name == FirstLevel(strNodeName))
                                {
                                    _nodeState.tag = IBO;
                                    _nodeState.nodeType = "MailBoxes";
                                    _nodeState.path = IBO.Name;
                                }
                                tstate = checkEntry(IBO.Name, strNodeType, tempStor);
                                if (tstate.nodeType == null)
                                {
                                    tstate.tag = IBO;
                                    tstate.nodeType = strNodeType;
                                    tstate.path = IBO.Name;
                                    tempStor.Add(tstate);
                                }
                            }
                        }
                        break;
                    // Same flow as the MailBoxes case, over the collection returned by
                    // GetAdressLists.
                    case "Address Lists":
                        _nodeState.nodeType = "Address Lists";
                        _nodeState.tag = _sess.GetAdressLists();
                        rootDir = _nodeState.tag as IDirectories;

                        // get the whole root's first level dirs
                        if (strNodeName == "" || strNodeName == null)
                        {
                            try
                            {
                                myEnumerator = rootDir.GetEnumerator();

                                while (myEnumerator.MoveNext())
                                {
                                    _sess.ObjectCount = _sess.ObjectCount + 1;
                                }
                                myEnumerator.Reset();

                                _sess.ObjectSet = 1;

                                cnt = 0;

                                while (myEnumerator.MoveNext())
                                {
                                    retDir = myEnumerator.Current as IDirectory;
                                    bm.ExBackup(BackupManager.AppendBS(strBackupPath) + retDir.Name, retDir, bMode);
                                    cnt++;
                                    _sess.ObjectDoneCount = cnt;
                                }
                                bSuccess = true;
                            }
                            catch (Exception exce)
                            {
                                _sess.SessionError = exce.ToString();
                                bSuccess = false;
                            }
                            return bSuccess;
                        }
                        // find exact dir
                        else
                        {
                            foreach (IDirectory IBO in rootDir)
                            {
                                if (IBO.Name == FirstLevel(strNodeName))
                                {
                                    _nodeState.tag = IBO;
                                    _nodeState.nodeType = "Address Lists";
                                    _nodeState.path = IBO.Name;
                                }
                                tstate = checkEntry(IBO.Name, strNodeType, tempStor);
                                if (tstate.nodeType == null)
                                {
                                    tstate.tag = IBO;
                                    tstate.nodeType = strNodeType;
                                    tstate.path = IBO.Name;
                                    tempStor.Add(tstate);
                                }
                            }

                        }


                        break;
                    // Same flow again, over the session's PublicFolders.
                    case "Public Folders":
                        _nodeState.nodeType = "Public Folders";
                        _nodeState.tag = _sess.PublicFolders;
                        rootDir = _nodeState.tag as IDirectories;

                        // get the whole root's first level dirs
                        if (strNodeName == "" || strNodeName == null)
                        {
                            try
                            {
                                myEnumerator = rootDir.GetEnumerator();

                                while (myEnumerator.MoveNext())
                                {
                                    _sess.ObjectCount = _sess.ObjectCount + 1;
                                }
                                myEnumerator.Reset();

                                _sess.ObjectSet =1;

                                cnt = 0;

                                while (myEnumerator.MoveNext())
                                {
                                    retDir = myEnumerator.Current as IDirectory;
                                    bm.ExBackup(BackupManager.AppendBS(strBackupPath) + retDir.Name, retDir, bMode);
	                            cnt++;
	                            _sess.ObjectDoneCount = cnt;
                                }
                                bSuccess = true;
                            }
                            catch (Exception exce)
                            {
                                _sess.SessionError = exce.ToString();
                                bSuccess = false;
                            }
                            return bSuccess;
                        }

                        // find exact dir
                        else
                        {
                            foreach (IDirectory IBO in rootDir)
                            {
                                if (IBO.Name == FirstLevel(strNodeName))
                                {
                                    _nodeState.tag = IBO;
                                    _nodeState.nodeType = "Public Folders";
                                    _nodeState.path = IBO.Name;
                                }
                                tstate = checkEntry(IBO.Name, strNodeType, tempStor);
                                if (tstate.nodeType == null)
                                {
                                    tstate.tag = IBO;
                                    tstate.nodeType = strNodeType;
                                    tstate.path = IBO.Name;
                                    tempStor.Add(tstate);
                                }
                            }
                        }
                        break;
                }
            }
            
            // Descends one level per pass until the current path equals strNodeName. Example: the
            // target is "Alice\Inbox\Sub" and the current node is "Alice". For child Inbox, the
            // candidate is trimmed from "Alice\Inbox\Sub" to "Alice\Inbox". That equals "Alice" +
            // "\" + "Inbox", so the current node moves to Inbox.
            while (strNodeName != _nodeState.path)
            {
                // tempstate keeps the node as it was when the pass began. It is the parent used
                // for the strOldNode check and the reference for detecting that no progress was
                // made.
                tempstate = _nodeState;
                foundNew = false;

                retDir = _nodeState.tag as IDirectory;
                if (retDir == null)
                {
                    // Reached when the current tag is not an IDirectory.
                    _sess.SessionError = "Error in finding Object: " + strNodeName;
                    bSuccess = false;
                    break;
                }
                retDir.Open();
                foreach (IDirectory IDR in retDir.GetDirectories())
                {
                    if (!foundNew)
                    {
                        tstpath = strNodeName;
                        // Stops when the candidate shrinks to the current path or runs out
                        // (upFolderLevel returns null), so only a child lying on the target's path
                        // can match.
                        while (tstpath != _nodeState.path && tstpath != null && tstpath != "")
                        {
                            if (tstpath == _nodeState.path + "\\" + IDR.Name)
                            {
                                tstate.tag = IDR;
                                tstate.nodeType = strNodeType;
                                tstate.path = _nodeState.path + "\\" + IDR.Name;

                                // Moving _nodeState changes the path later children would be
                                // compared against, but foundNew stops any further move in this
                                // pass.
                                _nodeState = tstate;
                                foundNew = true;

                                break;

                            }
                            tstpath = upFolderLevel(tstpath);
                        }
                    }
                    // In the same pass, if strOldNode is given, the child of tempstate on
                    // strOldNode's path is cached in tempStor. foundOld is never cleared within a
                    // call, so at most one such entry is added per call.
                    if (!foundOld)
                    {
                        tstpath = strOldNode;
                        if (strOldNode != "" && strOldNode != null)
                        {
                            while (tstpath != tempstate.path && tstpath != null && tstpath != "")
                            {
                                if (tstpath == tempstate.path + "\\" + IDR.Name)
                                {
                                    tstate.tag = IDR;
                                    tstate.nodeType = strNodeType;
                                    tstate.path = tempstate.path + "\\" + IDR.Name;
                                    tempStor.Add(tstate);
                                    foundOld = true;
                                    break;

                                }
                                tstpath = upFolderLevel(tstpath);
                            }
                        }
                    }
                    // Child scanning ends early only when both lookups have succeeded; otherwise
                    // every child is visited.
                    if (foundNew)
                    {
                        if (foundOld)
                            break;
                    }
                }
                // No child moved the node deeper, so the target is not below it. Breaking here
                // keeps the loop from repeating forever.
                if (_nodeState.path == tempstate.path)
                {
                    _sess.SessionError = "Error in finding Object(after): " + _nodeState.path;
                    bSuccess = false;
                    break;
                }

                
            }
            // Unlike the empty-name case, the resolved node is backed up straight into
            // strBackupPath without its name added. After an error break the paths differ, and
            // bSuccess stays false.
            if (strNodeName == _nodeState.path)
            {
                retDir = _nodeState.tag as IDirectory;
                try
                {
                    bm.ExBackup(strBackupPath, retDir, bMode);
                    bSuccess = true;
                }
                catch (Exception exce)
                {
                    _sess.SessionError = exce.ToString();
                    bSuccess = false;
                }
            }            
            return bSuccess;

        }

        /// <summary>
        /// Returns the deepest cached NodeState of strNodeType whose path is strNodeName or one of
        /// its ancestors; otherwise it returns a state with all fields null. Example: "A\B\C" tries
        /// "A\B\C", then "A\B", then "A", after which upFolderLevel returns null. A null tStor or a
        /// null name gives the empty state at once.
        /// </summary>
        public static NodeState checkEntry(string strNodeName, string strNodeType, ArrayList tStor)
        {
            NodeState lstate, tstate;
            lstate.nodeType = null;
            lstate.path = null;
            lstate.tag = null;
            string curPath = strNodeName;

            while (curPath != null)
            {
                if (tStor != null)
                {
                    for (int x = 0; x < tStor.Count; x++)
                    {
                        tstate = (NodeState)tStor[x];
                        // An entry matches only with the same nodeType and exactly the same path
                        // string.
                        if (tstate.nodeType == strNodeType && tstate.path == curPath)
                        {
                            lstate = tstate;
                            break;
                        }
                    }
                    if (lstate.nodeType == strNodeType)
                        break;
                    curPath = upFolderLevel(curPath);
                }
                else
                {
                    curPath = null;
                }
            }
            return lstate;
        }

        /// <summary>
        /// Copies the list into a string array using each element's ToString, keeping the order; an
        /// empty list gives an empty array.
        /// </summary>
        public static string[] convList(ArrayList arr)
        {
            int xCnt;
            string[] aStr = new string[arr.Count];
            for (xCnt = 0; xCnt < arr.Count; xCnt++)
            {
                aStr[xCnt] = arr[xCnt].ToString();
            }
            return aStr;
        }

        /// <summary>
        /// Returns the text before the first backslash found from index 1, or the whole string when
        /// there is none. Starting at 1 keeps a leading backslash: "\A\B" gives "\A", and
        /// "Alice\Inbox" gives "Alice".
        /// </summary>
        public static string FirstLevel(string sIn)
        {
            int i;
            string sOut = sIn;
            i = sIn.IndexOf("\\", 1);
            if (i > 0)
            {
                sOut = sIn.Substring(0, i);
            }
            return sOut;
        }

        /// <summary>
        /// Drops the last backslash segment, so "A\B\C" gives "A\B". Returns null when there is no
        /// backslash, or only one at index 0. That null ends the ancestor walks in checkEntry and
        /// checkNode.
        /// </summary>
        public static string upFolderLevel(string sIn)
        {
            int i;
            string sOut = null;
            i = sIn.LastIndexOf("\\");
            if (i > 0)
            {
                sOut = sIn.Substring(0, i);
            }
            return sOut;
        }

        /// <summary>
        /// Open, GetDirectories and the properties below share names with IDirectory members used
        /// elsewhere. Here Open does nothing and the rest return null.
        /// </summary>
        public void Open()
        {
        }

        public IDirectories GetDirectories()
        {
            return null;
        }

        public IDirectory Parent
        {
            get
            {
                return null;
            }
        }

        public string Path
        {
            get
            {
                return null;
            }
        }

        public string Name
        {
            get
            {
                return null;
            }
        }

        public Session Session
        {
            get
            {
                return null;
            }
        }

        public Metadata Metadata
        {
            get
            {
                return null;
            }
        }
    }
}
