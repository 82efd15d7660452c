/*
 * Gives typed, static access to the converter form's localized strings. Each string property
 * passes a fixed key to one shared ResourceManager and returns the value found for the culture
 * held in resourceCulture. The manager is created on first use from the base name
 * JaldaRel.Texts.FormConvertTexts in the assembly that defines this class, and later reads reuse
 * it. Setting Culture changes every later lookup at once. Leaving Culture null lets each lookup
 * follow the current thread's UI culture. No call order is required, because whichever property is
 * read first creates the manager.
 */
namespace JaldaRel.Texts
{
    /// <summary>
    /// Every member is static. DebuggerNonUserCode makes the debugger step over these accessors by
    /// default, so stepping into a property read returns to the caller instead of stopping inside
    /// the getter.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    public class FormConvertTexts
    {

        /// <summary>
        /// Cached manager shared by every property in this class. It stays null until the
        /// ResourceManager getter first runs and is then kept for the rest of the process.
        /// </summary>
        private static global::System.Resources.ResourceManager resourceMan;

        /// <summary>
        /// Culture passed to every lookup, null by default. ResourceManager treats null as the
        /// thread's CurrentUICulture at the moment of each call, so a change of UI culture takes
        /// effect without touching this field.
        /// </summary>
        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal FormConvertTexts()
        {
        }

        /// <summary>
        /// Exposed for callers that need lookups the typed properties do not cover, such as reading
        /// a key chosen at run time or a resource that is not a string.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                // The manager is built only when a string is first read, so merely referencing the
                // class does no resource work.
                if ((resourceMan == null))
                {
                    // The base name must match the embedded resource's namespace and file name
                    // exactly. If it does not, the first GetString throws
                    // MissingManifestResourceException instead of returning text. Satellite
                    // assemblies for other cultures are found relative to this assembly.
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("JaldaRel.Texts.FormConvertTexts", typeof(FormConvertTexts).Assembly);
                    // The local is assigned to the field only after construction has finished.
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        /// <summary>
        /// This culture applies only to strings read through this class. FormLogonTexts,
        /// FormMainTexts, FormMessageTexts and FormOptionsTexts each keep their own culture field,
        /// so switching the language of every form means setting each of them.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Globalization.CultureInfo Culture
        {
            get
            {
                // Returns null unless a culture was assigned, and null means that lookups follow
                // the thread's UI culture.
                return resourceCulture;
            }
            set
            {
                // Assigning null restores the default of following the thread's UI culture. Any
                // other value pins every getter in this class to that culture until it is changed
                // again.
                resourceCulture = value;
            }
        }

        /// <summary>
        /// Each property below passes its own name as the key. Key matching is case-sensitive by
        /// default, so a renamed resource entry must be renamed here as well. Otherwise the getter
        /// returns null rather than throwing.
        /// </summary>
        public static string ActivateHyperlink
        {
            get
            {
                // The lookup falls back from the requested culture through its parents to the
                // neutral resources. For example, with de-AT it tries de-AT, then de, then the
                // neutral set, and returns the first match it finds.
                return ResourceManager.GetString("ActivateHyperlink", resourceCulture);
            }
        }

        public static string btnBrowseDestinationText
        {
            get
            {
                return ResourceManager.GetString("btnBrowseDestinationText", resourceCulture);
            }
        }

        public static string btnExploreDestinationToolTip
        {
            get
            {
                return ResourceManager.GetString("btnExploreDestinationToolTip", resourceCulture);
            }
        }

        public static string btnOptionsText
        {
            get
            {
                return ResourceManager.GetString("btnOptionsText", resourceCulture);
            }
        }

        public static string btnScannerToolTip
        {
            get
            {
                return ResourceManager.GetString("btnScannerToolTip", resourceCulture);
            }
        }

        /// <summary>
        /// This key starts with a lowercase letter, while ButtonCloseText and ButtonHelpText start
        /// with uppercase. A lookup must use the exact spelling, so "ButtonCancelText" would not
        /// find this entry.
        /// </summary>
        public static string buttonCancelText
        {
            get
            {
                return ResourceManager.GetString("buttonCancelText", resourceCulture);
            }
        }

        public static string ButtonCloseText
        {
            get
            {
                return ResourceManager.GetString("ButtonCloseText", resourceCulture);
            }
        }

        public static string buttonConvertText
        {
            get
            {
                return ResourceManager.GetString("buttonConvertText", resourceCulture);
            }
        }

        public static string ButtonHelpText
        {
            get
            {
                return ResourceManager.GetString("ButtonHelpText", resourceCulture);
            }
        }

        /// <summary>
        /// No formatting happens here: the returned string is exactly the stored resource value for
        /// the chosen culture.
        /// </summary>
        public static string CancelingWork
        {
            get
            {
                return ResourceManager.GetString("CancelingWork", resourceCulture);
            }
        }

        public static string ChangeDestinationToolStripMenuItemText
        {
            get
            {
                return ResourceManager.GetString("ChangeDestinationToolStripMenuItemText", resourceCulture);
            }
        }

        public static string CheckBoxConnectText
        {
            get
            {
                return ResourceManager.GetString("CheckBoxConnectText", resourceCulture);
            }
        }

        public static string ClosingConnections
        {
            get
            {
                return ResourceManager.GetString("ClosingConnections", resourceCulture);
            }
        }

        public static string ConversionCanceled
        {
            get
            {
                return ResourceManager.GetString("ConversionCanceled", resourceCulture);
            }
        }

        public static string ConversionCompleted
        {
            get
            {
                return ResourceManager.GetString("ConversionCompleted", resourceCulture);
            }
        }

        public static string Converting
        {
            get
            {
                return ResourceManager.GetString("Converting", resourceCulture);
            }
        }

        public static string CopyDestinationToolStripMenuItemText
        {
            get
            {
                return ResourceManager.GetString("CopyDestinationToolStripMenuItemText", resourceCulture);
            }
        }

        public static string CopyItems
        {
            get
            {
                return ResourceManager.GetString("CopyItems", resourceCulture);
            }
        }

        public static string CopySourceToolStripMenuItemText
        {
            get
            {
                return ResourceManager.GetString("CopySourceToolStripMenuItemText", resourceCulture);
            }
        }

        public static string DestinationLabelText
        {
            get
            {
                return ResourceManager.GetString("DestinationLabelText", resourceCulture);
            }
        }

        public static string DestinationPathClickHereToEnterPath
        {
            get
            {
                return ResourceManager.GetString("DestinationPathClickHereToEnterPath", resourceCulture);
            }
        }

        public static string DestinationPathDialogDescription
        {
            get
            {
                return ResourceManager.GetString("DestinationPathDialogDescription", resourceCulture);
            }
        }

        public static string DestinationPathText
        {
            get
            {
                return ResourceManager.GetString("DestinationPathText", resourceCulture);
            }
        }

        /// <summary>
        /// The text is returned unformatted. If the stored value contains format items, the caller
        /// must pass it through string.Format with arguments that match them.
        /// </summary>
        public static string ErrorMessage
        {
            get
            {
                return ResourceManager.GetString("ErrorMessage", resourceCulture);
            }
        }

        public static string ExploreDestinationToolStripMenuItemText
        {
            get
            {
                return ResourceManager.GetString("ExploreDestinationToolStripMenuItemText", resourceCulture);
            }
        }

        public static string ExploreSourceToolStripMenuItemText
        {
            get
            {
                return ResourceManager.GetString("ExploreSourceToolStripMenuItemText", resourceCulture);
            }
        }

        public static string InfoTextText
        {
            get
            {
                return ResourceManager.GetString("InfoTextText", resourceCulture);
            }
        }

        public static string labelStatusText
        {
            get
            {
                return ResourceManager.GetString("labelStatusText", resourceCulture);
            }
        }

        public static string LastConversionLabelText
        {
            get
            {
                return ResourceManager.GetString("LastConversionLabelText", resourceCulture);
            }
        }

        /// <summary>
        /// LastConversionText and LastConversionLabelText are separate keys, so a translation must
        /// supply both for both getters to return text.
        /// </summary>
        public static string LastConversionText
        {
            get
            {
                return ResourceManager.GetString("LastConversionText", resourceCulture);
            }
        }

        public static string lblAdminWarningStatusText
        {
            get
            {
                return ResourceManager.GetString("lblAdminWarningStatusText", resourceCulture);
            }
        }

        public static string lblAdminWarningTextText
        {
            get
            {
                return ResourceManager.GetString("lblAdminWarningTextText", resourceCulture);
            }
        }

        public static string linkLabelShowFilesText
        {
            get
            {
                return ResourceManager.GetString("linkLabelShowFilesText", resourceCulture);
            }
        }

        public static string LoadFile
        {
            get
            {
                return ResourceManager.GetString("LoadFile", resourceCulture);
            }
        }

        public static string LoadItems
        {
            get
            {
                return ResourceManager.GetString("LoadItems", resourceCulture);
            }
        }

        public static string LoadNotConnectedItems
        {
            get
            {
                return ResourceManager.GetString("LoadNotConnectedItems", resourceCulture);
            }
        }

        public static string LocationClickText
        {
            get
            {
                return ResourceManager.GetString("LocationClickText", resourceCulture);
            }
        }

        public static string LocationLabelText
        {
            get
            {
                return ResourceManager.GetString("LocationLabelText", resourceCulture);
            }
        }

        public static string MoreInfoText
        {
            get
            {
                return ResourceManager.GetString("MoreInfoText", resourceCulture);
            }
        }

        public static string NextConversionLabelText
        {
            get
            {
                return ResourceManager.GetString("NextConversionLabelText", resourceCulture);
            }
        }

        public static string NextConversionTimeText
        {
            get
            {
                return ResourceManager.GetString("NextConversionTimeText", resourceCulture);
            }
        }

        /// <summary>
        /// NoLastConversionTime and NoNextConversionTime are their own keys, separate from the
        /// LastConversion and NextConversion entries. Each one needs an entry in the neutral
        /// resources, or its getter returns null in every culture.
        /// </summary>
        public static string NoLastConversionTime
        {
            get
            {
                return ResourceManager.GetString("NoLastConversionTime", resourceCulture);
            }
        }

        public static string NoNextConversionTime
        {
            get
            {
                return ResourceManager.GetString("NoNextConversionTime", resourceCulture);
            }
        }

        public static string PrepareConnections
        {
            get
            {
                return ResourceManager.GetString("PrepareConnections", resourceCulture);
            }
        }

        public static string ReadInitialData
        {
            get
            {
                return ResourceManager.GetString("ReadInitialData", resourceCulture);
            }
        }

        public static string ScanningCanceled
        {
            get
            {
                return ResourceManager.GetString("ScanningCanceled", resourceCulture);
            }
        }

        public static string ScanningCompleted
        {
            get
            {
                return ResourceManager.GetString("ScanningCompleted", resourceCulture);
            }
        }

        public static string ScanningStatus
        {
            get
            {
                return ResourceManager.GetString("ScanningStatus", resourceCulture);
            }
        }

        /// <summary>
        /// Title, TitleEnterprise and TitleText are three distinct keys. No getter chooses between
        /// them, so picking the right one is up to the caller.
        /// </summary>
        public static string Title
        {
            get
            {
                return ResourceManager.GetString("Title", resourceCulture);
            }
        }

        public static string TitleEnterprise
        {
            get
            {
                return ResourceManager.GetString("TitleEnterprise", resourceCulture);
            }
        }

        public static string TitleText
        {
            get
            {
                return ResourceManager.GetString("TitleText", resourceCulture);
            }
        }

        public static string UnableGetStatus
        {
            get
            {
                return ResourceManager.GetString("UnableGetStatus", resourceCulture);
            }
        }

        /// <summary>
        /// Like every getter here, reading this property creates the shared manager if no earlier
        /// read has done so. The first access through any property therefore carries the setup
        /// cost.
        /// </summary>
        public static string WarningLinkText
        {
            get
            {
                return ResourceManager.GetString("WarningLinkText", resourceCulture);
            }
        }
    }
}
