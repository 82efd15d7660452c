using System.Collections;


namespace JaldaRel.PstBackup.Data.Classes
{
    /// <summary>
    /// Result of one conversion; the status is fixed when it is built, while the file list can be
    /// set later.
    /// </summary>
    public class ConvertResult
    {
        private readonly Enums.FtSyncStatus status;

        public ConvertResult()
        {
            // With no status given, the result counts as failed, so a run that never reports
            // success is never taken as one.
            status = Enums.FtSyncStatus.SyncFailed;
        }

        /// <summary>
        /// Used to control status of convert
        /// </summary>
        /// <param name="syncStatus">value from list of statuses "Enums.FtSyncStatus"</param>
        public ConvertResult(Enums.FtSyncStatus syncStatus)
        {
            status = syncStatus;
        }

        /// <summary>
        /// List of filenames saved in destination folder
        /// </summary>
        public ArrayList FileNamesList { get; set; }

        /// <summary>
        /// Synchronization status
        /// </summary>
        public Enums.FtSyncStatus SyncStatus => status;

    }
}
