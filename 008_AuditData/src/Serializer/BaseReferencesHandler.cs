/*
 * Abstract base for XML handlers that hold many keyed references. Derived classes implement
 * ReadXml and WriteXml and expose the dictionary through References.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using AuditData.DatastoreItems.Contents;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes;
using AuditData.DatastoreItems;




namespace AuditData.Serializer
{
  /// <summary>
  /// Referenzierung auf mehrere globale Knoten im Datenbaum.
  /// </summary>
  public abstract class BaseReferencesHandler<Guid, TValue> : System.Xml.Serialization.IXmlSerializable
  {
    #region Definitions

    /// <summary>
    /// The dictionary is created empty at construction, so a reader can add entries at once.
    /// Assigning References replaces it. Guid is again a type parameter.
    /// </summary>
    protected Dictionary<Guid, TValue> _References = new Dictionary<Guid, TValue>();

    #endregion  //Definitions


    #region PublicMethods 

    public abstract void ReadXml(System.Xml.XmlReader reader);
    public abstract void WriteXml(System.Xml.XmlWriter writer);

    #endregion // PublicMethods  


    #region Public Properties 

    public abstract Dictionary<Guid, TValue> References { get; set; }

    protected System.Xml.Schema.XmlSchema GetSchema()
    { return null; }

    System.Xml.Schema.XmlSchema System.Xml.Serialization.IXmlSerializable.GetSchema()
    { return GetSchema(); }

    #endregion  // Public Properties
  }
}
