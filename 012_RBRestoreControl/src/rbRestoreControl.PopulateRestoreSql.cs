/*
 * Builds the restore description for one catalog entry of a backup whose catalog is kept in a SQL
 * Server database. PopulateRestore_SQLDB copies the current row of a reader passed in by the
 * caller, closes that reader, and then runs follow-up queries through one reused command on the
 * connection from getSQLConnection. For a delta entry it looks for a parent catalog row with Patch
 * = 1 in the same set and checks that the parent's base patch file exists under the patch
 * reference folder. For a shadow entry it checks the entry's own base patch file. A plugin check
 * can stop the restore; otherwise the result is a cRestore that carries the entry, plus either the
 * parent's details or a base-exists flag.
 */
using System;
using System.Data;
using System.IO;
using System.Windows.Forms;
using System.Security.Cryptography;
using System.Data.SqlClient;

using ADODB;

using Xceed.FileSystem;
using Xceed.Zip;
using System.IO.Compression;

using Microsoft.Experimental.IO;

using Dart.PowerTCP.Ftp;

using Restore.UIControls;

using RBSysLibNet82;

namespace RBRestoreControl
{
    public partial class rbRestoreControl : Form
    {
        #region FORM CONSTRUCT WRAPPERS
        #region SQLDB
        /// <summary>
        /// The caller must pass a reader already positioned on a Catalog row that holds every
        /// column read below. There are three kinds of result: null when the "Active Directory"
        /// plugin check stops the restore, a default cRestore when any exception is thrown, and a
        /// populated cRestore otherwise. Callers have to tell these three apart.
        /// </summary>
        private cRestore PopulateRestore_SQLDB(SqlDataReader sqlReader)
        {
            // When Populating check if its a SQL restore, if it is then select from SQL_Databases table and check by BackupTitle .. then poulate from there
            cRestore restore;

            Manager.WriteLog("CALLING PopulateRestore_SQLDB(sql)...");
            try
            {
                // Many of these locals start as null because only some branches assign them. C#
                // definite assignment requires a value for each one by the time they reach the
                // cRestore constructor or AddBaseInfo.
                string sSQLDB_Instance = null, sSQLBackupDate = null, sSQLDB_Name = null, strParentPath = null, strFileName = null, strExtension = null, sParentExt = null, strOriginalName = null,
                        strAttributes, strStoreName, stSubFolder, szCatSubFolder;
                string strParentAttributes = null, strParentStoreName = null;
                System.DateTime datStamp;
                // The parent ID, parent set ID and file size start at 0 so that AddBaseInfo still
                // gets numbers when no parent row is found. Later, lngFileSize holds the parent's
                // LongpathID during the LongPaths lookup.
                long lngIdx, lngSetNameID, lngParentID = 0, lngParentSetID = 0, lastSUP, lngFileSize = 0;
                System.DateTime snapShotTime = new DateTime();
                int intEncryptM, intEncryptP = 0;
                int intStoreM, intStoreP = 0;
                string strPlugin;
                string SFILE;
                double dblOrigSize, dblParentSize = 0, dblPrepSize, dblParentPrep = 0;
                string strLongPath = null;
                string strFullPath = null, strParParentPath = null;
                string szFolderCheck = null;
                string szFileCheck = null;
                string szPatchRef;
                long lLongPathID = 0;
                string szHostPath = null;
                bool bHasLongPath = false;
                bool bParentPatch;

                string strLastKnownGoodFile; // If a file has been deleted for this date the last known good is defined

                // Starts false. It stays false for entries whose Patch value is neither Shadow nor
                // Delta. For shadow and delta entries the patch-table lookups below overwrite it.
                bool bPatchExist = false;

                string strFNC, strFNP;
                long lPICatID = 0, lPICatSet = 0;

                #region SQL DB PLACE HOLDERS
                // These hold the connection details of the backed-up database for the "SQL Server"
                // plugin. They are filled from SetNames and left empty when their columns are
                // null.
                string sMSdbServer = "";
                string sMSdbUser = "";
                string sMSdbPass = "";
                #endregion

                int iDatabaseVersion = 0;

                #region LOAD VALUES
                // One command object serves every follow-up query. Each query replaces CommandText
                // and clears Parameters before running, so values bound for an earlier query do
                // not carry over. The connection is opened on demand before each ExecuteReader.
                SqlCommand sqlComD = new SqlCommand();
                sqlComD.Connection = getSQLConnection();

                SqlDataReader sqlRdD, MySqlRd;

                // GetInt32 is used for every ID column, so these columns must be int-typed. A
                // bigint column would throw InvalidCastException, which the catch at the end turns
                // into a default cRestore.
                lngIdx = sqlReader.GetInt32(sqlReader.GetOrdinal("ID"));

                // A null LongPathID means the entry's name is stored in Filename. A non-null value
                // makes the parent queries below select by LongPathID instead of by Filename.
                if (sqlReader.GetValue(sqlReader.GetOrdinal("LongPathID")) == System.DBNull.Value)
                {
                    bHasLongPath = false;
                }
                else
                {
                    bHasLongPath = true;
                    lLongPathID = sqlReader.GetInt32(sqlReader.GetOrdinal("LongPathID"));
                }

                // OrigName is later passed to cRestore both as the file name and as the original
                // name.
                strFileName = sqlReader.GetString(sqlReader.GetOrdinal("OrigName"));
                SFILE = sqlReader.GetString(sqlReader.GetOrdinal("File"));

                strExtension = sqlReader.GetString(sqlReader.GetOrdinal("Extension"));
                lngSetNameID = sqlReader.GetInt32(sqlReader.GetOrdinal("SetNameID"));
                datStamp = sqlReader.GetDateTime(sqlReader.GetOrdinal("DateStamp"));
                // Attributes are stored encrypted and decrypted here. The parent's attributes are
                // decrypted the same way further down.
                strAttributes = RBrestoreUI.DecryptString(sqlReader.GetString(sqlReader.GetOrdinal("Attributes")));
                szCatSubFolder = "";

                // A null StoreMethod counts as 0.
                if (sqlReader.GetValue(sqlReader.GetOrdinal("StoreMethod")) == System.DBNull.Value)
                    intStoreM = 0;
                else
                    intStoreM = sqlReader.GetInt32(sqlReader.GetOrdinal("StoreMethod"));

                // With store method 0 the store name is Filename, a dot and Extension; for example
                // "report" and "docx" give "report.docx". Any other method uses the StoreName
                // column as it is. If Filename is null at this point, GetString throws and the
                // catch returns a default cRestore.
                if (intStoreM == 0)
                    strStoreName = sqlReader.GetString(sqlReader.GetOrdinal("Filename")) + "." + strExtension;
                else
                    strStoreName = sqlReader.GetString(sqlReader.GetOrdinal("StoreName"));

                if (sqlReader.GetValue(sqlReader.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
                    intEncryptM = 0;
                else
                    intEncryptM = sqlReader.GetInt32(sqlReader.GetOrdinal("EncryptMethod"));

                if (sqlReader.GetValue(sqlReader.GetOrdinal("SubFolder")) == System.DBNull.Value)
                    stSubFolder = "";
                else
                    stSubFolder = sqlReader.GetString(sqlReader.GetOrdinal("SubFolder"));

                if (sqlReader["OrigSize"] == null || sqlReader["OrigSize"] == DBNull.Value)
                    dblOrigSize = 0;
                else
                    dblOrigSize = Convert.ToDouble(sqlReader["OrigSize"]);

                if (sqlReader["PrepSize"] == null || sqlReader["PrepSize"] == DBNull.Value)
                    dblPrepSize = 0;
                else
                    dblPrepSize = Convert.ToDouble(sqlReader["PrepSize"]);

                // The Patch column decides which branch runs below: it is compared with
                // eSUP.Shadow and eSUP.Delta. A null Patch becomes 0.
                if (sqlReader.GetValue(sqlReader.GetOrdinal("Patch")) == System.DBNull.Value)
                    lastSUP = 0;
                else
                    lastSUP = sqlReader.GetInt32(sqlReader.GetOrdinal("Patch"));

                // A null Plugin becomes an empty string. It is later compared, case-sensitively,
                // with the exact strings "Active Directory" and "SQL Server".
                if (sqlReader.GetValue(sqlReader.GetOrdinal("Plugin")) == System.DBNull.Value)
                    strPlugin = "";
                else
                    strPlugin = sqlReader.GetString(sqlReader.GetOrdinal("Plugin"));

                // Work out the parent info if necessary
                if (sqlReader.GetValue(sqlReader.GetOrdinal("FullPFolder")) == System.DBNull.Value)
                    szFileCheck = "";
                else
                    szFileCheck = sqlReader.GetString(sqlReader.GetOrdinal("FullPFolder"));
                // The caller's reader is closed as soon as its values are copied, so the caller
                // cannot read more rows from it after this call returns.
                sqlReader.Close();

                #endregion

                // Check if the file has a BasePatch
                if (lastSUP == (long)eSUP.Shadow)
                {
                    // Here we should check for the most up to date file .. and use that

                    // As per #4925 .. first check the attributes, if the file has a 255 length
                    // use the first 250 chars for a new check and then check the attributes after
                    if (strFileName.Length > 255)
                    {
                        // For example, a 300-character name is cut to its first 250 characters for
                        // the Patch lookup. Names of up to 255 characters, including those of 251
                        // to 255, are used whole.
                        strFNP = strFileName.Substring(0, 250);
                    }
                    else
                    {
                        strFNP = strFileName;
                    }

                    // new SQL
                    sqlComD.CommandText = "SELECT * FROM Patch WHERE FileName = @FileName AND SetNameID = " + lngSetNameID +
                    " AND PatchStatus = 0";
                    // Clearing the parameters first keeps the command from holding two @FileName
                    // entries when it is reused.
                    sqlComD.Parameters.Clear();
                    sqlComD.Parameters.AddWithValue("@FileName", strFNP);

                    // The log holds the command text with its placeholders, not the file name
                    // bound to @FileName.
                    Manager.WriteLog("QUERY 1 - " + sqlComD.CommandText);

                    // getSQLConnection may return a closed connection, so it is opened only when
                    // needed. The same check comes before every query below.
                    if (sqlComD.Connection.State != ConnectionState.Open)
                        sqlComD.Connection.Open();

                    sqlRdD = sqlComD.ExecuteReader();

                    if (sqlRdD.HasRows)
                    {
                        // Only the row whose CatalogID equals this entry's ID decides the flag;
                        // every other row sets it to false. For example, with rows for CatalogIDs
                        // 40 and 57 and an entry ID of 57, row 40 sets false, then row 57 sets the
                        // flag from File.Exists and the loop stops. If no row matches, the flag
                        // ends up false.
                        while (sqlRdD.Read())
                        {
                            if (lngIdx == sqlRdD.GetInt32(sqlRdD.GetOrdinal("CatalogID")))
                            {
                                // Old File verify
                                szPatchRef = RBrestoreUI.AppendBS(getPatchRefPath());

                                // Create a path sp we can check if the file currently exists
                                szHostPath = szPatchRef + sqlRdD.GetString(sqlRdD.GetOrdinal("BasePatchName"));

                                // Verify that the file exists
                                if (File.Exists(szHostPath))
                                {
                                    // szHostPath keeps the checked path whether or not the file
                                    // exists, and that path is handed to cRestore.
                                    bPatchExist = true;
                                }
                                else
                                {
                                    // No patch files exist for the delta file, restore not possible!
                                    bPatchExist = false;
                                }
                                break;
                            }
                            else
                            {
                                // No record exists for the base patch
                                bPatchExist = false;
                            }
                        }
                    }
                    else
                    {
                        // No record exists for the base patch
                        bPatchExist = false;
                    }
                    // This reader is closed before any other query reuses the command.
                    sqlRdD.Close();
                }
                // Now Check the parent - if in FOLDER
                bParentPatch = false;
                // These two values are not changed after this point. They reach the constructor as
                // an empty string and false.
                strParParentPath = "";

                // If this file is a SUP .. check if a Parent Patch exists
                if (lastSUP == (long)eSUP.Delta)
                {
                    // There are four possible queries. When the entry has a full folder, the
                    // parent is sought by a SubFolder pattern without any ID limit; without a
                    // folder, only rows with a smaller ID than this entry count. Long-path entries
                    // are keyed by LongPathID and others by Filename. Ordering by DateStamp
                    // descending makes the first row read the newest candidate.
                    if (szFileCheck != "")
                    {
                        if (bHasLongPath)
                        {
                            // No wildcard characters are added to @SubFolder. LIKE therefore
                            // matches more than one folder only if the FullPFolder value itself
                            // contains such characters.
                            sqlComD.CommandText = "SELECT * FROM Catalog WHERE LongPathID = " + lLongPathID + " AND SetNameID = " + lngSetNameID +
                                                    " AND SubFolder LIKE @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            sqlComD.CommandText = "SELECT * FROM Catalog WHERE Filename = @FileName AND SetNameID = " + lngSetNameID +
                                                    " AND SubFolder LIKE @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                    }
                    else
                    {
                        if (bHasLongPath)
                        {
                            sqlComD.CommandText = "SELECT * FROM Catalog WHERE LongPathID = " + lLongPathID + " AND SetNameID = " + lngSetNameID +
                                                    " AND ID < " + lngIdx + " AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            sqlComD.CommandText = "SELECT * FROM Catalog WHERE Filename = @FileName AND SetNameID = " + lngSetNameID +
                                              " AND ID < " + lngIdx + " AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                    }
                    // Both parameters are bound for all four query texts, so whichever placeholder
                    // the chosen text uses has a value.
                    sqlComD.Parameters.Clear();
                    sqlComD.Parameters.AddWithValue("@FileName", strFileName);
                    // szFileCheck is an empty string, not null, when FullPFolder was null.
                    sqlComD.Parameters.AddWithValue("@SubFolder", szFileCheck);

                    Manager.WriteLog("QUERY 2 - " + sqlComD.CommandText);

                    if (sqlComD.Connection.State != ConnectionState.Open)
                        sqlComD.Connection.Open();

                    sqlRdD = sqlComD.ExecuteReader();

                    // If the first search finds nothing, a second one runs. When the entry has a
                    // folder, the parent is sought in the folder FirstSlash derives from the full
                    // folder. Without a folder, the ID-limited query runs again.
                    if (!sqlRdD.HasRows)
                    {
                        // NOTE: there can be instances where the folder for the full doesn't contain the parent
                        // example: FILES\127.0.0.1\My_Patch_Test_Files (30-03-2010_09-30-AM) Files and Folders\Documents and Settings\Administrator\My Documents\My Pictures
                        // and the parent is located at FILES\127.0.0.1\My_Patch_Test_Files (30-03-2010_09-30-AM) Files and Folders\Documents and Settings

                        // Need to get the parent patch if the file is in another folder, so find the first subfolder to get the parent path
                        if (szFileCheck != "")
                        {
                            // The derived folder is compared with "=" rather than LIKE.
                            szFolderCheck = FirstSlash(szFileCheck);

                            if (bHasLongPath)
                            {
                                sqlComD.CommandText = "SELECT * FROM Catalog WHERE LongPathID = " + lLongPathID + " AND SetNameID = " + lngSetNameID +
                                                " AND SubFolder = @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                            else
                            {
                                sqlComD.CommandText = "SELECT * FROM Catalog WHERE Filename = @FileName AND SetNameID = " + lngSetNameID +
                                                " AND SubFolder = @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                        }
                        else
                        {
                            if (bHasLongPath)
                            {
                                sqlComD.CommandText = "SELECT * FROM Catalog WHERE LongPathID = " + lLongPathID + " AND SetNameID = " + lngSetNameID +
                                                        " AND ID < " + lngIdx + " AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                            else
                            {
                                sqlComD.CommandText = "SELECT * FROM Catalog WHERE Filename = @FileName AND SetNameID = " + lngSetNameID +
                                                  " AND ID < " + lngIdx + " AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                        }
                        // The empty reader from the first search is closed before the second
                        // search is executed.
                        sqlRdD.Close();

                        sqlComD.Parameters.Clear();
                        sqlComD.Parameters.AddWithValue("@FileName", strFileName);
                        // szFolderCheck is still null when the entry has no folder. It is bound as
                        // DBNull instead of a null reference.
                        sqlComD.Parameters.AddWithValue("@SubFolder", (object)szFolderCheck ?? DBNull.Value);
                        Manager.WriteLog("QUERY 3 - " + sqlComD.CommandText);

                        if (sqlComD.Connection.State != ConnectionState.Open)
                            sqlComD.Connection.Open();

                        sqlRdD = sqlComD.ExecuteReader();
                    }

                    // Only the first row, the one with the newest DateStamp, becomes the parent,
                    // whichever search produced the reader.
                    if (sqlRdD.HasRows)
                    {
                        if (sqlRdD.Read())
                        {
                            lngParentID = sqlRdD.GetInt32(sqlRdD.GetOrdinal("ID"));

                            // A parent with a null Filename is stored by long path. Its path text
                            // is looked up in LongPaths through the parent's LongpathID.
                            if (sqlRdD.GetValue(sqlRdD.GetOrdinal("Filename")) == System.DBNull.Value)
                            {
                                lngFileSize = sqlRdD.GetInt32(sqlRdD.GetOrdinal("LongpathID"));

                                sqlComD.CommandText = "SELECT * FROM LongPaths WHERE PathID = " + lngFileSize;
                                Manager.WriteLog("QUERY 4 - " + sqlComD.CommandText);

                                if (sqlComD.Connection.State != ConnectionState.Open)
                                    sqlComD.Connection.Open();

                                MySqlRd = sqlComD.ExecuteReader();

                                if (MySqlRd.Read())
                                    strParentPath = MySqlRd.GetString(MySqlRd.GetOrdinal("LongPath"));
                                MySqlRd.Close();
                            }
                            else
                                strParentPath = sqlRdD.GetString(sqlRdD.GetOrdinal("Filename"));

                            // The parent's extension, set, time stamp and attributes are kept for
                            // AddBaseInfo. snapShotTime is the parent's DateStamp.
                            sParentExt = sqlRdD.GetString(sqlRdD.GetOrdinal("Extension"));
                            lngParentSetID = sqlRdD.GetInt32(sqlRdD.GetOrdinal("SetNameID"));
                            snapShotTime = sqlRdD.GetDateTime(sqlRdD.GetOrdinal("DateStamp"));
                            strParentAttributes = RBrestoreUI.DecryptString(sqlRdD.GetString(sqlRdD.GetOrdinal("Attributes")));
                            strFullPath = "";

                            if (sqlRdD.GetValue(sqlRdD.GetOrdinal("StoreMethod")) == System.DBNull.Value)
                                intStoreP = 0;
                            else
                                intStoreP = sqlRdD.GetInt32(sqlRdD.GetOrdinal("StoreMethod"));

                            if (intStoreP == 0)
                                strParentStoreName = sqlRdD.GetString(sqlRdD.GetOrdinal("Filename")) + "." + strExtension;
                            else
                                strParentStoreName = sqlRdD.GetString(sqlRdD.GetOrdinal("StoreName"));

                            // As for the entry itself, null store and encrypt methods on the
                            // parent count as 0.
                            if (sqlRdD.GetValue(sqlRdD.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
                                intEncryptP = 0;
                            else
                                intEncryptP = sqlRdD.GetInt32(sqlRdD.GetOrdinal("EncryptMethod"));

                            // szCatSubFolder stays empty when no parent row is read, and that
                            // empty value goes to AddBaseInfo.
                            if (sqlRdD.GetValue(sqlRdD.GetOrdinal("SubFolder")) == System.DBNull.Value)
                                szCatSubFolder = "";
                            else
                                szCatSubFolder = sqlRdD.GetString(sqlRdD.GetOrdinal("SubFolder"));

                            // Parent sizes default to 0 in the same way as the entry's own sizes.
                            if (sqlRdD["OrigSize"] == null || sqlRdD["OrigSize"] == DBNull.Value)
                                dblParentSize = 0;
                            else
                                dblParentSize = Convert.ToDouble(sqlRdD["OrigSize"]);

                            if (sqlRdD["PrepSize"] == null || sqlRdD["PrepSize"] == DBNull.Value)
                                dblParentPrep = 0;
                            else
                                dblParentPrep = Convert.ToDouble(sqlRdD["PrepSize"]);

                            // Check if the parent has a base file

                            // As per #4925 .. first check the attributes, if the file has a 255 length
                            // use the first 250 chars for a new check and then check the attributes after
                            if (strParentPath.Length > 255)
                            {
                                // The same 255/250 rule is applied to the parent path before the
                                // Patch lookup.
                                strFNP = strParentPath.Substring(0, 250);
                            }
                            else
                            {
                                strFNP = strParentPath;
                            }

                            // new SQL
                            sqlComD.CommandText = "SELECT * FROM Patch WHERE FileName = @FileName AND SetNameID = " + lngSetNameID +
                                                  " AND PatchStatus = 0";
                            // This query runs on the same set ID as the entry, lngSetNameID, not
                            // on the set ID read from the parent row.
                            sqlComD.Parameters.Clear();
                            sqlComD.Parameters.AddWithValue("@FileName", strFNP);
                            
                            Manager.WriteLog("QUERY 5 - " + sqlComD.CommandText);

                            if (sqlComD.Connection.State != ConnectionState.Open)
                                sqlComD.Connection.Open();

                            MySqlRd = sqlComD.ExecuteReader();

                            if (MySqlRd.HasRows)
                            {
                                while (MySqlRd.Read())
                                {
                                    // Here the flag depends on the Patch row whose CatalogID
                                    // equals the parent's ID. So for a delta entry, bPatchExist
                                    // says whether the parent's base patch file exists.
                                    if (lngParentID == MySqlRd.GetInt32(MySqlRd.GetOrdinal("CatalogID")))
                                    {
                                        // Old File verify
                                        szPatchRef = RBrestoreUI.AppendBS(getPatchRefPath());

                                        // Create a path sp we can check if the file currently exists
                                        szHostPath = szPatchRef + MySqlRd.GetString(MySqlRd.GetOrdinal("BasePatchName"));

                                        // Verify that the file exists
                                        if (File.Exists(szHostPath))
                                        {
                                            bPatchExist = true;
                                        }
                                        else
                                        {
                                            // No patch files exist for the delta file, restore not possible!
                                            bPatchExist = false;
                                        }
                                        break;
                                    }
                                    else
                                    {
                                        // No record exists for the base patch
                                        bPatchExist = false;
                                    }
                                }
                            }
                            else
                            {
                                // No record exists for the base patch
                                bPatchExist = false;
                            }
                            // Only the inner reader is closed here. The parent reader sqlRdD is
                            // closed after both branches.
                            MySqlRd.Close();
                        }
                    }
                    else
                    {
                        // As per #4925 .. first check the attributes, if the file has a 255 length
                        // use the first 250 chars for a new check and then check the attributes after
                        if (strFileName.Length > 255)
                        {
                            // No parent catalog row was found, so the Patch table is searched by
                            // the entry's own name, shortened by the same 255/250 rule.
                            strFNP = strFileName.Substring(0, 250);
                        }
                        else
                        {
                            strFNP = strFileName;
                        }

                        // new SQL
                        sqlComD.CommandText = "SELECT * FROM Patch WHERE FileName = @FileName AND SetNameID = " + lngSetNameID +
                                              " AND PatchStatus = 0";
                        sqlComD.Parameters.Clear();
                        sqlComD.Parameters.AddWithValue("@FileName", strFNP);
                        
                        Manager.WriteLog("QUERY 6 - " + sqlComD.CommandText);

                        if (sqlComD.Connection.State != ConnectionState.Open)
                            sqlComD.Connection.Open();

                        MySqlRd = sqlComD.ExecuteReader();

                        if (MySqlRd.HasRows)
                        {
                            // Unlike the other two patch lookups, this one takes the first row
                            // without checking its CatalogID.
                            if (MySqlRd.Read())
                            {
                                // Old File verify
                                szPatchRef = RBrestoreUI.AppendBS(getPatchRefPath());

                                // Create a path sp we can check if the file currently exists
                                szHostPath = szPatchRef + MySqlRd.GetString(MySqlRd.GetOrdinal("BasePatchName"));

                                // Verify that the file exists
                                if (File.Exists(szHostPath))
                                {
                                    bPatchExist = true;
                                }
                                else
                                {
                                    // No patch files exist for the delta file, restore not possible!
                                    bPatchExist = false;
                                }
                            }
                            else
                            {
                                // This branch sets false if Read returns nothing even though
                                // HasRows was true.
                                bPatchExist = false;
                            }
                        }
                        else
                        {
                            // No record exists for the base patch
                            bPatchExist = false;
                        }                        
                        MySqlRd.Close();
                    }
                    // This closes whichever reader supplied the parent search, from either the
                    // first or the second search.
                    sqlRdD.Close();
                }


                if (strPlugin == "Active Directory")
                {     // Check if the host system machine is in an Active Directory capacity
                    string strHost = System.Environment.MachineName; // without domain
                    // If the local machine runs the "Active Directory" service, the user is told
                    // to restart in repair mode. The method then returns before any cRestore is
                    // built.
                    if (RBrestoreUI.hasActDir(strHost))
                    {
                        System.Windows.Forms.MessageBox.Show("Active Directory is Online, please restart the System in Safe Mode: Directory Services Repair Mode to restore Active Directory");
                        // The method returns null here, not a default cRestore, which separates
                        // this stop from the exception path.
                        return null;
                    }
                }
                else if (strPlugin == "SQL Server")
                {
                    // The instance name and the credentials of the backed-up database are stored
                    // on the set, keyed by the entry's SetNameID.
                    sqlComD.CommandText = "SELECT * FROM SetNames WHERE ID = " + lngSetNameID;
                    Manager.WriteLog("QUERY 7 - " + sqlComD.CommandText);
  

                    if (sqlComD.Connection.State != ConnectionState.Open)
                        sqlComD.Connection.Open();

                    MySqlRd = sqlComD.ExecuteReader();

                    if (MySqlRd.HasRows)
                    {
                        if (MySqlRd.Read())
                        {
                            // If SetNames has no such row, the instance, user and password stay
                            // empty. User and password are stored encrypted and decrypted through
                            // DecryptString.
                            if (MySqlRd.GetValue(MySqlRd.GetOrdinal("SQLInstance")) == System.DBNull.Value)
                                sSQLDB_Instance = "";
                            else
                                sSQLDB_Instance = MySqlRd.GetString(MySqlRd.GetOrdinal("SQLInstance"));

                            if (MySqlRd.GetValue(MySqlRd.GetOrdinal("SQLUser")) == System.DBNull.Value)
                                sMSdbUser = "";
                            else
                                sMSdbUser = RBrestoreUI.DecryptString(MySqlRd.GetString(MySqlRd.GetOrdinal("SQLUser")));

                            if (MySqlRd.GetValue(MySqlRd.GetOrdinal("SQLPass")) == System.DBNull.Value)
                                sMSdbPass = "";
                            else
                                sMSdbPass = RBrestoreUI.DecryptString(MySqlRd.GetString(MySqlRd.GetOrdinal("SQLPass")));
                        }
                    }

                    MySqlRd.Close();
                }


                //new function
                restore = new cRestore(
                    lngIdx,
                    strFileName,
                    strExtension,
                    stSubFolder,
                    lngSetNameID,
                    datStamp,
                    strAttributes,
                    strFileName,
                    intStoreM,
                    strStoreName,
                    intEncryptM,
                    strPlugin,
                    SFILE,
                    dblOrigSize,
                    dblPrepSize,
                    lastSUP,
                    strParParentPath,
                    bParentPatch,
                    szHostPath);
                        
                // Delta entries get the parent's details through AddBaseInfo, with 0, null or
                // empty values where no parent row was read. Shadow entries get only bBaseExists.
                // Any other Patch value leaves the cRestore as constructed, with szHostPath null.
                if (lastSUP == (long)eSUP.Delta)
                    restore.AddBaseInfo(
                        lngParentID,
                        strParentPath,
                        sParentExt,
                        szCatSubFolder, // subfolder
                        lngParentSetID,
                        snapShotTime,
                        strParentAttributes,
                        strParentPath, // orig path
                        intStoreP,
                        strParentStoreName,
                        intEncryptP,
                        dblParentSize,
                        dblParentPrep,
                        bPatchExist
                        );
                else if (lastSUP == (long)eSUP.Shadow)
                    restore.bBaseExists = bPatchExist;


                // The returned cRestore's szHostPath is the last base patch path that was checked,
                // which for a delta entry can be the parent's or the entry's own.
                return restore;
            }
            catch (Exception ex)
            {
                // Any failure is logged with its message only. The empty cRestore returned next is
                // distinct from the null returned when the "Active Directory" check stops the
                // restore.
                Manager.WriteLog("Error in PopulateRestore_SQLDB() - " + ex.Message.ToString());
                return new cRestore();
            }
        }
        #endregion
        #endregion
    }
}
