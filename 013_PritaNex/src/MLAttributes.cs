/*
 * Three attributes store a text key and return the text that Handler.LanguageHandler gives for it,
 * so names, descriptions and categories shown for members follow the loaded language.
 */
using System;
using System.ComponentModel;
using System.Linq;

namespace PritaNex
{
    [AttributeUsage(AttributeTargets.All)]
    public class MLDisplayNameAttribute : DisplayNameAttribute
    {
        public MLDisplayNameAttribute(System.String TextKey):base()
        {
            // The key goes into DisplayNameValue, so base.DisplayName below returns the key
            // itself, which is then looked up.
            DisplayNameValue = TextKey;
        }

        public override System.String DisplayName
        {
            get
            {
               return Handler.LanguageHandler.GetValueByString(base.DisplayName).ToString();
            }
        }
    }

    [AttributeUsage(AttributeTargets.All)]
    public class MLDescriptionAttribute : DescriptionAttribute
    {
        public MLDescriptionAttribute(String TextKey):base()
        {
            // As above, base.Description returns this key for the lookup.
            DescriptionValue = TextKey;
        }

        public override System.String Description
        {
            get
            {
                return Handler.LanguageHandler.GetValueByString(base.Description).ToString();
            }
        }
    }

    [AttributeUsage(AttributeTargets.All)]
    public class MLCategoryAttribute : CategoryAttribute
    {
        public MLCategoryAttribute(String TextKey)
            : base(TextKey)
        {
        }

        public System.String Category
        {
            get
            {
                return Handler.LanguageHandler.GetValueByString(base.Category).ToString();
            }
        }

        /// <summary>
        /// CategoryAttribute passes its stored key here when Category is read through a
        /// CategoryAttribute reference.
        /// </summary>
        protected override string GetLocalizedString(string key)
        {
            return Handler.LanguageHandler.GetValueByString(key).ToString();
        }
    }
}
