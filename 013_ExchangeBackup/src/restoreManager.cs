/*
 * Restores an Exchange backup laid out as a directory tree, where each directory may hold a
 * metadata file describing one store object. Restore walks the tree depth-first; ExRestore first
 * expands nested zip archives in every directory and then walks it the same way. For each
 * directory, the metadata picks an IRestorer by content type, any missing parent folders are
 * created from the top down, and the restorer runs with the chosen mode. Its per-item failures are
 * forwarded through RestoreItemFailed. The static helpers rebuild a single CDO item from a zipped
 * item stream that holds metadata and content.
 */
using System;
using System.IO;
using Stream = System.IO.Stream;
using System.Collections;
using System.Text;

using CDO;
using ADODB;

using ICSharpCode.SharpZipLib.Zip;
using Xceed.FileSystem;
using Xceed.Zip;
using Microsoft.ApplicationBlocks.ExceptionManagement;

namespace ExchangeBackup
{
	public sealed class RestoreManager
	{
		/// <summary>
		/// Raised with this manager as sender for each item failure reported by any restorer
		/// created during a walk. CreateDirectoryFailed is raised when a missing folder could not
		/// be created, and the walk still restores that directory afterwards.
		/// </summary>
		public event RestorerItemFailedEventHandler RestoreItemFailed;
		public event RestorerItemFailedEventHandler CreateDirectoryFailed;

		public RestoreManager()
		{
		}

		/// <summary>
		/// Walks the tree as it is on disk, without expanding nested archives first.
		/// </summary>
		public void Restore(string restorePath, Session session, RestoreMode mode)
		{						
			RestorerRecursiveProc(restorePath, session, mode);
		}		

        /// <summary>
        /// Directory.GetDirectories takes its snapshot before any subfolder is unpacked, so folders
        /// created by extraction are not themselves scanned for archives. The first folder that
        /// throws stops the unpacking of all remaining folders.
        /// </summary>
        public void ExRestore(string restorePath, Session session, RestoreMode mode)
        {
            try
            {
                unpackZip(restorePath);
                foreach (string folder in Directory.GetDirectories(restorePath, "*", SearchOption.AllDirectories))
                    unpackZip(folder);
            }
            catch (RestoreOperationException rex)
            {
                // Unpack failures are recorded on the session, and the restore still proceeds with
                // whatever was extracted.
                session.RestoreRecoverableError = rex.Message;
            }
            RestorerRecursiveProc(restorePath, session,  mode);
        }

		private void OnCreateDirectoryFailed(RestorerItemFailedEventArgs e)
		{
			if(CreateDirectoryFailed != null)
				CreateDirectoryFailed(this, e);
		}

		private void OnRestorerItemFailed(RestorerItemFailedEventArgs e)
		{
			if(RestoreItemFailed != null)
				RestoreItemFailed(this, e);
		}

		/// <summary>
		/// Depth-first: a directory is restored before its subdirectories, so parents exist in
		/// Exchange before their children are restored.
		/// </summary>
		private void RestorerRecursiveProc(string restorePath, Session session, RestoreMode mode)
		{
			IRestorer restorer;
			DirectoryInfo dirInfo = new DirectoryInfo(restorePath);
			
			Metadata metadata = GetMetadata(dirInfo);
			// A directory without metadata, or with a content type no restorer handles, ends the
			// walk for that directory and its whole subtree, since children are visited only at
			// the end.
			if(metadata == null)
				return;

			restorer = GetRestorer(metadata);
			if(restorer == null)
				return;

			restorer.Init(restorePath, metadata, session);
			
			try
			{
				// Makes sure the target folder and any missing ancestors exist before items are
				// restored into it.
				CreateItem(restorer, session);
			}
			catch(RestorerCreateDirectoryException createDirException)
			{
				RestorerItemFailedEventArgs eventArgs 
					= new RestorerItemFailedEventArgs(metadata.Href, createDirException);
				OnCreateDirectoryFailed(eventArgs);
			}

			// A new restorer is created for each directory, so the handler is attached once to
			// each and forwards its failures through this manager's event.
			restorer.RestoreItemFailed += new RestorerItemFailedEventHandler(restorer_RestoreItemFailed);			
			restorer.Restore(mode);

			DirectoryInfo dir = new DirectoryInfo(restorePath);		
			// Subdirectories are read from disk after the restore has run.
			foreach(DirectoryInfo childDirInfo in dir.GetDirectories())
				RestorerRecursiveProc(childDirInfo.FullName, session, mode);
		}		

		private void restorer_RestoreItemFailed(object sender, RestorerItemFailedEventArgs e)
		{
			OnRestorerItemFailed(e);
		}

		/// <summary>
		/// Climbs the metadata parent chain until it reaches a folder that already exists or a
		/// metadata with no parent, then creates the collected folders from the top down. For A/B/C
		/// where only A exists, C and B are pushed, A stops the climb, and B is created before C.
		/// Each parent's content type must map to a restorer, because the result of GetRestorer is
		/// used without a check.
		/// </summary>
		private void CreateItem(IRestorer restorer, Session session)
		{
			Stack stack = new Stack();
						
			while(restorer != null)
			{
				// Is ExchangeFolder for restorer item exist.
				// Use recursive to create folders.
				if(restorer.DirectoryExist())
					break;

				stack.Push(restorer);

				Metadata parentMetadata = restorer.Metadata.Parent;
				if(parentMetadata == null)
					break;

				restorer = GetRestorer(parentMetadata);
				// Ancestor restorers get a null restore path, since they are used only to test for
				// and create their folder.
				restorer.Init(null, parentMetadata, session);
			}

			// The stack reverses the climb, so each folder is created after its parent.
			while(stack.Count > 0)
			{
				restorer = (IRestorer) stack.Pop();
				restorer.CreateDirectory();
			}
		}

		/// <summary>
		/// Maps the case-sensitive content type to a new restorer for public folders, mailboxes,
		/// mailbox folders or address lists; any other value yields null.
		/// </summary>
		public static IRestorer GetRestorer(Metadata metadata)
		{
			IRestorer restorer = null;

			switch(metadata.ContentType)
			{
				case "PublicFolder":
					restorer = new PublicFolderRestorer();
					break;

				case "MailBox":
					restorer = new MailBoxRestorer();
					break;

				case "MailBoxFolder":
					restorer = new MailBoxFolderRestorer();
					break;

				case "AddressList":
					restorer = new AddressListRestorer();
					break;
			}

			return restorer;
		}

		public static Metadata GetMetadata(DirectoryInfo storePath)
		{
			Metadata metadata = null;

			// Only the top level of the directory is searched for the metadata file name with the
			// .rbexag extension. Only the first match is read, and when there is none the result
			// is null.
			FileInfo[] sfiles = storePath.GetFiles(Configuration.MetaDataFileName + ".rbexag");
			if(sfiles.Length > 0)
			{				
				using(Stream stream = File.OpenRead(sfiles[0].FullName))
				{
					metadata = (Metadata) Metadata.MetadataSerializer.Deserialize(stream);					
				}
			}

			return metadata;
		}



        /// <summary>
        /// Reads entries from inputStream until it finds one whose name equals the metadata file
        /// name, ignoring case, and deserializes it; it returns null if the archive has none. The
        /// zip reader is not closed, so the caller can rewind inputStream and read it again.
        /// </summary>
        public static Metadata GetMetadataFromZip(Stream inputStream)
        {
            //Initialize the input stream from the ZipFile
            ZipInputStream inpStream = new ZipInputStream(inputStream);

            ZipEntry theEntry;
            Metadata metadata = null;
            //While condition loops looking for MetaData file and iterates through each item in the source zip file

            while ((theEntry = inpStream.GetNextEntry()) != null)
            {

                // Here the entry name is compared without the .rbexag extension that metadata
                // files carry on disk.
                if (string.Compare(theEntry.Name, Configuration.MetaDataFileName, true) == 0)
                {
                    MemoryStream memstrea = new MemoryStream();
                    int size = 2048;
                    byte[] data = new byte[2048];
                    while (true)
                    {
                        size = inpStream.Read(data, 0, data.Length);
                        if (size > 0)
                        {
                            memstrea.Write(data, 0, size);
                        }
                        else
                        {
                            break;
                        }
                    }
                    // Trims the buffer to the bytes written and rewinds, so the serializer reads
                    // from the start.
                    memstrea.Capacity = Convert.ToInt32(memstrea.Length);
                    memstrea.Position = 0;
                    metadata = (Metadata)Metadata.MetadataSerializer.Deserialize(memstrea);
                    memstrea.Close();
                    break;
                }
            }

            return metadata;
        }

        /// <summary>
        /// Copies the first zip entry that is not the metadata file into the CDO item stream, then
        /// flushes and closes that stream; later entries are ignored.
        /// </summary>
        private static void FillItemStreamFromZip(Stream inputStream, ADODB.Stream itemStream)
        {
            ZipInputStream inpStream = new ZipInputStream(inputStream);
           

            ZipEntry theEntry;

            //While condition loops looking for the first non-MetaData file and iterates through each item in the source zip file

            while ((theEntry = inpStream.GetNextEntry()) != null)
            {

                if (string.Compare(theEntry.Name, Configuration.MetaDataFileName, true) != 0)
                {
                    if (itemStream.Type == ADODB.StreamTypeEnum.adTypeBinary)
                    {
                        int size = 2048;
                        byte[] data = new byte[2048];
                        while (true)
                        {

                            size = inpStream.Read(data, 0, data.Length);
                            if (size > 0)
                            {
                                // ADODB Stream.Write takes a whole array, so a short final read
                                // of, say, 700 bytes is copied into a 700-byte array. This keeps
                                // stale bytes left in the buffer from being written.
                                if (size == 2048)
                                {
                                    itemStream.Write(data);
                                }
                                else
                                {
                                    byte[] tem = new byte[size];
                                    System.Array.Copy(data, 0, tem, 0, size);
                                    itemStream.Write(tem);
                                }
                            }
                            else
                            {
                                break;
                            }
                        }
                    }
                    // A text stream gets the whole entry decoded as UTF-8 and written as
                    // characters. A stream of neither type receives nothing but is still flushed
                    // and closed.
                    if (itemStream.Type == ADODB.StreamTypeEnum.adTypeText)
                    {
                        int size = 2048;
                        byte[] data = new byte[2048];
                        Stream memstream = new MemoryStream();
                        while (true)
                        {

                            size = inpStream.Read(data, 0, data.Length);
                            if (size > 0)
                            {
                                if (size == 2048)
                                {
                                    memstream.Write(data,0,data.Length);
                                }
                                else
                                {
                                    byte[] tem = new byte[size];
                                    System.Array.Copy(data, 0, tem, 0, size);
                                    memstream.Write(tem,0, tem.Length);
                                }
                            }
                            else
                            {
                                break;
                            }
                        }
                        memstream.Position = 0;
                        StreamReader strReader = new StreamReader(memstream, System.Text.Encoding.UTF8);
                        string stText = strReader.ReadToEnd();
                        itemStream.WriteText(stText,StreamWriteEnum.adWriteChar);
                    }

                    itemStream.Flush();
                    itemStream.Close();
                    break;
                }
            }
        }
       

		/// <summary>
		/// Rebuilds an in-memory CDO item from a zip stream. It sets the content class and Outlook
		/// message class from the metadata, fills the item body, then appends each saved property.
		/// inputStream must be seekable because it is read twice, and it is closed before this
		/// method returns.
		/// </summary>
		public static CDO.IDataSource RestoreItem(Stream inputStream)
		{
            if (inputStream == null)
                throw new ArgumentNullException("inputStream");

            
            CDO.IDataSource dataSource;
			Fields itemFields;
            ADODB.Stream itemStream;
            
            object dataSourceStorage = null;
            Metadata metaData = null;
            
            // The archive must contain metadata, since its content class and MAPI class are read
            // right away.
            metaData = GetMetadataFromZip(inputStream);

            dataSourceStorage = new CDO.Item();
			itemFields = ((CDO.Item)dataSourceStorage).Fields;
            itemStream = ((CDO.IItem)dataSourceStorage).GetStream();

           
            ((CDO.Item)dataSourceStorage).ContentClass = metaData.ContentClass;
			// The message class field is a varchar of up to 255 characters.
			itemFields.Append("http://schemas.microsoft.com/exchange/outlookmessageclass", DataTypeEnum.adVarChar, 255, 0, metaData.MapiClass);

			dataSource = (CDO.IDataSource) dataSourceStorage;
            if (itemStream != null)
            {
                // The metadata scan has already advanced the stream, so it is rewound before the
                // content entry is searched for.
                inputStream.Position = 0;
                FillItemStreamFromZip(inputStream, itemStream);
            }
            inputStream.Close();

            
			// Properties are appended after the stream has been filled and closed, and
			// AppendProperty commits each one separately.
			foreach(MetadataProperty property in metaData.Properties)
				AppendProperty(itemFields, property);

            
            
			return dataSource;
		}



		/// <summary>
		/// Arrays are stored as variable binary and every other value as a variant, each with a
		/// declared size of 8. A property that fails to append is skipped silently, and Update runs
		/// either way.
		/// </summary>
		private static void AppendProperty(Fields itemFields, MetadataProperty property)
		{
			try
			{
                if (property.Value is Array)
                {
                    itemFields.Append(property.Name,
                                                    DataTypeEnum.adVarBinary,
                                                    8,
                                                    0,                                                    
                                                    property.Value);
                }
                else
                {
                    itemFields.Append(property.Name,
                                                    DataTypeEnum.adVariant,
                                                    8,
                                                    0,
                                                    property.Value);
                }
			}
			catch(Exception)
			{
			}
			finally
			{
				itemFields.Update();
			}
		}

        /// <summary>
        /// Expands in place every .rbexag file directly in strPath except item and metadata files,
        /// then deletes each archive that extracted. Failures are gathered so one bad archive does
        /// not stop the rest, and a single RestoreOperationException listing them is thrown at the
        /// end.
        /// </summary>
        private static void unpackZip(string strPath)
        {
            ZipArchive innerZF;
            string errMessage = null;
            string errFileName = null;
            string[] fileEntries =Directory.GetFiles(strPath + "\\", "*.rbexag");
            try
            {
                foreach (string filename in fileEntries)
                {
                    // The name checks look for the text anywhere in the path and match case, so
                    // only names containing exactly .EML.item.rbexag or .metadata.rbexag are left
                    // packed.
                    if ((filename.IndexOf(".EML.item.rbexag") < 0) & (filename.IndexOf(".metadata.rbexag") < 0))
                    {
                        try
                        {
                            innerZF = new ZipArchive(new DiskFile(filename));
                            DiskFolder des = new DiskFolder(strPath);

                            innerZF.CopyFilesTo(des, true, true);


                            // The archive is deleted only after extraction succeeds, so an archive
                            // that fails stays on disk.
                            File.Delete(filename);
                        }
                        catch (Exception ex)
                        {
                            errMessage = "Failed to Unzip File(s) " + ex.Message;
                            // Names pile up with a trailing separator, so failures in a.rbexag and
                            // b.rbexag give a list ending in a comma. errMessage keeps only the
                            // last failure's text and serves as the flag checked after the loop.
                            errFileName = errFileName + filename + ", ";
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw new RestoreOperationException("Failed to Unzip File", strPath);
            }
            if (errMessage != null)
            {
                throw new RestoreOperationException("Failed to Unzip File(s)", errFileName);
            }
        }
        /// <summary>
        /// Variant that stops at the first archive that fails and records the error in the
        /// session's RestoreErrorMessage instead of throwing. Archives already expanded before the
        /// failure stay expanded and deleted.
        /// </summary>
        private static void unpackZip(string strPath, Session sess)
        {
            ZipArchive innerZF;
           
            string[] fileEntries = Directory.GetFiles(strPath + "\\", "*.rbexag");
            try
            {
                foreach (string filename in fileEntries)
                {
                    if ((filename.IndexOf(".EML.item.rbexag") < 0) & (filename.IndexOf(".metadata.rbexag") < 0))
                    {
                        try
                        {
                            innerZF = new ZipArchive(new DiskFile(filename));
                            DiskFolder des = new DiskFolder(strPath);

                            innerZF.CopyFilesTo(des, true, true);


                            File.Delete(filename);
                        }
                        catch (Exception)
                        {
                            throw new RestoreOperationException("Failed to Unzip File", filename);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
              // The message joins the caught exception's InnerException, even when that is null,
              // with the folder path rather than the failing file name.
              sess.RestoreErrorMessage = ("Failed to Unzip File, Error: " +ex.InnerException+ " File:"+strPath);
            }
        }
    }
}
