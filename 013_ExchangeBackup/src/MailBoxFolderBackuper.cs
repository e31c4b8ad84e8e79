/*
 * Backs up one mailbox folder item by item. After preparing the folder and metadata file, it opens
 * an ExOLEDB connection to the folder and lists the content classes of its visible non-folder
 * items. For each class it opens a forward-only recordset from BackupManager.GetFolderQuery and
 * writes every item into its own ".rbexag" file via BackupManager.BackupItem. A class whose query
 * returns no rows, or that hits OutOfMemoryException, is run again through SecBackup with the
 * query's third argument set to true. Item errors are reported through BackupItemFailed and
 * skipped; folder-level errors are thrown as BackupException. COM objects are released in finally
 * blocks.
 */
using System;
using System.IO;
using Stream = System.IO.Stream;
using ADODB;
using CDO;
using System.Runtime.InteropServices;
using System.Collections;

namespace ExchangeBackup
{

    public class MailBoxFolderBackuper : IBackuper
    {
        public event BackuperItemFailedEventHandler BackupItemFailed;
        protected void OnItemFailed(BackuperItemFailedEventArgs e)
        {
            if (BackupItemFailed != null)
                BackupItemFailed(this, e);
        }

        public void Backup(IDirectory backupItem, string storePath, BackupMode mode)
        {
            // Both COM objects are created before the try so the outer finally can close and
            // release them on every path. rstItems is reused for one query per content class and
            // closed after each.
            Connection connection = new ConnectionClass();
            Recordset rstItems = new RecordsetClass();
            // conCount is the number of content classes. contentPass counts classes fully
            // processed. curConCount counts items written in the current class and is reset after
            // each class.
            double conCount = 0;
            double curConCount = 0;
            double contentPass = 0;
            // Holds the class in progress so the OutOfMemoryException handler can rerun that class
            // through SecBackup.
            string failedContent = "";
            DirectoryInfo di = null;
            try
            {
                try
                {
                    // initialize this directory
                    di = new DirectoryInfo(storePath);
                    if (!(di.Exists))
                    {
                        di.Create();
                    }
                    else if (mode == BackupMode.Overwrite)
                    {
                        di.Delete(true);
                        di.Create();
                    }
                    if (!(File.Exists(di.FullName + Configuration.MetaDataFileName + ".rbexag")) || mode == BackupMode.Overwrite)
                    {
                        // save metadata
                        using (Stream fs = File.Create(di.FullName + Configuration.MetaDataFileName + ".rbexag"))
                            Metadata.MetadataSerializer.Serialize(fs, backupItem.Metadata);
                    }

                    // open exoledb connection
                    connection.Provider = "ExoleDb.DataSource";
                    // Provider must be set before Open. The folder path is the source, and the
                    // session's user and password are the credentials.
                    connection.Open(backupItem.Path, backupItem.Session.User, backupItem.Session.Password, 0);
                    // get folder contentclasses
                    string[] contentClasses = GetFolderContentClasses(connection, backupItem.Path);
                    // An empty array means no visible non-folder items, so the loop below does
                    // nothing.
                    conCount = contentClasses.Length;

                    backupItem.Session.SubObjectCount = conCount;

                    // The value from verifyItem for this store path is passed to every folder
                    // query in this method.
                    string lastBackupTimeStamp = BackupManager.verifyItem(storePath);

                    // retrieve items a content class per time
                    foreach (string contentClass in contentClasses)
                    {
                        failedContent = contentClass;
                        string folderQuery = BackupManager.GetFolderQuery(backupItem.Path, contentClass, false, lastBackupTimeStamp);
                        // open recorset on folder
                        rstItems.Open(folderQuery, connection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockUnspecified, 0);

                        // set current time as UTC
                        BackupManager.bkTime = DateTime.UtcNow.ToString();

                        // No rows for this class: the recordset is closed, and SecBackup reruns
                        // the class with GetFolderQuery's third argument set to true.
                        if (rstItems.EOF)
                        {
                            rstItems.Close();
                            SecBackup(backupItem, mode, connection, failedContent, contentPass, conCount, di);
                        }

                        // move to first item
                        else
                        {
                            rstItems.MoveFirst();
                            // loop through items
                            while (!rstItems.EOF)
                            {
                                // get item attributes
                                string href = rstItems.Fields[0].Value.ToString();
                                // Fields are read by position: 0 as the item href, 1 as its
                                // content URL.
                                string contentUrl = rstItems.Fields[1].Value.ToString();
                                // set item path as temp file
                                string path = di.FullName + href.Substring(href.LastIndexOf("/") + 1);
                                // Example: an href ending "/Hello.EML" gives
                                // "<dir>Hello.EML.item", written as "Hello.EML.item.rbexag". The
                                // name is appended directly to di.FullName.
                                path = path + ".item";

                                // open cdo item
                                CDO.IItem item = null;
                                try
                                {
                                    // don't download item, if not overwrite
                                    if (mode == BackupMode.Overwrite || !(File.Exists(path + ".rbexag")))
                                    {
                                        item = new CDO.ItemClass();
                                        item.DataSource.Open(href, connection, ADODB.ConnectModeEnum.adModeRead, ADODB.RecordCreateOptionsEnum.adFailIfNotExists, ADODB.RecordOpenOptionsEnum.adOpenSource, null, null);

                                        // workaround for items, that got long paths
                                        if (path.Length > 248)
                                        {
                                            // A path over 248 characters is replaced by
                                            // "longitem<N>.EML.item". N is the session's
                                            // LongItemCount, incremented afterwards so each
                                            // replacement name in a session is distinct.
                                            path = di.FullName + "longitem" + backupItem.Session.LongItemCount + ".EML.item";
                                            backupItem.Session.LongItemCount++;
                                        }

                                        // backup item
                                        using (FileStream fs = File.Create(path + ".rbexag"))
                                        {
                                            // BackupItem writes the item into the open stream.
                                            // curConCount counts only items actually written.
                                            BackupManager.BackupItem(item, contentClass, contentUrl, rstItems.Fields, fs, backupItem.Session);
                                            curConCount++;
                                        }
                                    }
                                }
                                catch (Exception exc)
                                {
                                    // An item failure is logged, its partial file removed and
                                    // BackupItemFailed raised. The loop then continues with the
                                    // next item instead of aborting the folder.
                                    Configuration.AppendItemLog("\r\n Error in First Internal Exception - MailBoxFolder.backup" + exc.ToString());
                                    // delete file, since it may be in failed state
                                    if (File.Exists(path + ".rbexag"))
                                        File.Delete(path + ".rbexag");

                                    //do not re-throw an error as we already notify the whole folder as skipped. This reduces double notification

                                    // fire file item error event
                                    BackuperItemFailedEventArgs arg1 = new BackuperItemFailedEventArgs("File Exception123 " + href, exc);
                                    OnItemFailed(arg1);
                                    Configuration.AppendItemLog("\r\n Error in First Internal Exception - MailBoxFolder.backup - Done");


                                }
                                finally
                                {
                                    // Runs for skipped, written and failed items alike: the CDO
                                    // item is released and the cursor advanced, so one bad item
                                    // cannot stall the loop.
                                    if (!(item == null))
                                    {
                                        Marshal.ReleaseComObject(item);
                                    }
                                    // step to next item
                                    rstItems.MoveNext();
                                }
                            }
                            rstItems.Close();
                            // The recordset was closed for reuse by the next class. The per-item
                            // counter is reset and the finished class is counted.
                            curConCount = 0;
                            contentPass = contentPass + 1;
                        }
                    }
                }
                catch (System.OutOfMemoryException OutOfMemExc)
                {

                    // The session is flagged with a warning, and the class in failedContent is
                    // rerun through SecBackup on the same connection. The foreach has already been
                    // left, so later classes are not processed in this call. A BackupException
                    // from SecBackup here propagates out of Backup.
                    Configuration.AppendItemLog("\r\n OutofMemoryError in Mailboxfolderbackuper");
                    backupItem.Session.hasBackupWarning = true;
                    String msg = "System.Memory.OutofMemoryException in backing up " + backupItem.Path;
                    msg = msg + "retrying backup with minimized objects.";
                    backupItem.Session.BackupWarningMessage = msg;
                    SecBackup(backupItem, mode, connection, failedContent, contentPass, conCount, di);
                    Configuration.AppendItemLog("\r\n OutofMemoryError in Mailboxfolderbackuper - done");
                    curConCount = 0;
                    contentPass = contentPass + 1;

                }
                catch (Exception exc)
                {
                    // Any other failure is logged, raised as an event for the whole folder and
                    // rethrown as BackupException, so the caller sees that the folder failed.
                    Configuration.AppendItemLog("\r\n Error in external Exception - MailBoxFolderBackuper " + exc.ToString());
                    BackuperItemFailedEventArgs arg2 = new BackuperItemFailedEventArgs(backupItem.Path, exc);
                    OnItemFailed(arg2);
                    throw new BackupException("Failed to backup " + backupItem.Path, exc);

                }
            }
            finally
            {
                try
                {
                    // Each object is closed only when its State equals adStateOpen, then both are
                    // released. Errors during cleanup are swallowed so they don't replace an
                    // exception already propagating.
                    if (Convert.ToInt32(ObjectStateEnum.adStateOpen) == connection.State)
                        connection.Close();
                    if (Convert.ToInt32(ObjectStateEnum.adStateOpen) == rstItems.State)
                        rstItems.Close();
                    // release COM objects
                    Marshal.ReleaseComObject(connection);
                    Marshal.ReleaseComObject(rstItems);
                }
                catch (Exception finEx)
                {

                }

            }
        }
        /// <summary>
        /// Reruns one content class with GetFolderQuery's third argument set to true, using the
        /// caller's open connection, which it leaves open. Per-item handling matches Backup:
        /// existing files are skipped unless in Overwrite mode, long paths are renamed, and partial
        /// files are deleted with BackupItemFailed raised. Failures outside the item loop raise the
        /// event for the folder and throw BackupException.
        /// </summary>
        public void SecBackup(IDirectory backupItem, BackupMode mode, Connection connection, string contentClass, double curConCount, double conLength, DirectoryInfo di)
        {
            double conCounter = 0;
            Recordset rstItems = new RecordsetClass();
            try
            {
                try
                {
                    // Here the value comes from verifyItem on di.FullName rather than on the raw
                    // store path used in Backup.
                    string lastBackupTimeStamp = BackupManager.verifyItem(di.FullName);

                    string folderQuery = BackupManager.GetFolderQuery(backupItem.Path, contentClass, true, lastBackupTimeStamp);
                    // open recorset on folder
                    rstItems.Open(folderQuery, connection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockUnspecified, 0);

                    // check if folder empty
                    if (rstItems.EOF)
                    {
                        // An empty result just returns; the finally block still releases rstItems.
                        rstItems.Close();
                        return;
                    }

                    // move to first item
                    rstItems.MoveFirst();
                    // loop through items
                    while (!rstItems.EOF)
                    {
                        // get item attributes
                        string href = rstItems.Fields[0].Value.ToString();
                        string contentUrl = rstItems.Fields[1].Value.ToString();
                        // set item path as temp file
                        string path = di.FullName + href.Substring(href.LastIndexOf("/") + 1);
                        path = path + ".item";

                        // Unlike Backup, bkTime is refreshed for each item rather than for each
                        // class.
                        BackupManager.bkTime = DateTime.UtcNow.ToString();
                        // open cdo item
                        CDO.IItem item = null;
                        try
                        {
                            // don't download item, if not overwrite
                            if (mode == BackupMode.Overwrite || !(File.Exists(path + ".rbexag")))
                            {
                                item = new CDO.ItemClass();
                                item.DataSource.Open(href, connection, ADODB.ConnectModeEnum.adModeRead, ADODB.RecordCreateOptionsEnum.adFailIfNotExists, ADODB.RecordOpenOptionsEnum.adOpenSource, null, null);

                                // workaround for items, that got long paths
                                if (path.Length > 248)
                                {
                                    path = di.FullName + "longitem" + backupItem.Session.LongItemCount + ".EML.item";

                                    backupItem.Session.LongItemCount++;
                                }

                                // backup item
                                using (FileStream fs = File.Create(path + ".rbexag"))
                                {
                                    BackupManager.BackupItem(item, contentClass, contentUrl, rstItems.Fields, fs, backupItem.Session);
                                    conCounter++;
                                }
                            }
                        }
                        catch (Exception exc)
                        {
                            Configuration.AppendItemLog("\r\n Error in First Internal Exception - MailBoxFolder.Secbackup" + exc.ToString());
                            // delete file, since it may be in failed state
                            if (File.Exists(path + ".rbexag"))
                                File.Delete(path + ".rbexag");

                            // fire file item error event
                            BackuperItemFailedEventArgs arg1 = new BackuperItemFailedEventArgs(href, exc);
                            // The event carries the bare href, without the text prefix Backup
                            // adds.
                            OnItemFailed(arg1);
                            Configuration.AppendItemLog("\r\n Error in First Internal Exception - MailBoxFolder.Secbackup - Done" + exc.ToString());
                        }
                        finally
                        {
                            if (!(item == null))
                            {
                                Marshal.ReleaseComObject(item);
                            }
                            // step to next item
                            rstItems.MoveNext();
                        }
                    }
                    rstItems.Close();
                }
                catch (Exception exc)
                {
                    Configuration.AppendItemLog("\r\n Error in First External Exception - MailBoxFolder.Secbackup" + exc.ToString());
                    BackuperItemFailedEventArgs arg2 = new BackuperItemFailedEventArgs(backupItem.Path, exc);
                    OnItemFailed(arg2);
                    throw new BackupException("Failed to backup " + backupItem.Path, exc);

                }
            }
            finally
            {
                try
                {
                    // Only the recordset belongs to this method, so only it is closed and
                    // released; cleanup errors are swallowed as in Backup.
                    if (Convert.ToInt32(ObjectStateEnum.adStateOpen) == rstItems.State)
                        rstItems.Close();
                    // release COM objects
                    Marshal.ReleaseComObject(rstItems);
                }
                catch (Exception finEx)
                {

                }

            }
        }
        /// <summary>
        /// Lists the distinct content classes of visible, non-folder items in backupPath. Double
        /// quotes in the path become %22 so the quoted FROM clause stays intact, and a null path
        /// becomes empty. Column 1 of each row is the class; the result is empty when there are no
        /// rows.
        /// </summary>
        private string[] GetFolderContentClasses(Connection connection, string backupPath)
        {
            string search = "";
            search = search + " SELECT \"DAV:visiblecount\", \"DAV:contentclass\"";
            search = search + " FROM \"" + (backupPath ?? "").Replace("\"", "%22") + "\"";
            search = search + " WHERE \"DAV:isfolder\" = False AND \"DAV:ishidden\" = False";
            search = search + " GROUP BY \"DAV:contentclass\"";
            ArrayList dirList = new ArrayList();
            Recordset rst = new RecordsetClass();
            rst.Open(search, connection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockUnspecified, 0);
            if (!(rst.EOF))
            {
                rst.MoveFirst();
                // loop through items
                while (!(rst.EOF))
                {
                    // add content class
                    dirList.Add(rst.Fields[1].Value.ToString());
                    // step to next item
                    rst.MoveNext();
                }
            }
            rst.Close();
            Marshal.ReleaseComObject(rst);
            return (string[])dirList.ToArray(typeof(string));
        }
    }

}
