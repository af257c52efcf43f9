/*
 * Delegate-keyed KeyedCollection that also reads and writes itself as XML. WriteXml emits each
 * item, in collection order, as a <value> element holding the XmlSerializer form of TItem. ReadXml
 * parses that same layout back and adds the items, so each key comes from the delegate.
 */
using System;
using System.Xml.Serialization;
using System.Xml;
using System.Xml.Schema;
using System.Collections.ObjectModel;

namespace AuditData.Serializer
{
  public class KeyedCollectionExx<TKey, TItem> : KeyedCollection<TKey, TItem>, IXmlSerializable
  {
    private Func<TItem, TKey> Func;
    public KeyedCollectionExx(Func<TItem, TKey> getKeyForItemFunc) 
    { 
      if (getKeyForItemFunc == null) 
      { throw new ArgumentNullException("Delegate passed can't be null!"); } 
      this.Func = getKeyForItemFunc; 
    } 

    protected override TKey GetKeyForItem(TItem item) { return this.Func(item); } 
  
    #region IXmlSerializable
    public XmlSchema GetSchema() 
    {
      return null;
    }

    public void ReadXml(XmlReader reader)
    {
      XmlSerializer keySerializer = new XmlSerializer(typeof(TKey));
      XmlSerializer itemSerializer = new XmlSerializer(typeof(TItem));

      bool wasEmpty = reader.IsEmptyElement;
      // Reads past the wrapper start tag. On a self-closing wrapper nothing follows, so the
      // collection is left as it is.
      reader.Read();

      if (wasEmpty)
        return;

      // Each entry is expected as <value>…</value>, as WriteXml emits it, until the wrapper's
      // end tag.
      reader.MoveToContent();
      while (reader.NodeType != System.Xml.XmlNodeType.EndElement)
      {
        reader.ReadStartElement("value");
        TItem value = (TItem)itemSerializer.Deserialize(reader);
        reader.ReadEndElement();

        // Add derives the key through Func; a key that is already present makes KeyedCollection
        // throw ArgumentException.
        this.Add(value);
        reader.MoveToContent();
      }
      reader.ReadEndElement();
    }

    public void WriteXml(XmlWriter writer)
    {
      try
      {
        XmlSerializer itemSerializer = new XmlSerializer(typeof(TItem));

        foreach (TItem key in this.Items)
        {
          writer.WriteStartElement("value");
          Object ov = key;
          itemSerializer.Serialize(writer, ov);
          writer.WriteEndElement();
        }
      }
      catch (Exception)
      {
        // Signals a debugger break, then rethrows the original exception with its stack trace
        // intact.
        System.Diagnostics.Debugger.Break();
        throw;
      }
    }

    #endregion

  }
}
