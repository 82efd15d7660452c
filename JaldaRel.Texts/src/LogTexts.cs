/*
 * Serves log and error message strings as static read-only properties, each fetched on demand from
 * one shared ResourceManager bound to the embedded resource JaldaRel.Texts.LogTexts. A caller
 * reads a property, and the getter passes its fixed key and the class-wide culture to GetString.
 * GetString walks the culture fallback chain from that culture down to the neutral resources in
 * this assembly. No string is stored by this class, so the culture in force at each read is the
 * one applied. A culture set here affects only these keys, not the other text classes.
 */
namespace JaldaRel.Texts
{
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public class LogTexts
    {
        /// <summary>
        /// Shared by all getters; it stays null until the first property read, then holds one
        /// manager for the lifetime of the process.
        /// </summary>
        private static global::System.Resources.ResourceManager resourceMan;

        /// <summary>
        /// Static and not per thread: a value set from one thread is seen by lookups made on every
        /// thread.
        /// </summary>
        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal LogTexts() { }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                // Builds the manager only on the first read and returns the stored instance
                // afterwards, so resource sets already loaded for a culture are not loaded again
                // by later properties.
                if (object.ReferenceEquals(resourceMan, null))
                {
                    // The name must match the manifest name of the embedded resources, namespace
                    // included. The constructor loads nothing, so a mismatch does not fail here;
                    // it fails with MissingManifestResourceException on the first string lookup.
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("JaldaRel.Texts.LogTexts", typeof(LogTexts).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Globalization.CultureInfo Culture
        {
            get
            {
                // Null by default, which GetString treats as a request to use the thread's
                // CurrentUICulture.
                return resourceCulture;
            }
            set
            {
                // Example: after this is set to fr-CA, a read of Errors_SyncStarted looks in the
                // fr-CA satellite, then fr, then the neutral resources, and returns the first
                // entry found.
                resourceCulture = value;
            }
        }

        public static string DestinationNotAvailableException
        {
            get
            {
                // Every getter performs a fresh lookup on each read and keeps no copy of the
                // result, so a change to Culture takes effect on the very next read.
                return ResourceManager.GetString("DestinationNotAvailableException", resourceCulture);
            }
        }

        public static string Errors_Act1
        {
            get
            {
                // Errors_Act1 through Errors_Act4 are separate entries read by separate calls; if
                // Culture changes between two of those reads, the strings come back in different
                // languages.
                return ResourceManager.GetString("Errors_Act1", resourceCulture);
            }
        }

        public static string Errors_Act2
        {
            get
            {
                return ResourceManager.GetString("Errors_Act2", resourceCulture);
            }
        }

        public static string Errors_Act3
        {
            get
            {
                return ResourceManager.GetString("Errors_Act3", resourceCulture);
            }
        }

        public static string Errors_Act4
        {
            get
            {
                return ResourceManager.GetString("Errors_Act4", resourceCulture);
            }
        }

        public static string Errors_ActErrCode1
        {
            get
            {
                // Errors_ActErrCode1 through Errors_ActErrCode5 are five independent keys. Nothing
                // here builds a key from a number, so adding another code needs both a resource
                // entry and a new property.
                return ResourceManager.GetString("Errors_ActErrCode1", resourceCulture);
            }
        }

        public static string Errors_ActErrCode2
        {
            get
            {
                return ResourceManager.GetString("Errors_ActErrCode2", resourceCulture);
            }
        }

        public static string Errors_ActErrCode3
        {
            get
            {
                return ResourceManager.GetString("Errors_ActErrCode3", resourceCulture);
            }
        }

        public static string Errors_ActErrCode4
        {
            get
            {
                return ResourceManager.GetString("Errors_ActErrCode4", resourceCulture);
            }
        }

        public static string Errors_ActErrCode5
        {
            get
            {
                return ResourceManager.GetString("Errors_ActErrCode5", resourceCulture);
            }
        }

        public static string Errors_ApplicationClosed
        {
            get
            {
                // If the resource file exists but this key is absent from every culture in the
                // chain, GetString returns null rather than throwing, and that null reaches the
                // caller unchanged.
                return ResourceManager.GetString("Errors_ApplicationClosed", resourceCulture);
            }
        }

        public static string Errors_ApplicationStarted
        {
            get
            {
                return ResourceManager.GetString("Errors_ApplicationStarted", resourceCulture);
            }
        }

        public static string Errors_AutoRunErr1
        {
            get
            {
                return ResourceManager.GetString("Errors_AutoRunErr1", resourceCulture);
            }
        }

        public static string Errors_AutoRunErr2
        {
            get
            {
                // An entry stored as a non-string value makes GetString throw
                // InvalidOperationException, so each key read through these properties must hold
                // text in every culture that defines it.
                return ResourceManager.GetString("Errors_AutoRunErr2", resourceCulture);
            }
        }

        public static string Errors_BackupSkipped
        {
            get
            {
                return ResourceManager.GetString("Errors_BackupSkipped", resourceCulture);
            }
        }

        public static string Errors_ChangesSearchDiskSpace
        {
            get
            {
                // In every getter of this class, the key string is spelled exactly like the
                // property name; renaming a property alone keeps lookups working, while editing
                // the key string alone breaks them.
                return ResourceManager.GetString("Errors_ChangesSearchDiskSpace", resourceCulture);
            }
        }

        public static string Errors_Cnt1
        {
            get
            {
                return ResourceManager.GetString("Errors_Cnt1", resourceCulture);
            }
        }

        public static string Errors_Cnt2
        {
            get
            {
                return ResourceManager.GetString("Errors_Cnt2", resourceCulture);
            }
        }

        public static string Errors_DbErr1
        {
            get
            {
                return ResourceManager.GetString("Errors_DbErr1", resourceCulture);
            }
        }

        public static string Errors_DbErr2
        {
            get
            {
                return ResourceManager.GetString("Errors_DbErr2", resourceCulture);
            }
        }

        public static string Errors_DestFldNotAvail
        {
            get
            {
                // Errors_DestFldNotAvail, Errors_DestFldNotAvail2 and
                // DestinationNotAvailableException are three distinct keys, each matched on its
                // own; editing one entry leaves the other two unchanged.
                return ResourceManager.GetString("Errors_DestFldNotAvail", resourceCulture);
            }
        }

        public static string Errors_DestFldNotAvail2
        {
            get
            {
                return ResourceManager.GetString("Errors_DestFldNotAvail2", resourceCulture);
            }
        }

        public static string Errors_IndexingCriticalFailure
        {
            get
            {
                return ResourceManager.GetString("Errors_IndexingCriticalFailure", resourceCulture);
            }
        }

        public static string Errors_ModifiedItemCopyDiskSpace
        {
            get
            {
                return ResourceManager.GetString("Errors_ModifiedItemCopyDiskSpace", resourceCulture);
            }
        }

        public static string Errors_NewItemCopyDiskSpace
        {
            get
            {
                return ResourceManager.GetString("Errors_NewItemCopyDiskSpace", resourceCulture);
            }
        }

        public static string Errors_NoOutlookOrNotDefault
        {
            get
            {
                return ResourceManager.GetString("Errors_NoOutlookOrNotDefault", resourceCulture);
            }
        }

        public static string Errors_NoStores
        {
            get
            {
                return ResourceManager.GetString("Errors_NoStores", resourceCulture);
            }
        }

        public static string Errors_Opt1
        {
            get
            {
                // Errors_Opt1 through Errors_Opt4 follow the same one-key-per-property pattern;
                // the digit belongs to the key, and the getters do no arithmetic on it.
                return ResourceManager.GetString("Errors_Opt1", resourceCulture);
            }
        }

        public static string Errors_Opt2
        {
            get
            {
                return ResourceManager.GetString("Errors_Opt2", resourceCulture);
            }
        }

        public static string Errors_Opt3
        {
            get
            {
                return ResourceManager.GetString("Errors_Opt3", resourceCulture);
            }
        }

        public static string Errors_Opt4
        {
            get
            {
                return ResourceManager.GetString("Errors_Opt4", resourceCulture);
            }
        }

        public static string Errors_OSTToConvertSettingError
        {
            get
            {
                return ResourceManager.GetString("Errors_OSTToConvertSettingError", resourceCulture);
            }
        }

        public static string Errors_ParseMilitaryErr
        {
            get
            {
                return ResourceManager.GetString("Errors_ParseMilitaryErr", resourceCulture);
            }
        }

        public static string Errors_PrblReportFailed
        {
            get
            {
                return ResourceManager.GetString("Errors_PrblReportFailed", resourceCulture);
            }
        }

        public static string Errors_PrblReportSubject
        {
            get
            {
                // The subject and failure texts are separate lookups, so a culture that defines
                // only one of them yields that one localized and the other from a parent culture.
                return ResourceManager.GetString("Errors_PrblReportSubject", resourceCulture);
            }
        }

        public static string Errors_RegistryOpenError
        {
            get
            {
                return ResourceManager.GetString("Errors_RegistryOpenError", resourceCulture);
            }
        }

        public static string Errors_RegistryOpenSecurityError
        {
            get
            {
                return ResourceManager.GetString("Errors_RegistryOpenSecurityError", resourceCulture);
            }
        }

        public static string Errors_Seperator
        {
            get
            {
                // The key is matched character for character as written here, so this spelling
                // must stay in step with the entry name in the resource file.
                return ResourceManager.GetString("Errors_Seperator", resourceCulture);
            }
        }

        public static string Errors_SettingsErr1
        {
            get
            {
                return ResourceManager.GetString("Errors_SettingsErr1", resourceCulture);
            }
        }

        public static string Errors_SettingsErr2
        {
            get
            {
                return ResourceManager.GetString("Errors_SettingsErr2", resourceCulture);
            }
        }

        public static string Errors_SettingsErr3
        {
            get
            {
                return ResourceManager.GetString("Errors_SettingsErr3", resourceCulture);
            }
        }

        public static string Errors_SrcPathErr
        {
            get
            {
                // A lookup never depends on an earlier one; any property can be read first,
                // because each getter goes through ResourceManager, which creates the manager on
                // demand.
                return ResourceManager.GetString("Errors_SrcPathErr", resourceCulture);
            }
        }

        public static string Errors_Stats1
        {
            get
            {
                return ResourceManager.GetString("Errors_Stats1", resourceCulture);
            }
        }

        public static string Errors_Stats2
        {
            get
            {
                return ResourceManager.GetString("Errors_Stats2", resourceCulture);
            }
        }

        public static string Errors_Stats3
        {
            get
            {
                return ResourceManager.GetString("Errors_Stats3", resourceCulture);
            }
        }

        public static string Errors_StoragesNewBackup
        {
            get
            {
                return ResourceManager.GetString("Errors_StoragesNewBackup", resourceCulture);
            }
        }

        public static string Errors_StoragesPaired
        {
            get
            {
                return ResourceManager.GetString("Errors_StoragesPaired", resourceCulture);
            }
        }

        public static string Errors_StoreFailed
        {
            get
            {
                return ResourceManager.GetString("Errors_StoreFailed", resourceCulture);
            }
        }

        public static string Errors_StoreHlp1
        {
            get
            {
                return ResourceManager.GetString("Errors_StoreHlp1", resourceCulture);
            }
        }

        /// <summary>
        /// Members are in ordinal order, which places Errors_StoreHlp10 and Errors_StoreHlp11
        /// before Errors_StoreHlp2; the order has no effect on lookups.
        /// </summary>
        public static string Errors_StoreHlp10
        {
            get
            {
                return ResourceManager.GetString("Errors_StoreHlp10", resourceCulture);
            }
        }

        public static string Errors_StoreHlp11
        {
            get
            {
                return ResourceManager.GetString("Errors_StoreHlp11", resourceCulture);
            }
        }

        public static string Errors_StoreHlp2
        {
            get
            {
                return ResourceManager.GetString("Errors_StoreHlp2", resourceCulture);
            }
        }

        public static string Errors_StoreHlp4
        {
            get
            {
                return ResourceManager.GetString("Errors_StoreHlp4", resourceCulture);
            }
        }

        public static string Errors_StoreHlp6
        {
            get
            {
                return ResourceManager.GetString("Errors_StoreHlp6", resourceCulture);
            }
        }

        public static string Errors_StoreHlp7
        {
            get
            {
                return ResourceManager.GetString("Errors_StoreHlp7", resourceCulture);
            }
        }

        public static string Errors_StoreHlp8
        {
            get
            {
                return ResourceManager.GetString("Errors_StoreHlp8", resourceCulture);
            }
        }

        /// <summary>
        /// Nine StoreHlp keys are exposed in this class, each read by its own call, with no shared
        /// formatting or joining of the help texts.
        /// </summary>
        public static string Errors_StoreHlp9
        {
            get
            {
                return ResourceManager.GetString("Errors_StoreHlp9", resourceCulture);
            }
        }

        public static string Errors_StoreNotAvail
        {
            get
            {
                return ResourceManager.GetString("Errors_StoreNotAvail", resourceCulture);
            }
        }

        public static string Errors_SyncDeletedFolderFailed
        {
            get
            {
                // As with every key here, a missing satellite culture is not an error; the lookup
                // falls back toward the neutral resources embedded in this assembly.
                return ResourceManager.GetString("Errors_SyncDeletedFolderFailed", resourceCulture);
            }
        }

        public static string Errors_SyncEnded1
        {
            get
            {
                return ResourceManager.GetString("Errors_SyncEnded1", resourceCulture);
            }
        }

        public static string Errors_SyncEnded2
        {
            get
            {
                return ResourceManager.GetString("Errors_SyncEnded2", resourceCulture);
            }
        }

        public static string Errors_SyncEnded3
        {
            get
            {
                return ResourceManager.GetString("Errors_SyncEnded3", resourceCulture);
            }
        }

        public static string Errors_SyncEnded4
        {
            get
            {
                // Errors_SyncEnded1 through Errors_SyncEnded4 are read one at a time; combining
                // them into a single message is left to the caller.
                return ResourceManager.GetString("Errors_SyncEnded4", resourceCulture);
            }
        }

        public static string Errors_SyncStarted
        {
            get
            {
                // The last property of the class; an entry added to the resource file is reachable
                // by name here only after a matching property is added, though
                // ResourceManager.GetString can still fetch it directly.
                return ResourceManager.GetString("Errors_SyncStarted", resourceCulture);
            }
        }
    }
}
