/*
 * Serves the strings used by a scan dialog, such as button captions, three column headers, a label
 * and a title, as static read-only properties. Each property asks one lazily created
 * ResourceManager, bound to the embedded resource JaldaRel.Texts.FormScanDialogTexts in this
 * assembly, for a fixed key. It passes the class-wide Culture value with each request, so a null
 * Culture lets the calling thread's CurrentUICulture decide the language.
 */
namespace JaldaRel.Texts
{
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public class FormScanDialogTexts
    {
        /// <summary>
        /// Created on the first read of ResourceManager and kept for the rest of the process; every
        /// property below goes through this one instance.
        /// </summary>
        private static global::System.Resources.ResourceManager resourceMan;

        /// <summary>
        /// Stays null until a caller sets Culture; while null, GetString picks the current thread's
        /// CurrentUICulture.
        /// </summary>
        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal FormScanDialogTexts() { }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                // The manager is built only on the first read; later reads return the stored
                // instance, so its internal cache of loaded resource sets is reused.
                if (object.ReferenceEquals(resourceMan, null))
                {
                    // The base name must equal the manifest name of the embedded resources,
                    // namespace included; if it does not, the first GetString call throws
                    // MissingManifestResourceException instead of returning null.
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("JaldaRel.Texts.FormScanDialogTexts", typeof(FormScanDialogTexts).Assembly);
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
                return resourceCulture;
            }
            set
            {
                // The field is static, so a new value changes lookups for every caller of this
                // class at once; LogTexts and Warnings keep their own separate culture fields.
                resourceCulture = value;
            }
        }

        public static string ButtonCancelText
        {
            get
            {
                return ResourceManager.GetString("ButtonCancelText", resourceCulture);
            }
        }

        public static string ButtonHelpText
        {
            get
            {
                return ResourceManager.GetString("ButtonHelpText", resourceCulture);
            }
        }

        public static string ButtonOKText
        {
            get
            {
                return ResourceManager.GetString("ButtonOKText", resourceCulture);
            }
        }

        /// <summary>
        /// The three column header keys differ only in the trailing digit, and each must match its
        /// resource entry exactly; GetString returns null for a key found in no culture of the
        /// fallback chain.
        /// </summary>
        public static string ColumnHeader1Text
        {
            get
            {
                return ResourceManager.GetString("ColumnHeader1Text", resourceCulture);
            }
        }

        public static string ColumnHeader2Text
        {
            get
            {
                return ResourceManager.GetString("ColumnHeader2Text", resourceCulture);
            }
        }

        public static string ColumnHeader3Text
        {
            get
            {
                return ResourceManager.GetString("ColumnHeader3Text", resourceCulture);
            }
        }

        public static string FoldersListIn
        {
            get
            {
                return ResourceManager.GetString("FoldersListIn", resourceCulture);
            }
        }

        /// <summary>
        /// The key begins with a lower-case letter; matching is case-sensitive because IgnoreCase
        /// is left at its default of false.
        /// </summary>
        public static string labelConvertFilesListText
        {
            get
            {
                return ResourceManager.GetString("labelConvertFilesListText", resourceCulture);
            }
        }

        public static string Title
        {
            get
            {
                return ResourceManager.GetString("Title", resourceCulture);
            }
        }
    }
}
