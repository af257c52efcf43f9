using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Contents;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;



namespace AuditData.Serializer
{
  /// <summary>
  /// Annotation references keyed by Guid. Only the keys go to XML.
  /// </summary>
  public class AnnotationsRefHandler : BaseReferencesHandler<System.Guid, AuditData.DatastoreItems.Contents.AnnotationItem>
  {
    public override Dictionary<Guid, AuditData.DatastoreItems.Contents.AnnotationItem> References
    {
      get { return _References; }
      set { _References = value; }
    }

    #region IXmlSerializable (Interface)
    
    /// <summary>
    /// Each key is written as its own Guid element, with no value and no wrapper per entry.
    /// </summary>
    public override void WriteXml(System.Xml.XmlWriter poWriter)
    {
      System.Xml.Serialization.XmlSerializer loValueSerializer = new XmlSerializer(typeof(System.Guid));

      foreach (Guid loKey in this.References.Keys)
        loValueSerializer.Serialize(poWriter, loKey);
    }

    /// <summary>
    /// Reads text nodes until the first end element, then consumes the wrapper's end tag.
    /// Guid.Parse throws FormatException on text that is not a Guid.
    /// </summary>
    public override void ReadXml(System.Xml.XmlReader poReader)
    {
      XmlSerializer loValueSerializer = new XmlSerializer(typeof(String));
      bool oEmpty = poReader.IsEmptyElement;

      try
      {
        //Lese das <xml />-Element und gehe ein Element weiter.
        poReader.Read();

        if (oEmpty)
          return;

        //Lese das <reference/>-Element durch und gehe ein Element weiter.
        while (poReader.Read())
        {
          //Hat der Knoten ein Text, dann war es ein primitiver Typ 
          //und wir lesen das Text.
          if (poReader.NodeType == XmlNodeType.Text)
            this.References[Guid.Parse(poReader.ReadContentAsString())] = null;
          else if (poReader.NodeType == XmlNodeType.EndElement)
            break;
        }

        poReader.ReadEndElement();
      }
      catch (Exception)
      {
        throw;
      }
    }

    #endregion // IXmlSerializable (Interface)
  }
}
