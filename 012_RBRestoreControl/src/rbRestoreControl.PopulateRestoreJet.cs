/*
 * Turns one catalog row, read through an OLE DB reader, into a cRestore object that describes one
 * item to restore. For patched entries it runs more queries against the same connection to find
 * the base patch file. Patch value 1 means the entry has a base file of its own, recorded in the
 * Patch table. Patch value 2 means the base comes from an earlier Patch = 1 catalog row, whose
 * details are attached through AddBaseInfo. Plugin values can stop the restore (Active Directory)
 * or cause set-level SQL settings to be read (SQL Server).
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.Windows.Forms;
using System.Text;
using System.Data.SqlClient;
using System.IO;

using Xceed.Zip;
using Xceed.FileSystem;

using RBSysLibNet82;
using Restore.UIControls;
using Microsoft.Experimental.IO;

using Dart.PowerTCP.Ftp;

namespace RBRestoreControl
{
    public partial class rbRestoreControl : System.Windows.Forms.Form
    {

        #region PopulateRestore
        /// <summary>
        /// The caller's reader must be positioned on a Catalog row, and it is closed partway
        /// through. Returns null when the Active Directory check blocks the restore. Returns an
        /// empty cRestore when any step throws. Otherwise returns a filled cRestore.
        /// </summary>
        private cRestore PopulateRestore(OleDbDataReader oleReader)
        {
            Manager.WriteLog("CALLING PopulateRestore()...");
            string str = null;
            string strExt, strAdd;
            Int64 intSel, intSetName;
            DateTime dateStamp;
            string strAttrib, strPath, strStore, strPlugin, strDriveType, strSub;
            double dOriginalSize, dPrepSize;
            string strUNC, strUser, strPass;
            Int64 intPatch;
            int intStore, intEncrypt;
            bool isBaseExists = false;
            bool isLong = false;
            Int64 lngID = 0L;
            string strBasePath = null, strBaseExt = null, strBaseSub = null, strBaseAttrib = null, strBaseStore = null;
            Int64 intBaseSel = 0L;
            Int64 intReposID = 0L;
            DateTime dateBaseStamp = default(DateTime);
            int intBaseStore = 0, intBaseEncrypt = 0;
            double dBaseOrigSize = 0, dBasePrepSize = 0;
            string strBaseTemp = "";
            string strBaseName = null;
            string strInstance = "";
            // One command object serves every lookup below; its text and parameters are replaced
            // before each query.
            OleDbCommand cmd = new OleDbCommand();
            cmd.Connection = getConnection();
            OleDbDataReader oleBaseReader, newReader;
            cRestore ri;

            try
            {
                //Obtain the values from the Catalog Table
                intSel = oleReader.GetInt32(oleReader.GetOrdinal("ID"));
                // A non-null LongPathID marks a path held in the LongPaths table; lngID is kept so
                // base lookups can match on the path ID instead of the filename.
                if (oleReader.GetValue(oleReader.GetOrdinal("LongPathID")) == System.DBNull.Value)
                    isLong = false;
                else
                {
                    isLong = true;
                    lngID = oleReader.GetInt32(oleReader.GetOrdinal("LongPathID"));
                }
                str = oleReader.GetString(oleReader.GetOrdinal("OrigName"));
                strPath = oleReader.GetString(oleReader.GetOrdinal("File"));
                strExt = oleReader.GetString(oleReader.GetOrdinal("Extension"));
                intSetName = oleReader.GetInt32(oleReader.GetOrdinal("SetNameID"));
                dateStamp = oleReader.GetDateTime(oleReader.GetOrdinal("DateStamp"));
                // Attributes are stored encrypted and are decrypted here before being passed on.
                strAttrib = RBrestoreUI.DecryptString(oleReader.GetString(oleReader.GetOrdinal("Attributes")));
                strUNC = "";
                if (oleReader.GetValue(oleReader.GetOrdinal("StoreMethod")) == System.DBNull.Value)
                    intStore = 0;
                else
                    intStore = oleReader.GetInt32(oleReader.GetOrdinal("StoreMethod"));
                // StoreMethod 0 (or null, treated as 0) builds the stored name from Filename and
                // Extension, e.g. "report" and "doc" give "report.doc"; any other method uses the
                // StoreName column as is.
                if (intStore == 0)
                    strStore = oleReader.GetString(oleReader.GetOrdinal("Filename")) + "." + strExt;
                else
                    strStore = oleReader.GetString(oleReader.GetOrdinal("StoreName"));
                if (oleReader.GetValue(oleReader.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
                    intEncrypt = 0;
                else
                    intEncrypt = oleReader.GetInt32(oleReader.GetOrdinal("EncryptMethod"));
                if (oleReader.GetValue(oleReader.GetOrdinal("SubFolder")) == System.DBNull.Value)
                    strSub = "";
                else
                    strSub = oleReader.GetString(oleReader.GetOrdinal("SubFolder"));
                if (oleReader["OrigSize"] == null || oleReader["OrigSize"] == System.DBNull.Value)
                    dOriginalSize = 0;
                else
                    dOriginalSize = Convert.ToDouble(oleReader["OrigSize"]);
                if (oleReader["PrepSize"] == null || oleReader["PrepSize"] == System.DBNull.Value)
                    dPrepSize = 0;
                else
                    dPrepSize = Convert.ToDouble(oleReader["PrepSize"]);
                // A null Patch is treated as 0, which skips both patch branches below.
                if (oleReader.GetValue(oleReader.GetOrdinal("Patch")) == System.DBNull.Value)
                    intPatch = 0L;
                else
                    intPatch = oleReader.GetInt32(oleReader.GetOrdinal("Patch"));
                if (oleReader.GetValue(oleReader.GetOrdinal("Plugin")) == System.DBNull.Value)
                    strPlugin = "";
                else
                    strPlugin = oleReader.GetString(oleReader.GetOrdinal("Plugin"));
                // FullPFolder is kept in strDriveType and later serves as a SubFolder filter when
                // searching for the base row.
                if (oleReader.GetValue(oleReader.GetOrdinal("FullPFolder")) == System.DBNull.Value)
                    strDriveType = "";
                else
                    strDriveType = oleReader.GetString(oleReader.GetOrdinal("FullPFolder"));
                // The caller's reader is closed once all fields are copied to locals, so the
                // caller cannot read more rows from it after this call.
                oleReader.Close();

                if (intPatch == 1L)
                {
                    // Names longer than 255 characters are cut to their first 250 for the Patch
                    // lookup, e.g. a 300-character name is matched on characters 0–249, while a
                    // 255-character name is used whole.
                    if (str.Length > 255)
                        strAdd = str.Substring(0, 250);
                    else
                        strAdd = str;
                    // The set ID is inserted as a number, and the name goes in as a positional "?"
                    // parameter; OLE DB binds these by order, not by name.
                    cmd.CommandText = "SELECT * FROM Patch WHERE FileName = ? AND SetNameID = " + intSetName + " AND PatchStatus = 0";
                    cmd.Parameters.Clear();
                    cmd.Parameters.AddWithValue("?", strAdd);
                    if (RBrestoreUI.bDevLog) Manager.WriteLog("PopulateRestore() Query(1) - " + cmd.CommandText, 3);
                    // The connection is opened only when it is not already open, so repeated
                    // queries reuse one open connection.
                    if (cmd.Connection.State == ConnectionState.Open) { } else cmd.Connection.Open();
                    oleBaseReader = cmd.ExecuteReader();
                    if (oleBaseReader.HasRows)
                    {
                        while (oleBaseReader.Read())
                        {
                            // Several Patch rows can share a filename, so only the row whose
                            // CatalogID equals this entry's ID counts. The loop stops there, and
                            // any row that does not match leaves isBaseExists false.
                            if (intSel == oleBaseReader.GetInt32(oleBaseReader.GetOrdinal("CatalogID")))
                            {
                                // The base file path is the patch reference folder, with a
                                // trailing backslash ensured, followed by BasePatchName;
                                // isBaseExists reflects whether that file is on disk.
                                strBaseName = RBrestoreUI.AppendBS(getPatchRefPath()) + oleBaseReader.GetString(oleBaseReader.GetOrdinal("BasePatchName"));
                                if (File.Exists(strBaseName))
                                    isBaseExists = true;
                                else
                                    isBaseExists = false;
                                break;
                            }
                            else
                            {
                                isBaseExists = false;
                            }
                        }
                    }
                    else
                    {
                        isBaseExists = false;
                    }
                    oleBaseReader.Close();
                }

                bool LongName = false;
                string AdditionalQuery = "";
                // For Patch = 2 the base is the newest Patch = 1 catalog row for the same file in
                // the same set.
                if (intPatch == 2L)
                {
                    // With a FullPFolder value, the search keeps rows whose SubFolder matches it.
                    // Without one, it keeps rows with a smaller ID, e.g. entry 57 looks only at
                    // rows 1–56, newest DateStamp first.
                    if (strDriveType != "")
                    {
                        if (isLong)
                        {
                            AdditionalQuery = "SELECT * FROM Catalog WHERE LongPathID = " + lngID + " AND SetNameID = " + intSetName + " AND SubFolder LIKE '" + strDriveType + "' AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            AdditionalQuery = "SELECT * FROM Catalog WHERE Filename = '" + str + "' AND SetNameID = " + intSetName + " AND SubFolder LIKE '" + strDriveType + "' AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                    }
                    else
                    {
                        if (isLong)
                        {
                            AdditionalQuery = "SELECT * FROM Catalog WHERE LongPathID = " + lngID + " AND SetNameID = " + intSetName + " AND ID < " + intSel + " AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            AdditionalQuery = "SELECT * FROM Catalog WHERE Filename = '" + str + "' AND SetNameID = " + intSetName + " AND ID < " + intSel + " AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                    }

                    cmd.CommandText = AdditionalQuery;
                    cmd.Parameters.Clear();
                    if (RBrestoreUI.bDevLog) Manager.WriteLog("PopulateRestore() Query(2) - " + cmd.CommandText, 3);
                    if (cmd.Connection.State == ConnectionState.Open) { } else cmd.Connection.Open();
                    oleBaseReader = cmd.ExecuteReader();
                    // If the first search finds nothing, a second search runs with parameters.
                    // Where a folder is known, SubFolder must now equal the value FirstSlash
                    // derives from FullPFolder.
                    if (!oleBaseReader.HasRows)
                    {
                        cmd.Parameters.Clear();
                        if (strDriveType != "")
                        {
                            strBaseTemp = FirstSlash(strDriveType);

                            if (isLong)
                            {
                                AdditionalQuery = "SELECT * FROM Catalog WHERE LongPathID = " + lngID + " AND SetNameID = " + intSetName + " AND SubFolder = ? AND Patch = 1 ORDER BY DateStamp DESC";
                                // A null result from FirstSlash is bound as an empty string so the
                                // parameter always has a value.
                                cmd.Parameters.AddWithValue("?", strBaseTemp ?? "");
                            }
                            else
                            {
                                AdditionalQuery = "SELECT * FROM Catalog WHERE Filename = ? AND SetNameID = " + intSetName + " AND SubFolder = ? AND Patch = 1 ORDER BY DateStamp DESC";
                                cmd.Parameters.AddWithValue("?", str);
                                cmd.Parameters.AddWithValue("?", strBaseTemp ?? "");
                            }
                        }
                        else
                        {
                            if (isLong)
                            {
                                AdditionalQuery = "SELECT * FROM Catalog WHERE LongPathID = " + lngID + " AND SetNameID = " + intSetName + " AND ID < " + intSel + " AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                            else
                            {
                                AdditionalQuery = "SELECT * FROM Catalog WHERE Filename = ? AND SetNameID = " + intSetName + " AND ID < " + intSel + " AND Patch = 1 ORDER BY DateStamp DESC";
                                cmd.Parameters.AddWithValue("?", str);
                            }
                        }

                        // The empty reader from the first search is closed before the second
                        // search replaces it.
                        oleBaseReader.Close();

                        cmd.CommandText = AdditionalQuery;
                        if (RBrestoreUI.bDevLog) Manager.WriteLog("PopulateRestore() Query(3) - " + cmd.CommandText, 3);
                        if (cmd.Connection.State == ConnectionState.Open) { } else cmd.Connection.Open();
                        oleBaseReader = cmd.ExecuteReader();
                    }

                    // Only the first row is read, which is the newest base because of ORDER BY
                    // DateStamp DESC.
                    if (oleBaseReader.HasRows)
                    {
                        if (oleBaseReader.Read())
                        {
                            intBaseSel = oleBaseReader.GetInt32(oleBaseReader.GetOrdinal("ID"));
                            // A null Filename marks a long-path base row, so its real path is
                            // fetched from LongPaths by PathID.
                            if (oleBaseReader.GetValue(oleBaseReader.GetOrdinal("Filename")) == System.DBNull.Value)
                            {
                                lngID = oleBaseReader.GetInt32(oleBaseReader.GetOrdinal("LongpathID"));
                                cmd.CommandText = "SELECT * FROM LongPaths WHERE PathID = " + lngID;
                                cmd.Parameters.Clear();
                                if (RBrestoreUI.bDevLog) Manager.WriteLog("PopulateRestore() Query(4) - " + cmd.CommandText, 3);
                                if (cmd.Connection.State == ConnectionState.Open) { } else cmd.Connection.Open();
                                newReader = cmd.ExecuteReader();
                                // If LongPaths has no row for that ID, strBasePath stays null.
                                if (newReader.Read())
                                    strBasePath = newReader.GetString(newReader.GetOrdinal("LongPath"));
                                newReader.Close();
                            }
                            else
                            {
                                strBasePath = oleBaseReader.GetString(oleBaseReader.GetOrdinal("Filename"));
                            }

                            // The base row's fields are read with the same null defaults as the
                            // current entry's fields above.
                            strBaseExt = oleBaseReader.GetString(oleBaseReader.GetOrdinal("Extension"));
                            intReposID = oleBaseReader.GetInt32(oleBaseReader.GetOrdinal("SetNameID"));
                            dateBaseStamp = oleBaseReader.GetDateTime(oleBaseReader.GetOrdinal("DateStamp"));
                            strBaseAttrib = RBrestoreUI.DecryptString(oleBaseReader.GetString(oleBaseReader.GetOrdinal("Attributes")));
                            strUNC = "";
                            if (oleBaseReader.GetValue(oleBaseReader.GetOrdinal("StoreMethod")) == System.DBNull.Value)
                                intBaseStore = 0;
                            else
                                intBaseStore = oleBaseReader.GetInt32(oleBaseReader.GetOrdinal("StoreMethod"));
                            // As for the current entry, store method 0 builds the name from
                            // Filename and an extension, and any other method uses StoreName.
                            if (intBaseStore == 0)
                                strBaseStore = oleBaseReader.GetString(oleBaseReader.GetOrdinal("Filename")) + "." + strExt;
                            else
                                strBaseStore = oleBaseReader.GetString(oleBaseReader.GetOrdinal("StoreName"));
                            if (oleBaseReader.GetValue(oleBaseReader.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
                                intBaseEncrypt = 0;
                            else
                                intBaseEncrypt = oleBaseReader.GetInt32(oleBaseReader.GetOrdinal("EncryptMethod"));
                            if (oleBaseReader.GetValue(oleBaseReader.GetOrdinal("SubFolder")) == System.DBNull.Value)
                                strBaseSub = "";
                            else
                                strBaseSub = oleBaseReader.GetString(oleBaseReader.GetOrdinal("SubFolder"));
                            if (oleBaseReader["OrigSize"] == null || oleBaseReader["OrigSize"] == System.DBNull.Value)
                                dBaseOrigSize = 0;
                            else
                                dBaseOrigSize = Convert.ToDouble(oleBaseReader["OrigSize"]);
                            if (oleBaseReader["PrepSize"] == null || oleBaseReader["PrepSize"] == System.DBNull.Value)
                                dBasePrepSize = 0;
                            else
                                dBasePrepSize = Convert.ToDouble(oleBaseReader["PrepSize"]);
                            // The same 250-character truncation as above applies to the base path
                            // before it is looked up in the Patch table.
                            if (strBasePath.Length > 255)
                                strAdd = strBasePath.Substring(0, 250);
                            else
                                strAdd = strBasePath;
                            cmd.CommandText = "SELECT * FROM Patch WHERE FileName = ? AND SetNameID = " + intSetName + " AND PatchStatus = 0";
                            cmd.Parameters.Clear();
                            cmd.Parameters.AddWithValue("?", strAdd);
                            if (RBrestoreUI.bDevLog) Manager.WriteLog("PopulateRestore() Query(5) - " + cmd.CommandText, 3);
                            if (cmd.Connection.State == ConnectionState.Open) { } else cmd.Connection.Open();
                            newReader = cmd.ExecuteReader();
                            if (newReader.HasRows)
                            {
                                while (newReader.Read())
                                {
                                    // Here the Patch row must point at the base catalog row
                                    // (intBaseSel), not at this entry, because the base row owns
                                    // the base patch file.
                                    if (intBaseSel == newReader.GetInt32(newReader.GetOrdinal("CatalogID")))
                                    {
                                        strBaseName = RBrestoreUI.AppendBS(getPatchRefPath()) + newReader.GetString(newReader.GetOrdinal("BasePatchName"));
                                        if (File.Exists(strBaseName))
                                            isBaseExists = true;
                                        else
                                            isBaseExists = false;
                                        break;
                                    }
                                    else
                                    {
                                        isBaseExists = false;
                                    }
                                }
                            }
                            else
                            {
                                isBaseExists = false;
                            }
                            newReader.Close();
                        }
                    }
                    else
                    {
                        // When no base catalog row is found, the Patch table is searched by this
                        // entry's own name. Its first row is taken without checking CatalogID.
                        if (str.Length > 255)
                            strAdd = str.Substring(0, 250);
                        else
                            strAdd = str;
                        cmd.CommandText = "SELECT * FROM Patch WHERE FileName = ? AND SetNameID = " + intSetName + " AND PatchStatus = 0";
                        cmd.Parameters.Clear();
                        cmd.Parameters.AddWithValue("?", strAdd);
                        if (RBrestoreUI.bDevLog) Manager.WriteLog("PopulateRestore() Query(6) - " + cmd.CommandText, 3);
                        if (cmd.Connection.State == ConnectionState.Open) { } else cmd.Connection.Open();
                        newReader = cmd.ExecuteReader();
                        if (newReader.HasRows)
                        {
                            if (newReader.Read())
                            {
                                strBaseName = RBrestoreUI.AppendBS(getPatchRefPath()) + newReader.GetString(newReader.GetOrdinal("BasePatchName"));
                                if (File.Exists(strBaseName))
                                    isBaseExists = true;
                                else
                                    isBaseExists = false;
                            }
                        }
                        else
                        {
                            isBaseExists = false;
                        }
                        newReader.Close();
                    }
                    // The base-row reader is closed for both outcomes, found or not found.
                    oleBaseReader.Close();
                }

                // An Active Directory item cannot be restored while Active Directory is online on
                // this machine. The user is told to restart in Directory Services Repair Mode, and
                // null is returned without building a cRestore.
                if (strPlugin == "Active Directory")
                {
                    string strServer = Environment.MachineName;
                    if (RBrestoreUI.hasActDir(strServer))
                    {
                        MessageBox.Show("Active Directory is Online, please restart the System in Safe Mode: Directory Services Repair Mode to restore Active Directory");
                        return null;
                    }
                }
                else
                {
                    if (strPlugin == "SQL Server")
                    {
                        // For SQL Server items, the set's instance name and stored credentials are
                        // read from SetNames. The credentials are decrypted, and null columns
                        // become empty strings.
                        cmd.CommandText = "SELECT * FROM SetNames WHERE ID = " + intSetName;
                        cmd.Parameters.Clear();
                        if (RBrestoreUI.bDevLog) Manager.WriteLog("PopulateRestore() Query(7) - " + cmd.CommandText, 3);
                        if (cmd.Connection.State == ConnectionState.Open) { } else cmd.Connection.Open();
                        newReader = cmd.ExecuteReader();
                        if (newReader.HasRows)
                        {
                            if (newReader.Read())
                            {
                                if (newReader.GetValue(newReader.GetOrdinal("SQLInstance")) == System.DBNull.Value)
                                    strInstance = "";
                                else
                                    strInstance = newReader.GetString(newReader.GetOrdinal("SQLInstance"));
                                if (newReader.GetValue(newReader.GetOrdinal("SQLUser")) == System.DBNull.Value)
                                    strUser = "";
                                else
                                    strUser = RBrestoreUI.DecryptString(newReader.GetString(newReader.GetOrdinal("SQLUser")));
                                if (newReader.GetValue(newReader.GetOrdinal("SQLPass")) == System.DBNull.Value)
                                    strPass = "";
                                else
                                    strPass = RBrestoreUI.DecryptString(newReader.GetString(newReader.GetOrdinal("SQLPass")));
                            }
                        }
                        newReader.Close();
                    }
                }

                // The restore item is built only from the current row's values. strUNC is empty in
                // every path, and LongName is false.
                ri = new cRestore(intSel, str, strExt, strSub, intSetName, dateStamp, strAttrib, str, intStore, strStore, intEncrypt, strPlugin, strPath,
                    dOriginalSize, dPrepSize, intPatch, strUNC, LongName, strBaseName);

                // Patch = 2 entries get the full base record along with whether its base file
                // exists. Patch = 1 entries get only the existence flag. Other entries get
                // neither.
                if (intPatch == 2L)
                {
                    ri.AddBaseInfo(intBaseSel, strBasePath, strBaseExt, strBaseSub, intReposID, dateBaseStamp, strBaseAttrib, strBasePath, intBaseStore, strBaseStore, intBaseEncrypt, dBaseOrigSize, dBasePrepSize, isBaseExists);
                }
                else
                {
                    if (intPatch == 1L)
                    {
                        ri.bBaseExists = isBaseExists;
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception, such as a missing column, a type mismatch or a query failure, is
                // logged. An empty cRestore is returned, which callers can tell apart from the
                // null returned for blocked Active Directory restores.
                Manager.WriteLog("Error in PopulateRestore() - " + ex.Message.ToString());
                ri = new cRestore();
            }
            return ri;
        }
        #endregion PopulateRestore

    }
}
