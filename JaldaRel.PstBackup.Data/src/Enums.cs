/*
 * Collects the enumerations for settings keys, Outlook file formats, sync outcomes,
 * notification-panel errors and activation state, nested in one class so they are referenced as
 * Enums.X. Only ActivationErrorStatus assigns explicit numbers. The others number from zero in
 * declaration order, so inserting or reordering members shifts the value of every member that is
 * stored or cast as an integer.
 */
namespace JaldaRel.PstBackup.Data
{
    public class Enums
    {
        #region Settings

        /// <summary>
        /// Values: The same as name in app.config file
        /// </summary>
        public enum OstToPstSettings
        {
            /// <summary>
            /// Since the member names are meant to match app.config keys, renaming a member
            /// requires the same rename in the config file.
            /// </summary>
            DestinationPath,
            SourcePath,
            OSTToConvert,
            SyncInterval,
            SyncIntervalMinutes,
            ActivationCode,
            DetailLogPath,
            ServerLogPath,
            StartWithWindows,
            HideGUI,
            DestinationFolderCheckInterval,
            DestinationFolderCheck,
            SyncStartTime,
            FailuresLimit,
            AdminEmail,
            DelayWhenStartedWithWindows,
            SkipNonLocalOSTs,
            PasswordMode,
            SkipFolders,
            DeleteDeletedItems,
            DeleteDeletedFolders,
            DeleteDeletedPSTFiles,
            CreateDestinationPath,
            CreatePST,
            TruncateLogsWhenExceed,
            TruncateLogsTo,
            SyncCustomForms,
            SyncPrivateItems,
            SyncInLastMonths,
            SyncInLastMonthsCalendar,
            SyncInLastMonthsTasks,
            SyncInLastMonthsJournal,
            SyncInLastMonthsMails,
            ConnectToOutlook,
            ScanProfile
        }

        #endregion

        #region Outlook Files

        /// <summary>
        /// Determines what file format was used by Outlook profile
        /// </summary>
        public enum OutlookFileType
        {
            /// <summary>
            /// Unknown is zero, so an unassigned field of this type reads as Unknown.
            /// </summary>
            Unknown,
            Pst,
            Ost,
            DownloadableOstFile
        }

        #endregion

       /// <summary>
       /// SyncComplete is zero, so default(FtSyncStatus) means complete. For that reason
       /// ConvertResult's parameterless constructor sets SyncFailed, which is 3, explicitly.
       /// </summary>
       public enum FtSyncStatus
        {
            SyncComplete,
            SyncStarted,
            SyncStopped,
            SyncFailed,
            SyncStartFailed,
            DestinationNotAvailable,
            SourceNotAvailable,
            NoFiles,
            CanceledByUser,
            SubActionSucceed
        }

        #region Błedy

        public enum OstToPstNotifyPanelError
        {
            /// <summary>
            /// Resolved is zero, so the default value reports no error.
            /// </summary>
            Resolved,
            NoOstFileSelected,
            DestinationNotAvailable,
            OstNotFound,
            NoSourceFile,
            Other,
            ConversionStartFailed,
            CurruptOst,
            LockedOst,
            LoadOstFail
        }

        #endregion

        public enum ActivationStatus
        {
            /// <summary>
            /// Activated is zero, so an unset value reads as Activated rather than Missing.
            /// </summary>
            Activated,
            Trial,
            TrialExpired,
            ActivatedUpgradable,
            Missing,
            Invalid

        }
        /// <summary>
        /// Only OperationOK (0) and ActivationSuccessful (1) are non-negative; every failure is
        /// negative, so a check for a value below zero catches all of them.
        /// </summary>
        public enum ActivationErrorStatus
        {
            OperationOK = 0,
            ActivationSuccessful = 1,
            NoConnection = -1,
            WrongActivationCode = -2,
            AlreadyActivated = -3,
            ActivationLimitExceeded = -4,
            NotInitializedError = -100,
            TrialExpired = -101,
            Error = -102
        }
    }
}
