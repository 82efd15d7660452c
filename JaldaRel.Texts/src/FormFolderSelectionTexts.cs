/*
 * Supplies the folder selection dialog's texts from the resource set named
 * JaldaRel.Texts.FormFolderSelectionTexts in this assembly. Each text property goes through one
 * shared ResourceManager, built on first use, and passes it the culture held in Culture.
 */
namespace JaldaRel.Texts
{
    /// <summary>
    /// Static lookup class for the folder selection dialog's labels. Each property reads one key from
    /// the embedded resources on every call; nothing is cached except the ResourceManager itself.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public class FormFolderSelectionTexts
    {
        private static global::System.Resources.ResourceManager resourceMan;

        /// <summary>
        /// Null until a caller sets Culture; while null, GetString falls back to the current UI
        /// culture.
        /// </summary>
        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal FormFolderSelectionTexts() { }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                // Built on the first access; later calls return the same instance.
                if (object.ReferenceEquals(resourceMan, null))
                {
                    // The base name must match the embedded resource's name, else every lookup
                    // throws MissingManifestResourceException.
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("JaldaRel.Texts.FormFolderSelectionTexts", typeof(FormFolderSelectionTexts).Assembly);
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
                // Takes effect for every later text lookup, because the properties read the
                // culture on each call.
                resourceCulture = value;
            }
        }

        public static string Title
        {
            get
            {
                // GetString returns null when neither the chosen culture nor its fallbacks hold
                // the key.
                return ResourceManager.GetString("Title", resourceCulture);
            }
        }

        public static string btnCancelText
        {
            get
            {
                return ResourceManager.GetString("btnCancelText", resourceCulture);
            }
        }

        public static string btnHelpText
        {
            get
            {
                return ResourceManager.GetString("btnHelpText", resourceCulture);
            }
        }

        public static string btnOkText
        {
            get
            {
                return ResourceManager.GetString("btnOkText", resourceCulture);
            }
        }

        public static string lblDescriptionText
        {
            get
            {
                return ResourceManager.GetString("lblDescriptionText", resourceCulture);
            }
        }

        public static string lblTitleText
        {
            get
            {
                return ResourceManager.GetString("lblTitleText", resourceCulture);
            }
        }
    }
}
