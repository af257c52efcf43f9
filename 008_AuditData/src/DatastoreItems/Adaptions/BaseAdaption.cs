/*
 * Serves as the abstract root of the adaption types. Its XmlInclude lets XmlSerializer handle a
 * BaseDocumentAdaption held through a BaseAdaption reference.
 */
using System;
using ValbeTo;

namespace AuditData.DatastoreItems.Adaptions
{
	[Serializable()]
	[System.Xml.Serialization.XmlInclude(typeof(BaseDocumentAdaption))]
	public abstract class BaseAdaption
	{
		protected BaseAdaption()
		{
		}
	}
}
