/*
 * Attribute versions of DisplayName, Description and Category that hold a text key and return its
 * translation from Handler.LanguageHandler.
 */
using System;

namespace TorroBex
{
	[AttributeUsage(AttributeTargets.All)]
	public class MLDisplayNameAttribute : System.ComponentModel.DisplayNameAttribute
	{
		#region Constructors
		public MLDisplayNameAttribute(string TextKey)
		{
			// The key is stored as the raw value, so base.DisplayName returns the key and the
			// override translates it.
			DisplayNameValue = TextKey;
		}
		#endregion
		public override string DisplayName
		{
			get
			{
				return Convert.ToString(Handler.LanguageHandler.GetValueByString(base.DisplayName));
			}
		}
	}

	[AttributeUsage(AttributeTargets.All)]
	public class MLDescriptionAttribute : System.ComponentModel.DescriptionAttribute
	{
		#region Constructors
		public MLDescriptionAttribute(string TextKey)
		{
			DescriptionValue = TextKey;
		}
		#endregion
		public override string Description
		{
			get
			{
				return Convert.ToString(Handler.LanguageHandler.GetValueByString(base.Description));
			}
		}
	}


	[AttributeUsage(AttributeTargets.All)]
	public class MLCategoryAttribute : System.ComponentModel.CategoryAttribute
	{		
		public MLCategoryAttribute(string TextKey) : base(TextKey)
		{			
		}		
		public string Category
		{
			get
			{
				return Convert.ToString(Handler.LanguageHandler.GetValueByString(base.Category));
			}
		}

		/// <summary>
		/// CategoryAttribute's own Category getter gets its text through this override, so code
		/// holding a CategoryAttribute reference also sees translated text.
		/// </summary>
		protected override string GetLocalizedString(string key)
		{
			return Convert.ToString(Handler.LanguageHandler.GetValueByString(key));			
		}
	}//end class MLCategoryAttribute
}
