using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using AuditData.DatastoreItems;
using AuditData.TreeNodes.Branches;
using ValbeTo;



namespace AuditData.Serializer
{
  /// <summary>
  /// One reference from a Guid to a datastore item. Its XML layout matches ParentNodeRefHandler.
  /// </summary>
  [Serializable]
  public class ItemRefHandler : BaseReferenceHandler<System.Guid, AuditData.DatastoreItems.BaseItem>
  {
    #region IXmlSerializable (Interface)

    public override void WriteXml(System.Xml.XmlWriter poWriter)
    {
      System.Xml.Serialization.XmlSerializer loKeySerializer = new XmlSerializer(typeof(System.Guid));
      System.Xml.Serialization.XmlSerializer loObjectSerializer = new XmlSerializer(typeof(AuditData.DatastoreItems.BaseItem));

      poWriter.WriteStartElement("key");
      //Serialisiere den Key (Guid)
      loKeySerializer.Serialize(poWriter, Reference.Key);
      poWriter.WriteEndElement();

      // The item is written only when ReferenceType is set and the value is not null. Otherwise
      // only the key goes out.
      if (ReferenceType != null)
      {
        //Serialisiere das  Objekt
        if (Reference.Value != null)
        {
          poWriter.WriteStartElement("value");
          loObjectSerializer.Serialize(poWriter, Reference.Value);
          poWriter.WriteEndElement();
        }
      }
    }

    public override void ReadXml(System.Xml.XmlReader poReader)
    {
      XmlSerializer loKeySerializer = new XmlSerializer(typeof(System.Guid));
      XmlSerializer loValueSerializer = new XmlSerializer(typeof(AuditData.DatastoreItems.BaseItem));

      // This is read before Read moves off the wrapper, because an empty wrapper has no end tag to
      // consume.
      bool oEmpty = poReader.IsEmptyElement;
      try
      {
        //Lese das <xml />-Element und gehe ein Element weiter.
        poReader.Read();

        if (oEmpty)
          return;


        // Each <key> entry replaces Reference, so the last entry read is the one kept.
        while (poReader.NodeType != System.Xml.XmlNodeType.EndElement)
        {
          //Lese das <key>-Element und gehe ein Element weiter.
          poReader.ReadStartElement("key");

          //Lese den <key>-Element des KeyedCollectionEx und gehe ein Element weiter.
          Guid loKey = (Guid)loKeySerializer.Deserialize(poReader);

          //Lese den </key>-Element des KeyedCollectionEx und gehe ein Element weiter.
          poReader.ReadEndElement();

          // If no <value> element follows the key, the reference keeps its Guid with a null item.
          if (poReader.NodeType == XmlNodeType.Element)
          {
            //Lese den <value>-Element des KeyedCollectionEx und gehe ein Element weiter.
            poReader.ReadStartElement("value");

            //Lese den <value>-Element des KeyedCollectionEx und gehe ein Element weiter.
            AuditData.DatastoreItems.BaseItem loItem = (AuditData.DatastoreItems.BaseItem)loValueSerializer.Deserialize(poReader);

            //Lese den </value>-Element des KeyedCollectionEx und gehe ein Element weiter.
            poReader.ReadEndElement();


            this.Reference = new KeyValuePair<Guid, AuditData.DatastoreItems.BaseItem>(loKey, loItem);
          }
          else
          {
            //Kein Value-Node da, das heißt das Object wurde nicht über die ReferenceCollection geschrieben!!
            this.Reference = new KeyValuePair<Guid, AuditData.DatastoreItems.BaseItem>(loKey, null);
          }


          //Gehe ein Element zur nächsten Eigenschaft über den ReferenzType
          poReader.MoveToContent();
        }
        // Consumes the wrapper's end tag so the caller continues at the next sibling.
        poReader.ReadEndElement();
      }
      catch (Exception)
      {
        throw;
      }
    }

    #endregion // IXmlSerializable (Interface)

    #region Public Properties

    public override KeyValuePair<Guid, AuditData.DatastoreItems.BaseItem> Reference
    {
      get { return _Reference; }
      set { _Reference = value; }
    }

    #endregion // Public Properties
  }
}
