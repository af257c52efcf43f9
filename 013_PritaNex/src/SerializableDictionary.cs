using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Xml;
using System.Xml.Schema;

namespace PritaNex
{
    /// <summary>
    /// Ist eine Erweiterung zum normalen Dictionary welches Tuple-Daten speichert, weil die implizite von Dictionary keine Serialize-Funktion unterstützen.
    /// </summary>
    /// <typeparam name="TKey">Erster Speicherwert</typeparam>
    /// <typeparam name="TValue">Zweiter Speicherwert</typeparam>
    [XmlRoot("dictionary")]
    public class SerializableDictionary<TKey, TValue> : Dictionary<TKey, TValue>, IXmlSerializable
    {
        public System.Xml.Schema.XmlSchema GetSchema()
        {
            // Returning null is the usual IXmlSerializable answer when no schema is supplied.
            return null;
        }

        ///<summary>
        /// Erstellt ein (TKey, TValue) Tuple aus den Daten der XmlNode, so wie sie mit der Funktion WriteXml erstellt worden sind.
        /// </summary>
        /// <param name="reader">XmlNode</param>
        public void ReadXml(System.Xml.XmlReader reader)
        {
            XmlSerializer keySerializer = new XmlSerializer(typeof(TKey));
            XmlSerializer valueSerializer = new XmlSerializer(typeof(TValue));

            // Read this before calling Read, because afterwards the reader has moved past the
            // element and the flag no longer describes it.
            bool wasEmpty = reader.IsEmptyElement;
            reader.Read();

            if (wasEmpty)
                return;

            // Each pass consumes one item/key/value group; the loop ends at the closing tag of the
            // dictionary element itself.
            while (reader.NodeType != System.Xml.XmlNodeType.EndElement)
            {
                reader.ReadStartElement("item");

                reader.ReadStartElement("key");
                TKey key = (TKey)keySerializer.Deserialize(reader);
                reader.ReadEndElement();

                reader.ReadStartElement("value");
                TValue value = (TValue)valueSerializer.Deserialize(reader);
                reader.ReadEndElement();

                // Add throws on a duplicate key, so XML containing the same key twice fails
                // instead of overwriting.
                this.Add(key, value);

                reader.ReadEndElement();
                // Skips whitespace between items so the EndElement test above sees the next real
                // node.
                reader.MoveToContent();
            }
            reader.ReadEndElement();
        }

        ///<summary>
        /// Schreibt alle (TKey, TValue)-Tuple in die aktuelle XmlNode.
        /// </summary>
        /// <param name="writer">XmlNode</param>
        public void WriteXml(System.Xml.XmlWriter writer)
        {
            XmlSerializer keySerializer = new XmlSerializer(typeof(TKey));
            XmlSerializer valueSerializer = new XmlSerializer(typeof(TValue));

            // Output is item elements, each holding a key and a value element; ReadXml expects
            // exactly this layout. An empty dictionary writes no children.
            foreach (TKey key in this.Keys)
            {
                writer.WriteStartElement("item");

                writer.WriteStartElement("key");
                keySerializer.Serialize(writer, key);
                writer.WriteEndElement();

                writer.WriteStartElement("value");
                TValue value = this[key];
                valueSerializer.Serialize(writer, value);
                writer.WriteEndElement();

                writer.WriteEndElement();
            }
        }
    }
}
