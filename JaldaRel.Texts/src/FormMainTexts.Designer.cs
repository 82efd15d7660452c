namespace JaldaRel.Texts
{
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    public class FormMainTexts
    {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal FormMainTexts()
        {
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if ((resourceMan == null))
                {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("JaldaRel.Texts.FormMainTexts", typeof(FormMainTexts).Assembly);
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

        public static string AboutMenuItemText
        {
            get
            {
                return ResourceManager.GetString("AboutMenuItemText", resourceCulture);
            }
        }

        public static string AboutMenuItemTextEnterprise
        {
            get
            {
                return ResourceManager.GetString("AboutMenuItemTextEnterprise", resourceCulture);
            }
        }

        public static string ActivateMenuItemText
        {
            get
            {
                return ResourceManager.GetString("ActivateMenuItemText", resourceCulture);
            }
        }

        public static string ExitMenuItemText
        {
            get
            {
                return ResourceManager.GetString("ExitMenuItemText", resourceCulture);
            }
        }

        public static string GoEnterpriseMenuItemText
        {
            get
            {
                return ResourceManager.GetString("GoEnterpriseMenuItemText", resourceCulture);
            }
        }

        public static string HelpMenuItemText
        {
            get
            {
                return ResourceManager.GetString("HelpMenuItemText", resourceCulture);
            }
        }

        public static string NotifyIconTrayText
        {
            get
            {
                return ResourceManager.GetString("NotifyIconTrayText", resourceCulture);
            }
        }

        public static string OpenSettingsMenuItemText
        {
            get
            {
                return ResourceManager.GetString("OpenSettingsMenuItemText", resourceCulture);
            }
        }

        public static string RemoveIconMenuItemText
        {
            get
            {
                return ResourceManager.GetString("RemoveIconMenuItemText", resourceCulture);
            }
        }

        public static string ReportMenuItemText
        {
            get
            {
                return ResourceManager.GetString("ReportMenuItemText", resourceCulture);
            }
        }

        public static string StartConvertingMenuItemText
        {
            get
            {
                return ResourceManager.GetString("StartConvertingMenuItemText", resourceCulture);
            }
        }

        public static string StopConvertingMenuItemText
        {
            get
            {
                return ResourceManager.GetString("StopConvertingMenuItemText", resourceCulture);
            }
        }

        public static string Title
        {
            get
            {
                return ResourceManager.GetString("Title", resourceCulture);
            }
        }

        public static string UpdateMenuItemText
        {
            get
            {
                return ResourceManager.GetString("UpdateMenuItemText", resourceCulture);
            }
        }
    }
}
