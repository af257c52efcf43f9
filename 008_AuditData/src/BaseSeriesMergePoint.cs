/*
 * Abstract base for named series merge points; XmlInclude lets XML serialization handle the values
 * subclass.
 */
using System.Xml.Serialization;

namespace AuditData
{
    [XmlInclude(typeof(AuditData.Merge.Series.ValuesSeriesMergePoint))]
    public abstract class BaseSeriesMergePoint
    {
        public string Name;
    }

}
