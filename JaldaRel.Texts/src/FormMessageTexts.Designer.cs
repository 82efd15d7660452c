namespace JaldaRel.Texts
{
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    public class FormMessageTexts
    {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal FormMessageTexts()
        {
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if ((resourceMan == null))
                {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("JaldaRel.Texts.FormMessageTexts", typeof(FormMessageTexts).Assembly);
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
                resourceCulture = value;
            }
        }

        public static string btnCancelText
        {
            get
            {
                return ResourceManager.GetString("btnCancelText", resourceCulture);
            }
        }

        public static string btnOkeyText
        {
            get
            {
                return ResourceManager.GetString("btnOkeyText", resourceCulture);
            }
        }

        public static string SupportConnect
        {
            get
            {
                return ResourceManager.GetString("SupportConnect", resourceCulture);
            }
        }

        public static string SupportNetwork
        {
            get
            {
                return ResourceManager.GetString("SupportNetwork", resourceCulture);
            }
        }

        public static string SupportNotConnectedBrowse
        {
            get
            {
                return ResourceManager.GetString("SupportNotConnectedBrowse", resourceCulture);
            }
        }

        public static string SupportScan
        {
            get
            {
                return ResourceManager.GetString("SupportScan", resourceCulture);
            }
        }

        public static string SupportSelect
        {
            get
            {
                return ResourceManager.GetString("SupportSelect", resourceCulture);
            }
        }

        public static string textboxMessageText
        {
            get
            {
                return ResourceManager.GetString("textboxMessageText", resourceCulture);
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
