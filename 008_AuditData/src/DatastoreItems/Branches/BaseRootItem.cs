/*
 * Abstract base, under BaseItem, for the root items of the tree. XmlInclude names its four root
 * subclasses so XmlSerializer can handle them through a BaseRootItem reference.
 */
using System;
using ValbeTo;

namespace AuditData.DatastoreItems.Branches
{
    [Serializable()]
    [System.Xml.Serialization.XmlInclude(typeof(ClassRootItem))]
    [System.Xml.Serialization.XmlInclude(typeof(DocumentRootItem))]
    [System.Xml.Serialization.XmlInclude(typeof(DialogRootItem))]
    [System.Xml.Serialization.XmlInclude(typeof(ParameterRootItem))]
    public abstract class BaseRootItem : BaseItem
    {
        protected BaseRootItem()
        {
        }
    }
}
