using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using NLog;


using ValbeTo;
using AuditData.TreeNodes.Branches;



namespace AuditData.Serializer
{
    /// <summary>
    /// Holds one reference from a Guid to a branch node. The branch is written only when
    /// ReferenceType and the value are both set.
    /// </summary>
    [Serializable]
    public class ParentNodeRefHandler : BaseReferenceHandler<System.Guid, AuditData.TreeNodes.Branches.BaseBranchNode>
    {
        #region Constructor

        private static Logger moLogger = LogManager.GetCurrentClassLogger();

        #endregion // Constructor


        #region Public Properties

        public override KeyValuePair<Guid, AuditData.TreeNodes.Branches.BaseBranchNode> Reference
        {
            get { return _Reference; }
            set { _Reference = value; }
        }

        #endregion // Public Properties

        #region IXmlSerializable (Interface)

        public override void WriteXml(System.Xml.XmlWriter poWriter)
        {
            Logging.TraceEnterMethods();
            System.Xml.Serialization.XmlSerializer loKeySerializer = new XmlSerializer(typeof(System.Guid));
            System.Xml.Serialization.XmlSerializer loObjectSerializer = new XmlSerializer(typeof(AuditData.TreeNodes.Branches.BaseBranchNode));

            // The key is always written, so a reader can get the Guid back even when no value
            // follows.
            poWriter.WriteStartElement("key");
            //Serialisiere den Key (Guid)
            loKeySerializer.Serialize(poWriter, Reference.Key);
            poWriter.WriteEndElement();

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
            Logging.TraceLeaveMethods();
        }

        public override void ReadXml(System.Xml.XmlReader poReader)
        {
            Logging.TraceEnterMethods();
            XmlSerializer loKeySerializer = new XmlSerializer(typeof(System.Guid));
            XmlSerializer loValueSerializer = new XmlSerializer(typeof(AuditData.TreeNodes.Branches.BaseBranchNode));

            // This is read before Read, because Read moves the reader off the start element. An
            // empty wrapper is left with nothing assigned.
            bool oEmpty = poReader.IsEmptyElement;
            try
            {
                //Lese das <xml />-Element und gehe ein Element weiter.
                poReader.Read();

                if (oEmpty)
                    return;


                // Each pass overwrites Reference, so if there are several key entries only the
                // last one is kept.
                while (poReader.NodeType != System.Xml.XmlNodeType.EndElement)
                {
                    //Lese das <key>-Element und gehe ein Element weiter.
                    poReader.ReadStartElement("key");

                    //Lese den <key>-Element des KeyedCollectionEx und gehe ein Element weiter.
                    Guid loKey = (Guid)loKeySerializer.Deserialize(poReader);

                    //Lese den </key>-Element des KeyedCollectionEx und gehe ein Element weiter.
                    poReader.ReadEndElement();

                    // An Element after </key> means a <value> follows. Anything else means only
                    // the key was written, and the value stays null.
                    if (poReader.NodeType == XmlNodeType.Element)
                    {
                        //Lese den <value>-Element des KeyedCollectionEx und gehe ein Element weiter.
                        poReader.ReadStartElement("value");

                        //Lese den <value>-Element des KeyedCollectionEx und gehe ein Element weiter.
                        AuditData.TreeNodes.Branches.BaseBranchNode loNode = (AuditData.TreeNodes.Branches.BaseBranchNode)loValueSerializer.Deserialize(poReader);

                        //Lese den </value>-Element des KeyedCollectionEx und gehe ein Element weiter.
                        poReader.ReadEndElement();


                        this.Reference = new KeyValuePair<Guid, AuditData.TreeNodes.Branches.BaseBranchNode>(loKey, loNode);
                    }
                    else
                    {
                        //Kein Value-Node da, das heißt das Object wurde nicht über die ReferenceCollection geschrieben!!
                        this.Reference = new KeyValuePair<Guid, AuditData.TreeNodes.Branches.BaseBranchNode>(loKey, null);
                    }

                    //Gehe ein Element zur nächsten Eigenschaft über den ReferenzType
                    poReader.MoveToContent();
                }
                // Consumes the wrapper's end tag so the caller goes on at the next sibling.
                poReader.ReadEndElement();
                Logging.TraceLeaveMethods();
            }
            catch (Exception)
            {
                throw;
            }
        }

        #endregion // IXmlSerializable (Interface)
    }
}
