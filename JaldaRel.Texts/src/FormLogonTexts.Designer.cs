namespace JaldaRel.Texts
{
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    public class FormLogonTexts
    {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal FormLogonTexts()
        {
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if ((resourceMan == null))
                {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("JaldaRel.Texts.FormLogonTexts", typeof(FormLogonTexts).Assembly);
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

        public static string ButtonOKText
        {
            get
            {
                return ResourceManager.GetString("ButtonOKText", resourceCulture);
            }
        }

        public static string CheckBoxSaveText
        {
            get
            {
                return ResourceManager.GetString("CheckBoxSaveText", resourceCulture);
            }
        }

        public static string FormTitle
        {
            get
            {
                return ResourceManager.GetString("FormTitle", resourceCulture);
            }
        }

        public static string FormTitleEnterprise
        {
            get
            {
                return ResourceManager.GetString("FormTitleEnterprise", resourceCulture);
            }
        }

        public static string LabelDescriptionDestination
        {
            get
            {
                return ResourceManager.GetString("LabelDescriptionDestination", resourceCulture);
            }
        }

        public static string LabelDescriptionSource
        {
            get
            {
                return ResourceManager.GetString("LabelDescriptionSource", resourceCulture);
            }
        }

        public static string LabelDescriptionText
        {
            get
            {
                return ResourceManager.GetString("LabelDescriptionText", resourceCulture);
            }
        }

        public static string LabelPasswordText
        {
            get
            {
                return ResourceManager.GetString("LabelPasswordText", resourceCulture);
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
