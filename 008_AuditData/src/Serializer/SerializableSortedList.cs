/*
 * SortedList that reads and writes itself as XML. Each entry becomes
 * <item><key>…</key><value>…</value></item>, with the key and value each in its XmlSerializer
 * form. ReadXml expects exactly that nesting and order.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using System.Collections;
using ValbeTo;
using AuditData.TreeNodes;
using AuditData.DatastoreItems;


namespace AuditData.Serializer
{
  [Serializable]
  public class SerializableSortedList<TKey, TValue> : SortedList<TKey, TValue>, IXmlSerializable
  {
    public System.Xml.Schema.XmlSchema GetSchema()
    {
      return null;
    }

    public void ReadXml(System.Xml.XmlReader reader)
    {
      XmlSerializer loKeySerializer = new XmlSerializer(typeof(TKey));
      XmlSerializer loValueSerializer = new XmlSerializer(typeof(TValue));

      bool wasEmpty = reader.IsEmptyElement;
      reader.Read();

      if (wasEmpty)
        return;

      // The loop ends at the wrapper end tag. MoveToContent after each item skips whitespace, so
      // this check sees either the next item or that end tag.
      while (reader.NodeType != System.Xml.XmlNodeType.EndElement)
      {
        reader.ReadStartElement("item");

        reader.ReadStartElement("key");
        TKey key = (TKey)loKeySerializer.Deserialize(reader);
        reader.ReadEndElement();

        reader.ReadStartElement("value");
        TValue value = (TValue)loValueSerializer.Deserialize(reader);
        reader.ReadEndElement();

        // Add throws ArgumentException on a duplicate key, and the entries read so far stay in the
        // list.
        this.Add(key, value);

        reader.ReadEndElement();
        reader.MoveToContent();
      }
      reader.ReadEndElement();
    }

    public void WriteXml(System.Xml.XmlWriter writer)
    {
      XmlSerializer loKeySerializer = new XmlSerializer(typeof(TKey));
      XmlSerializer loValueSerializer = new XmlSerializer(typeof(TValue));

      // Keys enumerate in sorted order, so the output follows the key comparer; for example, int
      // keys added as 3 then 1 are written as 1 then 3.
      foreach (TKey key in this.Keys)
      {
        writer.WriteStartElement("item");

        writer.WriteStartElement("key");
        loKeySerializer.Serialize(writer, key);
        writer.WriteEndElement();

        writer.WriteStartElement("value");
        Object ov = this[key];
        loValueSerializer.Serialize(writer, ov);
        writer.WriteEndElement();

        writer.WriteEndElement();
      }
    }
  }
}//NS
