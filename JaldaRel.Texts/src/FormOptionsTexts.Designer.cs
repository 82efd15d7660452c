namespace JaldaRel.Texts
{
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    public class FormOptionsTexts
    {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal FormOptionsTexts()
        {
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if ((resourceMan == null))
                {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("JaldaRel.Texts.FormOptionsTexts", typeof(FormOptionsTexts).Assembly);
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
