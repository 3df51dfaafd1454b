/*
 * Watches one directory for files of the CAX types assigned to its workspace and turns the watcher
 * callbacks into three public events. SetFileSystemWatcher replaces the whole set of watchers on
 * each call and creates one per file extension. The private handlers drop hidden files and
 * separate .CLB files from the rest before raising FileSystem_CreateDelete_Notify,
 * FileSystem_Change_Notify or FileSystem_Change_CLB_Notify.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace com.fenratra.BelteDor.Workspace
{
    public class WSFileSystemWatcher
    {

        /// <summary>
        /// Watchers for each Extension
        /// </summary>
        private List<FileSystemWatcher> Watchers { get; set; }


        /// <summary>
        /// File System watchers
        /// </summary>
        /// <param name="directoryItem"></param>
        public void SetFileSystemWatcher(DirectoryItem directoryItem)
        {
            try
            {
                // First we detach all watchers.
                if (Watchers != null)
                {
                    // The old watchers are switched off and unhooked before the list is replaced,
                    // so switching directories stops events from the previous folder. Removing
                    // with a new delegate works because delegates to the same method and target
                    // compare equal.
                    foreach (FileSystemWatcher FSW in Watchers)
                    {
                        FSW.EnableRaisingEvents = false;
                        FSW.Created -= new FileSystemEventHandler(FSW_Handler_Create_Delete);
                        FSW.Deleted -= new FileSystemEventHandler(FSW_Handler_Create_Delete);
                        FSW.Changed -= new FileSystemEventHandler(FSW_Handler_Change);
                    }
                }

                Watchers = new List<FileSystemWatcher>();




                // Build and attach new Watchers


                // Need watcher for every cad Extension.

                foreach (CAXType _caxType in directoryItem.BelongingWorkspace.CAXTypes)
                {
                    foreach (string _fileExtension in _caxType.FileExtensions)
                    {
                        // Only the directory itself is watched, since IncludeSubdirectories stays
                        // false. Extension ".abc" gives filter "*.abc", and the ".*" entry of a
                        // type defined as "*" gives "*.*", which matches every file. An extension
                        // shared by two types gets two watchers.
                        FileSystemWatcher FSW = new FileSystemWatcher();
                        FSW.Path = directoryItem.Directory;
                        FSW.Filter = "*" + _fileExtension;
                        Watchers.Add(FSW);


                        // Set Handler
                        FSW.Created += new FileSystemEventHandler(FSW_Handler_Create_Delete);
                        FSW.Deleted += new FileSystemEventHandler(FSW_Handler_Create_Delete);
                        FSW.Changed += new FileSystemEventHandler(FSW_Handler_Change);

                        // Enable it.
                        FSW.EnableRaisingEvents = true;
                    }
                }


            }
            catch (Exception ex)
            {

                // If setup fails part way, for example on a directory that does not exist, the
                // watchers created before the error stay active.
                WorkspaceUC.DCore.Log?.WriteError(ex.ToString());
            }
        }

  


        /// <summary>
        /// FileSystemWatcher raises these from its own callback threads, not the UI thread, so
        /// subscribers that touch UI elements must dispatch.
        /// </summary>
        public event FileSystemEventHandler FileSystem_CreateDelete_Notify;
        public event FileSystemEventHandler FileSystem_Change_Notify;
        public event FileSystemEventHandler FileSystem_Change_CLB_Notify;

        /// <summary>
        /// General Handler Method
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void FSW_Handler_Change(object sender, FileSystemEventArgs e)
        {

            // Could e.g. be a hidden file or a ~cos20304.tmp file
            FileInfo changedFile = new FileInfo(e.FullPath);
            if (changedFile.Attributes.HasFlag(FileAttributes.Hidden))
            {
                return;
            }


            // The extension is compared upper-cased, so ".clb" and ".CLB" both go to the CLB
            // event. Such changes arrive only if a watcher's filter covers them, such as "*.*".
            if (changedFile.Extension.ToUpper() != ".CLB")
            {
                if (FileSystem_Change_Notify != null)
                {
                    FileSystem_Change_Notify(sender, e);
                }

            }
            else
            {
                if (FileSystem_Change_CLB_Notify != null)
                {
                    FileSystem_Change_CLB_Notify(sender, e);
                }
            }



        }

        /// <summary>
        /// General Handler Method for Delete And Create Changes
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void FSW_Handler_Create_Delete(object sender, FileSystemEventArgs e)
        {



            // Could e.g. be a hidden file or a ~cos20304.tmp file
            FileInfo changedFile = new FileInfo(e.FullPath);
            // Hidden is checked only for creations, since a deleted file no longer exists to read
            // attributes from.
            if (e.ChangeType == WatcherChangeTypes.Created && changedFile.Attributes.HasFlag(FileAttributes.Hidden))
            {
                return;
            }

            // Creating or deleting a .CLB file raises no event at all.
            if (changedFile.Extension.ToUpper() != ".CLB")
            {
                if (FileSystem_CreateDelete_Notify != null)
                {
                    FileSystem_CreateDelete_Notify(sender, e);
                }

            }





        }
    }

}
