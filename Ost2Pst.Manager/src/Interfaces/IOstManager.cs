namespace Ost2Pst.Interfaces
{
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.ComponentModel;

    using Ost2Pst.Data.Classes;

    /// <summary>
    /// OST Manager: opens an OST/PST file, lists its folders and hands it to its converter
    /// </summary>
    public interface IOstManager
    {
        /// <summary>
        /// get OST converter
        /// </summary>
        IOstConverter OstConverter { get; }

        /// <summary>
        /// Get OST Path
        /// </summary>
        string OstPath { get; }

        /// <summary>
        /// Error appears when loading storage
        /// </summary>
        bool ErrorLoading { get; }

        /// <summary>
        /// Ost corrupted
        /// </summary>
        bool CorruptOst { get; }

        /// <summary>
        /// Ost locked
        /// </summary>
        bool LockedOst { get; }

        /// <summary>
        /// Load OST data with progress report
        /// </summary>
        void LoadStorage(BackgroundWorker worker, DoWorkEventArgs e, string filePath, int totalFilesCount, ref int lastProgress, StringCollection ignoredFoldersCollection);

        /// <summary>
        /// Load OST data
        /// </summary>
        void LoadStorage(string filePath, StringCollection ignoredFoldersCollection);

        /// <summary>
        /// Check folder path if it is ignored
        /// </summary>
        bool FolderIsIgnored(string folderPath);

        /// <summary>
        /// Get OST/PST checked folderlist
        /// </summary>
        OrderedDictionary GetConvertList();

        /// <summary>
        /// Get OST/PST root folder
        /// </summary>
        RecoveredFolder GetStorageRoot();

        /// <summary>
        /// Get OST/PST folder list.
        /// </summary>
        IDictionary<long, RecoveredFolder> GetFolderList();

        /// <summary>
        /// Close current storage, clean memory
        /// </summary>
        void CloseStorage();
    }
}
