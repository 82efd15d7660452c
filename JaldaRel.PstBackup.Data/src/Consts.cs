/*
 * Holds compile-time constants for the data layer: a MAPI error number and MAPI error-name
 * strings, the Outlook process and automation object names, a list separator, a truncation marker,
 * an all-files wildcard and progress-bar values for connected and not-connected runs. Because
 * these are const, each value is copied into every assembly compiled against it, so changing one
 * means rebuilding those callers too.
 */
namespace JaldaRel.PstBackup.Data
{
    public class Consts
    {
        public const int MAPIENOTFOUND = -2147221233;

        public const string MapiENotEnoughDisk = "MAPI_E_NOT_ENOUGH_DISK";
        public const string MapiEFailOneProvider = "MAPI_E_FAILONEPROVIDER";
        public const string MapiENoAccess = "MAPI_E_NO_ACCESS";

        public const int BalloonTimeout = 2;

        public const string OutlookProcessName = "Outlook";

        public const string OutlookObjectName = "Outlook.Application";
        public const string OutlookObjectNameSpace = "MAPI";

        public const string SourceFilesNamesListSplitSymbol = ";";

        public const string TruncatedStringStartSymbol = "..";

        public const string OstToPstProductName = "Ost2";

        public const string OstToConvertAdminModeAllFiles = "*";

        #region Progress bar

        //----dla 'world'
        public const int PrgBarReadDataBeforeSync = 5;

        ///----files
        public const int PrgBarLoadItemsBeforeSynctValue = 7;
        /// <summary>
        /// Together with the value 7 above and 97 below, the file-sync marks rise 7, 12, 30, 97,
        /// which leaves the span from 30 to 97 for the apply step.
        /// </summary>
        public const int PrgBarSyncStartValue = 12;
        public const int PrgBarSyncEndValue = 30;

        /// <summary>
        /// locked file - apply changes in local storage
        /// </summary>
        public const int PrgBarSyncApllyEndValue = 97;

        /// <summary>
        /// gdy nie ma elementów do syncku, zakładam, że koszt załadowania pst to 10%.
        /// </summary>
        public const int PrgBarEmptyDirectoryItemsEquivalent = 10;

        public const int PrgFileNameMaxLength = 41;

        //---nie connected
        public const int PrgNotConnectedLoadFile = 10;
        /// <summary>
        /// The not-connected marks rise 10, 15, 62 in the order they are declared.
        /// </summary>
        public const int PrgNotConnectedLoadItems = 15;
        public const int PrgNotConnectedCopyItems = 62;
        #endregion
    }
}
