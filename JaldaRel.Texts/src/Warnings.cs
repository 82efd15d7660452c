/*
 * Serves warning and message-box texts as static properties, each of which looks up one fixed key
 * in the embedded resource JaldaRel.Texts.Warnings through a lazily created ResourceManager. Every
 * read passes this class's own culture setting, so a null setting lets the thread's
 * CurrentUICulture decide, and the class caches no result. Paired texts, such as a message and its
 * caption, are fetched by separate reads.
 */
namespace JaldaRel.Texts {
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public class Warnings {
        
        /// <summary>
        /// Null until the first read of ResourceManager; after that, the same manager serves every
        /// property in the class.
        /// </summary>
        private static global::System.Resources.ResourceManager resourceMan;
        
        /// <summary>
        /// Separate from the culture fields of the other text classes; setting Culture here leaves
        /// lookups through LogTexts and FormScanDialogTexts unchanged.
        /// </summary>
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Warnings() {
        }
        
        /// <summary>
        ///   Returns the cached ResourceManager instance used by this class.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager {
            get {
                // ReferenceEquals compares the reference itself, bypassing any equality operator,
                // so the manager is created on the first read and reused afterwards.
                if (object.ReferenceEquals(resourceMan, null)) {
                    // The constructor only records the base name and the assembly; a wrong name
                    // shows up as MissingManifestResourceException on the first GetString call.
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("JaldaRel.Texts.Warnings", typeof(Warnings).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   Overrides the current thread's CurrentUICulture property for all
        ///   resource lookups using this strongly typed resource class.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                // Assigning null restores the default, in which each lookup uses the
                // CurrentUICulture of the calling thread.
                resourceCulture = value;
            }
        }
        
        public static string Errors_NoOutlookOrNotDefaultMsgBox {
            get {
                return ResourceManager.GetString("Errors_NoOutlookOrNotDefaultMsgBox", resourceCulture);
            }
        }
        
        /// <summary>
        /// The message and its title are separate lookups, so both entries should exist in the same
        /// cultures; otherwise one can come back localized while the other falls back to the
        /// neutral language.
        /// </summary>
        public static string Errors_NoOutlookOrNotDefaultMsgBoxTitle {
            get {
                return ResourceManager.GetString("Errors_NoOutlookOrNotDefaultMsgBoxTitle", resourceCulture);
            }
        }
        
        public static string MoreInfo {
            get {
                return ResourceManager.GetString("MoreInfo", resourceCulture);
            }
        }
        
        public static string ostSelect_noSelect_caption {
            get {
                return ResourceManager.GetString("ostSelect_noSelect_caption", resourceCulture);
            }
        }
        
        /// <summary>
        /// The lower-case key is matched case-sensitively, and the caption key read by
        /// ostSelect_noSelect_caption is a separate entry.
        /// </summary>
        public static string ostSelect_noSelect_text {
            get {
                return ResourceManager.GetString("ostSelect_noSelect_text", resourceCulture);
            }
        }
        
        public static string ShowExchangeMessage {
            get {
                return ResourceManager.GetString("ShowExchangeMessage", resourceCulture);
            }
        }
        
        /// <summary>
        /// The message and caption pair follows the same rule as the other pairs: two reads, two
        /// keys, and no check that both came from the same culture.
        /// </summary>
        public static string ShowExchangeMessageCaption {
            get {
                return ResourceManager.GetString("ShowExchangeMessageCaption", resourceCulture);
            }
        }
        
        public static string WarnConversionStartFailed {
            get {
                return ResourceManager.GetString("WarnConversionStartFailed", resourceCulture);
            }
        }
        
        public static string WarnCorruptFiles {
            get {
                return ResourceManager.GetString("WarnCorruptFiles", resourceCulture);
            }
        }
        
        public static string WarnDestinationNotAvailable {
            get {
                return ResourceManager.GetString("WarnDestinationNotAvailable", resourceCulture);
            }
        }
        
        public static string WarnFilesNotConnected {
            get {
                return ResourceManager.GetString("WarnFilesNotConnected", resourceCulture);
            }
        }
        
        public static string WarnLoadOst {
            get {
                return ResourceManager.GetString("WarnLoadOst", resourceCulture);
            }
        }
        
        public static string WarnManagedByAdministrator {
            get {
                return ResourceManager.GetString("WarnManagedByAdministrator", resourceCulture);
            }
        }
        
        public static string WarnNoDiskSpace {
            get {
                return ResourceManager.GetString("WarnNoDiskSpace", resourceCulture);
            }
        }
        
        public static string WarnNoOstFound {
            get {
                return ResourceManager.GetString("WarnNoOstFound", resourceCulture);
            }
        }
        
        public static string WarnNoSourceFile {
            get {
                return ResourceManager.GetString("WarnNoSourceFile", resourceCulture);
            }
        }
        
        /// <summary>
        /// WarnNoSourceFile and WarnNoSourceFile_NoFile are distinct keys; the suffix is part of
        /// the name that GetString matches, so neither lookup ever returns the other's text.
        /// </summary>
        public static string WarnNoSourceFile_NoFile {
            get {
                return ResourceManager.GetString("WarnNoSourceFile_NoFile", resourceCulture);
            }
        }
        
        public static string WarnOstLocked {
            get {
                return ResourceManager.GetString("WarnOstLocked", resourceCulture);
            }
        }
        
        public static string WarnProductNotActivated {
            get {
                return ResourceManager.GetString("WarnProductNotActivated", resourceCulture);
            }
        }
        
        /// <summary>
        /// Like every property here, this getter returns null rather than throwing when the key is
        /// absent from all cultures in the fallback chain.
        /// </summary>
        public static string WarnUnknownError {
            get {
                return ResourceManager.GetString("WarnUnknownError", resourceCulture);
            }
        }
    }
}
