/*
 * Adds a Style string that every document-block adaption inherits. Through XmlInclude it names the
 * five block subclasses, so XmlSerializer can write and read them through a base-typed reference.
 */
using System;
using ValbeTo;

namespace AuditData.DatastoreItems.Adaptions
{
	/// <summary>
	/// A new block subclass needs its own XmlInclude entry here, or XmlSerializer throws when it
	/// meets that subclass through this base type.
	/// </summary>
	[Serializable()]
	[System.Xml.Serialization.XmlInclude(typeof(AuditData.DatastoreItems.Adaptions.PargraphAdaption))]
    [System.Xml.Serialization.XmlInclude(typeof(AuditData.DatastoreItems.Adaptions.TableAdaption))]
    [System.Xml.Serialization.XmlInclude(typeof(AuditData.DatastoreItems.Adaptions.ChartAdaption))]
	[System.Xml.Serialization.XmlInclude(typeof(AuditData.DatastoreItems.Adaptions.PictureAdaption))]
	[System.Xml.Serialization.XmlInclude(typeof(AuditData.DatastoreItems.Adaptions.PagebreakAdaption))]
	public class BaseDocumentAdaption : BaseAdaption
    {
		/// <summary>
		/// Starts null, because no default style is assigned.
		/// </summary>
		private string _Style;
        public string Style
        {
			get
			{
				return _Style;
			}
			set
			{
				_Style = value;
			}
        }

		public BaseDocumentAdaption()
		{
		}
	}
}
