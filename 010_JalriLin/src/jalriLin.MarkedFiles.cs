/*
 * Loads every catalog record marked with Delete = -1, newest DateStamp first, turns each row into
 * a Restore.UIControls.cRestore item and hands it to RBrestoreUI.AddItemToRestore. Separately,
 * GetLongPaths loads the PathID and LongPath table into the dsLongPaths field. Manager.DBType
 * picks the provider for both methods: 0 uses OleDb and 1 uses SqlClient, and the logic is
 * otherwise the same. AddMarkedFilestoRestore reads through the form's shared oleDB or sqlConn
 * connection and closes it when finished, while GetLongPaths opens its own connection from
 * _ConnString. A catalog row only records whether it has a long path ID; the path text itself
 * comes from the LongPaths data.
 */
using System;
using System.IO;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.Windows.Forms;
using System.Security.Cryptography;

namespace JalriLin
{
  /// <summary>
  /// Summary description for jalriLin.
  /// </summary>
  public partial class jalriLin : System.Windows.Forms.Form
  {
    /// <summary>
    /// Builds the restore list from marked catalog rows; any exception is logged and swallowed, so
    /// callers get no error signal, and items added before the failure are not removed here.
    /// </summary>
    private void AddMarkedFilestoRestore()
    {
      long iCount = 0;

      Restore.UIControls.cRestore itemR=null;
      string sFilename;
      string sExtension;
      string sDateStamp;
      string sAttr;
      string sStoreName = null;
      string sSubFolder;
      string sFullPath;
      long lSetName;
      long lID;
      DateTime dtDateStamp;
      int iEncrypt;
      int iStore;
      double dOrigSize;
      double dPrepSize;
      // These locals are declared outside the read loop and keep their values between rows, which
      // is why the patch variables are reset explicitly for every row.
      bool bLongPath = false;
      string oFileName = null;
      ArrayList colTags = new ArrayList();
      ArrayList fileOrigIDs = new ArrayList();
      string sPlugIn;
      long iPatch;
      string sPatchStore = null;
      bool bPatchExists = false;
      string OrigStore = null;

      Restore.UIControls.Manager.WriteLog("CALLING AddMarkedFilestoRestore()...");

      // Only DBType values 0 and 1 are handled; any other value adds nothing and logs nothing
      // beyond the call message.
      if (Restore.UIControls.Manager.DBType == 0)
      {
        try
        {
          OleDbCommand oCmd = new OleDbCommand();
          // Sets the temp path parameters on RBrestoreUI from the reference path before any item
          // is added, so every item is created under the same settings.
          RBrestoreUI.setTempPathParams(this.getRefPath(), "");

          oCmd.Connection = this.oleDB;
          // The shared connection is opened only if it is not already open, and it is closed again
          // once all rows have been read.
          if (this.oleDB.State != ConnectionState.Open) this.oleDB.Open();
          oCmd.CommandText = "SELECT * From [Catalog] Where [Delete]=-1 Order By [DateStamp] DESC";

          Restore.UIControls.Manager.WriteLog("QUERY - " + oCmd.CommandText);
      
          OleDbDataReader oReader = oCmd.ExecuteReader();

          // With no matching rows the loop is skipped and nothing is added to the restore list.
          if ((oReader != null) && (oReader.HasRows))
          {
            while (oReader.Read())
            {
              lID = oReader.GetInt32(oReader.GetOrdinal("ID"));

              // Each nullable column is compared with DBNull.Value before its typed getter is
              // called, because GetInt32, GetString and GetDouble throw on DBNull; null columns
              // fall back to 0, "" or null instead.
              if (oReader.GetValue(oReader.GetOrdinal("LongPathID"))==System.DBNull.Value)
                bLongPath=false;
              else
              {
                bLongPath = true;
                oReader.GetInt32(oReader.GetOrdinal("LongPathID"));
                //only need to get LongPathID, already have path in memory
              }

              sFilename = oReader.GetString(oReader.GetOrdinal("Filename"));
              
              // When the File column is null, the Filename value stands in as the original file
              // name.
              if (oReader.GetValue(oReader.GetOrdinal("File"))==System.DBNull.Value)
                oFileName = sFilename;
              else
                oFileName = oReader.GetString(oReader.GetOrdinal("File"));
          
              // Extension, SetNameID, DateStamp and Attributes are read without DBNull checks, so
              // a null in any of them throws, jumps to the catch and ends the load for all
              // remaining rows.
              sExtension = oReader.GetString(oReader.GetOrdinal("Extension"));
              lSetName = oReader.GetInt32(oReader.GetOrdinal("SetNameID"));
              dtDateStamp = (DateTime)oReader.GetDateTime(oReader.GetOrdinal("DateStamp"));
              // The Attributes column is stored in encrypted form and is decrypted through
              // RBrestoreUI before it goes into the item.
              sAttr = this.RBrestoreUI.DecryptString(oReader.GetString(oReader.GetOrdinal("Attributes")));

              if (oReader.GetValue(oReader.GetOrdinal("StoreMethod"))==System.DBNull.Value)
                iStore=0;
              else
                iStore = oReader.GetInt32(oReader.GetOrdinal("StoreMethod"));
        
              // With StoreMethod 0, or a null StoreMethod, the store name is built from Filename
              // and Extension: for example "report" and "txt" give "report.txt". Any other method
              // takes the StoreName column as is.
              if (iStore == 0)
                sStoreName = oReader.GetString(oReader.GetOrdinal("Filename")) + '.' + sExtension;
              else
                sStoreName = oReader.GetString(oReader.GetOrdinal("StoreName"));

              if (oReader.GetValue(oReader.GetOrdinal("EncryptMethod"))==System.DBNull.Value)
                iEncrypt=0;
              else
                iEncrypt = oReader.GetInt32(oReader.GetOrdinal("EncryptMethod"));

              if (oReader.GetValue(oReader.GetOrdinal("SubFolder"))==System.DBNull.Value)
                sSubFolder = "";
              else
                sSubFolder = oReader.GetString(oReader.GetOrdinal("SubFolder"));

              if (oReader.GetValue(oReader.GetOrdinal("OrigSize"))==System.DBNull.Value)
                dOrigSize = 0;
              else
                dOrigSize = oReader.GetDouble(oReader.GetOrdinal("OrigSize"));

              if (oReader.GetValue(oReader.GetOrdinal("PrepSize"))==System.DBNull.Value)
                dPrepSize = 0;
              else
                dPrepSize = oReader.GetDouble(oReader.GetOrdinal("PrepSize"));

              if (oReader.GetValue(oReader.GetOrdinal("Patch"))==System.DBNull.Value)
                iPatch = 0;
              else
                iPatch = oReader.GetInt32(oReader.GetOrdinal("Patch"));

              if (oReader.GetValue(oReader.GetOrdinal("Plugin"))==System.DBNull.Value)
                sPlugIn = "";
              else
                sPlugIn = oReader.GetString(oReader.GetOrdinal("Plugin"));

              if (oReader.GetValue(oReader.GetOrdinal("FullPFolder"))==System.DBNull.Value)
                sFullPath = "";
              else
                sFullPath = oReader.GetString(oReader.GetOrdinal("FullPFolder"));

              // A PatchName that is null, empty or a single space leaves sPatchStore null. Any
              // other name is joined to the patch reference path through AppendBS.
              if (oReader.GetValue(oReader.GetOrdinal("PatchName"))==System.DBNull.Value)
                sPatchStore = null;
              else
              {
                sPatchStore = null;
                OrigStore = oReader.GetString(oReader.GetOrdinal("PatchName"));
                if ((OrigStore != null) && (OrigStore != "") && (OrigStore != " "))
                  sPatchStore = RBrestoreUI.AppendBS(this.getPatchRefPath()) + OrigStore;
              }

              // Reset for every row so that an earlier row's patch result is not carried over; it
              // becomes true only when a patch path was built and a file exists there.
              bPatchExists = false;
              if ((sPatchStore != null) && (File.Exists(sPatchStore)))
                bPatchExists = true;
              
              // The filename is passed in two constructor slots, and oFileName (the File column,
              // or Filename as fallback) is passed separately.
              itemR = new Restore.UIControls.cRestore(lID, sFilename, sExtension, 
                sSubFolder, lSetName, dtDateStamp, sAttr, sFilename, iStore, sStoreName, 
                iEncrypt, sPlugIn, oFileName, dOrigSize, dPrepSize, iPatch, "",
                false, "");
              
              // The long-path flag, the full folder, the resolved patch path and the patch-exists
              // flag are set on the item after construction.
              itemR.bPathID = bLongPath;
              itemR.FullPFolder = sFullPath;
              itemR.PatchName = sPatchStore;
              itemR.bPatchExists = bPatchExists;

              sFilename = itemR.FileName;
              dtDateStamp = itemR.DateStamp;
              sPlugIn= itemR.PlugIn;
              
              RBrestoreUI.AddItemToRestore(itemR);

              iCount++;
            }

            oReader.Close();
          }

          this.oleDB.Close();
        }
        catch (Exception exc)
        {
          // Logs only the exception message; the reader and connection are not closed on this
          // path.
          Restore.UIControls.Manager.WriteLog("ERROR in AddMarkedFilestoRestore() - " + exc.Message);
        }
      }
      else if (Restore.UIControls.Manager.DBType == 1)
      {
        try
        {
          // Same steps as the OleDb branch, using the shared sqlConn and SqlClient types; a change
          // to the row mapping has to be made in both branches.
          SqlCommand oCmd = new SqlCommand();
          RBrestoreUI.setTempPathParams(this.getRefPath(), "");

          oCmd.Connection = this.sqlConn;
          if (this.sqlConn.State != ConnectionState.Open) this.sqlConn.Open();
          oCmd.CommandText = "SELECT * From [Catalog] Where [Delete]=-1 Order By [DateStamp] DESC";

          Restore.UIControls.Manager.WriteLog("QUERY - " + oCmd.CommandText);
      
          SqlDataReader oReader = oCmd.ExecuteReader();

          if ((oReader != null) && (oReader.HasRows))
          {
            while (oReader.Read())
            {
              lID = oReader.GetInt32(oReader.GetOrdinal("ID"));

              if (oReader.GetValue(oReader.GetOrdinal("LongPathID"))==System.DBNull.Value)
                bLongPath=false;
              else
              {
                bLongPath = true;
                oReader.GetInt32(oReader.GetOrdinal("LongPathID"));
                //only need to get LongPathID, already have path in memory
              }

              sFilename = oReader.GetString(oReader.GetOrdinal("Filename"));
              
              if (oReader.GetValue(oReader.GetOrdinal("File"))==System.DBNull.Value)
                oFileName = sFilename;
              else
                oFileName = oReader.GetString(oReader.GetOrdinal("File"));
          
              sExtension = oReader.GetString(oReader.GetOrdinal("Extension"));
              lSetName = oReader.GetInt32(oReader.GetOrdinal("SetNameID"));
              dtDateStamp = (DateTime)oReader.GetDateTime(oReader.GetOrdinal("DateStamp"));
              sAttr = this.RBrestoreUI.DecryptString(oReader.GetString(oReader.GetOrdinal("Attributes")));

              if (oReader.GetValue(oReader.GetOrdinal("StoreMethod"))==System.DBNull.Value)
                iStore=0;
              else
                iStore = oReader.GetInt32(oReader.GetOrdinal("StoreMethod"));
        
              // As in the OleDb branch, StoreMethod 0 builds the store name as Filename + "." +
              // Extension; any other method reads StoreName.
              if (iStore == 0)
                sStoreName = oReader.GetString(oReader.GetOrdinal("Filename")) + '.' + sExtension;
              else
                sStoreName = oReader.GetString(oReader.GetOrdinal("StoreName"));

              if (oReader.GetValue(oReader.GetOrdinal("EncryptMethod"))==System.DBNull.Value)
                iEncrypt=0;
              else
                iEncrypt = oReader.GetInt32(oReader.GetOrdinal("EncryptMethod"));

              if (oReader.GetValue(oReader.GetOrdinal("SubFolder"))==System.DBNull.Value)
                sSubFolder = "";
              else
                sSubFolder = oReader.GetString(oReader.GetOrdinal("SubFolder"));

              if (oReader.GetValue(oReader.GetOrdinal("OrigSize"))==System.DBNull.Value)
                dOrigSize = 0;
              else
                dOrigSize = oReader.GetDouble(oReader.GetOrdinal("OrigSize"));

              if (oReader.GetValue(oReader.GetOrdinal("PrepSize"))==System.DBNull.Value)
                dPrepSize = 0;
              else
                dPrepSize = oReader.GetDouble(oReader.GetOrdinal("PrepSize"));

              if (oReader.GetValue(oReader.GetOrdinal("Patch"))==System.DBNull.Value)
                iPatch = 0;
              else
                iPatch = oReader.GetInt32(oReader.GetOrdinal("Patch"));

              if (oReader.GetValue(oReader.GetOrdinal("Plugin"))==System.DBNull.Value)
                sPlugIn = "";
              else
                sPlugIn = oReader.GetString(oReader.GetOrdinal("Plugin"));

              if (oReader.GetValue(oReader.GetOrdinal("FullPFolder"))==System.DBNull.Value)
                sFullPath = "";
              else
                sFullPath = oReader.GetString(oReader.GetOrdinal("FullPFolder"));

              if (oReader.GetValue(oReader.GetOrdinal("PatchName"))==System.DBNull.Value)
                sPatchStore = null;
              else
              {
                sPatchStore = null;
                OrigStore = oReader.GetString(oReader.GetOrdinal("PatchName"));
                // The same empty or single-space check applies here, so these values yield no
                // patch path.
                if ((OrigStore != null) && (OrigStore != "") && (OrigStore != " "))
                  sPatchStore = RBrestoreUI.AppendBS(this.getPatchRefPath()) + OrigStore;
              }

              bPatchExists = false;
              if ((sPatchStore != null) && (File.Exists(sPatchStore)))
                bPatchExists = true;
              
              itemR = new Restore.UIControls.cRestore(lID, sFilename, sExtension, 
                sSubFolder, lSetName, dtDateStamp, sAttr, sFilename, iStore, sStoreName, 
                iEncrypt, sPlugIn, oFileName, dOrigSize, dPrepSize, iPatch, "",
                false, "");
              
              itemR.bPathID = bLongPath;
              itemR.FullPFolder = sFullPath;
              itemR.PatchName = sPatchStore;
              itemR.bPatchExists = bPatchExists;

              sFilename = itemR.FileName;
              dtDateStamp = itemR.DateStamp;
              sPlugIn= itemR.PlugIn;
              
              RBrestoreUI.AddItemToRestore(itemR);

              iCount++;
            }

            oReader.Close();
          }

          this.sqlConn.Close();
        }
        catch (Exception exc)
        {
          Restore.UIControls.Manager.WriteLog("ERROR in AddMarkedFilestoRestore() - " + exc.Message);
        }
      }

    }

    /// <summary>
    /// Fills dsLongPaths with every PathID and LongPath pair; errors are logged and not rethrown.
    /// </summary>
    private void GetLongPaths()
    {
      Restore.UIControls.Manager.WriteLog("CALLING GetLongPaths()...");

      string sSelect = "";

      try
      {
        sSelect = "Select [PathID], [LongPath] from [LongPaths]";
        Restore.UIControls.Manager.WriteLog("QUERY - " + sSelect);

        // The field is replaced with a new empty DataTable and oData refers to that same table, so
        // the Fill below fills dsLongPaths directly. If the fill fails, the field is left empty or
        // only partly filled.
        DataTable oData = dsLongPaths = new DataTable();

        if (Restore.UIControls.Manager.DBType == 0)
        {
          try
          {
            // Uses a connection of its own built from _ConnString rather than the shared one, and
            // the using block disposes it even when Fill throws.
            using (OleDbConnection conn = new OleDbConnection(_ConnString))
            {
              OleDbCommand cmd = new OleDbCommand(sSelect, conn);
              conn.Open();    
                
              OleDbDataAdapter myadapter = new OleDbDataAdapter();
              myadapter.SelectCommand = cmd;
              // Fill adds one row per LongPaths record, with columns PathID and LongPath.
              myadapter.Fill(oData);

              conn.Close();
              myadapter = null;
              cmd = null;

            }
          }
          catch(Exception exc)
          {
            Restore.UIControls.Manager.WriteLog("ERROR in GetLongPaths() - " + exc.Message.ToString());
          }
        }
        else if (Restore.UIControls.Manager.DBType == 1)
        {
          try
          {
            // The SqlClient counterpart of the OleDb block, with the same query and the same
            // target table.
            using (SqlConnection conn = new SqlConnection(_ConnString))
            {
              SqlCommand cmd = new SqlCommand(sSelect, conn);
              conn.Open();    
                
              SqlDataAdapter myadapter = new SqlDataAdapter();
              myadapter.SelectCommand = cmd;
              myadapter.Fill(oData);

              conn.Close();
              myadapter = null;
              cmd = null;

            }
          }
          catch(Exception exc)
          {
            Restore.UIControls.Manager.WriteLog("ERROR in GetLongPaths() - " + exc.Message.ToString());
          }
        }
      }
      catch (Exception exc1)
      {
        // The outer catch covers failures outside the provider-specific try blocks, such as the
        // logging call or the table creation.
        Restore.UIControls.Manager.WriteLog("ERROR in GetLongPaths() - " + exc1.Message.ToString());
      }
    }
  }
}
