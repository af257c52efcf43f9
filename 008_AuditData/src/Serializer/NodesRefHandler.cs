using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using AuditData.DatastoreItems;
using AuditData.TreeNodes;



namespace AuditData.Serializer
{
  /// <summary>
  /// Several node references keyed by Guid. Only the keys are written.
  /// </summary>
  public class NodesRefHandler : BaseReferencesHandler<System.Guid, AuditData.TreeNodes.BaseNode>
  {     
    public override Dictionary<Guid, AuditData.TreeNodes.BaseNode> References
    {
      get { return _References; }
      set { _References = value; }
    }

    #region IXmlSerializable (Interface)
    
    /// <summary>
    /// Writes one Guid element per key. Reading them back needs no per-entry wrapper.
    /// </summary>
    public override void WriteXml(System.Xml.XmlWriter poWriter)
    {
      System.Xml.Serialization.XmlSerializer loValueSerializer = new XmlSerializer(typeof(System.Guid));

      foreach (Guid loKey in this.References.Keys)
        loValueSerializer.Serialize(poWriter, loKey);
    }

    /// <summary>
    /// Text nodes are parsed as Guids, and Guid.Parse throws FormatException on anything else.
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
        poReader.Read();

        // Moves one node per pass. The first end element ends the loop, and ReadEndElement then
        // consumes the wrapper's end tag.
        while (poReader.NodeType != XmlNodeType.EndElement)
        {
          //Hat der Knoten ein Text, dann war es ein primitiver Typ 
          //und wir lesen das Text.
          if (poReader.NodeType == XmlNodeType.Text)
            this.References[Guid.Parse(poReader.ReadContentAsString())] = null;

          poReader.Read();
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
