/*
 * Abstract base for XML handlers that hold one keyed reference. Derived classes implement ReadXml
 * and WriteXml and store the pair in _Reference through the Reference property. ReferenceType is a
 * plain settable type slot.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using AuditData.DatastoreItems;




namespace AuditData.Serializer
{
  /// <summary>
  /// Referenzierung auf einen globalen Knoten im Datenbaum.
  /// </summary>
  [Serializable]
  public abstract class BaseReferenceHandler<Guid, TValue> : System.Xml.Serialization.IXmlSerializable
  {
    #region Definitions

    /// <summary>
    /// Guid here is this class's own type parameter, not System.Guid, so the key type is whatever
    /// the derived class binds.
    /// </summary>
    protected KeyValuePair<Guid, TValue> _Reference;
    protected Type _ReferenceType;

    #endregion  //Definitions


    #region PublicMethods 

    public abstract void ReadXml(System.Xml.XmlReader reader);
    public abstract void WriteXml(System.Xml.XmlWriter writer);

    #endregion // PublicMethods  


    #region Public Properties 

    public virtual Type ReferenceType
    {
      get { return this._ReferenceType; }
      set { this._ReferenceType = value; }
    }

    public abstract KeyValuePair<Guid, TValue> Reference { get; set; }

    protected System.Xml.Schema.XmlSchema GetSchema()
    { return null; }

    /// <summary>
    /// The explicit interface member forwards to the protected GetSchema. Returning null is the
    /// usual IXmlSerializable answer.
    /// </summary>
    System.Xml.Schema.XmlSchema System.Xml.Serialization.IXmlSerializable.GetSchema()
    { return GetSchema(); }

    #endregion  // Public Properties
  }
}
