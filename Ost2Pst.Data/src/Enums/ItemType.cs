using System;
using System.Reflection;

namespace Ost2Pst.Data.Enums
{
    /// <summary>
    /// Builds container class strings such as "IPF.Note" from enum values, preferring a
    /// DescriptionAttribute over the member name.
    /// </summary>
    public static class ItemType
    {
        /// <summary>
        /// T is never used in the body; only enumerationValue decides the result, and a null value
        /// throws before the enum check.
        /// </summary>
        public static string GetDescription<T>(object enumerationValue) where T : struct
        {
            Type type = enumerationValue.GetType();
            if (!type.IsEnum)
            {
                throw new ArgumentException("EnumerationValue must be of Enum type", "enumerationValue");
            }

            //Tries to find a DescriptionAttribute for a potential friendly name
            //for the enum
            MemberInfo[] memberInfo = type.GetMember(enumerationValue.ToString());
            // A value that is not a named member, such as a combined or out-of-range number, finds
            // no member and falls back to ToString.
            if (memberInfo != null && memberInfo.Length > 0)
            {
                object[] attrs = memberInfo[0].GetCustomAttributes(typeof(System.ComponentModel.DescriptionAttribute), false);

                if (attrs != null && attrs.Length > 0)
                {
                    //Pull out the description value
                    return ((System.ComponentModel.DescriptionAttribute)attrs[0]).Description;
                }
            }
            //If we have no description attribute, just return the ToString of the enum
            return enumerationValue.ToString();
        }

        /// <summary>
        /// With RssFeed this gives "IPF.Note.OutlookHomepage", since the description, not the
        /// member name, is appended.
        /// </summary>
        public static string ToString(ItemTypeEnum itemType)
        {
            return Consts.ContainerClassNamespace + GetDescription<ItemTypeEnum>(itemType);
        }
    }
}
