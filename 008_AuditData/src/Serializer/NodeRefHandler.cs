using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using AuditData.DatastoreItems;
using AuditData.TreeNodes;
using ValbeTo;



namespace AuditData.Serializer
{
  /// <summary>
  /// One reference from a Guid to a BaseNode. It is written in the same layout as
  /// ParentNodeRefHandler.
  /// </summary>
  public class NodeRefHandler : BaseReferenceHandler<System.Guid, AuditData.TreeNodes.BaseNode>
  {
    #region Public Properties

    public override KeyValuePair<Guid, AuditData.TreeNodes.BaseNode> Reference
    {
      get { return _Reference; }
      set { _Reference = value; }
    }

    #endregion // Public Properties

    #region IXmlSerializable (Interface)

    public override void WriteXml(System.Xml.XmlWriter poWriter)
    {
      System.Xml.Serialization.XmlSerializer loKeySerializer = new XmlSerializer(typeof(System.Guid));
      System.Xml.Serialization.XmlSerializer loValueSerializer = new XmlSerializer(typeof(AuditData.TreeNodes.BaseNode));

      poWriter.WriteStartElement("key");
      //Serialisiere den Key (Guid)
      loKeySerializer.Serialize(poWriter, Reference.Key);
      poWriter.WriteEndElement();

      // The value element appears only when both ReferenceType and the value are set.
      if (ReferenceType != null)
      {
        //Serialisiere das  Objekt
        if (Reference.Value != null)
        {
          poWriter.WriteStartElement("value");
          loValueSerializer.Serialize(poWriter, Reference.Value);
          poWriter.WriteEndElement();
        }
      }
    }

    /// <summary>
    /// Steps through the key content and parses any text as a Guid; FormatException is thrown
    /// otherwise. The reader ends past the wrapper's end tag, and an empty wrapper is only stepped
    /// over.
    /// </summary>
    public override void ReadXml(System.Xml.XmlReader poReader)
    {
      XmlSerializer loReferenceTypeSerializer = new XmlSerializer(typeof(String));

      bool oEmpty = poReader.IsEmptyElement;
      try
      {
        //Lese das <xml />-Element und gehe ein Element weiter.
        poReader.Read();

        //Beende das Lesen, wenn es das letzte Element (EndElement) war. Ansonsten gab es noch Elemente (Text-Element).
        if (oEmpty)
          return;

        //Lese das <key>-Element und gehe ein Element weiter.
        poReader.Read();

        //Hier liegt der Wert, dann lese ihn mit ReadContentAsX() und gehe ein Element weiter.
        while (poReader.NodeType != System.Xml.XmlNodeType.EndElement)
        {
          //Hat der Knoten ein Text, dann war es ein primitiver Typ 
          //und wir lesen das Text.
          if (poReader.NodeType == XmlNodeType.Text)
          {
            Reference = new KeyValuePair<Guid, AuditData.TreeNodes.BaseNode>(Guid.Parse(poReader.ReadContentAsString()), Reference.Value);
          }
        poReader.Read();
        }
        poReader.ReadEndElement();

        //Überspringe die restlichen Elemente (z.B. <value>) bis zum Ende des Wrappers.
        while (poReader.NodeType != System.Xml.XmlNodeType.EndElement)
          poReader.Skip();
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
