/*
 * A tree jump point that also carries the UserReference it stands for; the constructor passes
 * pdFillOrder on as the order index.
 */
using AuditData.Handler.JumpPoints;
using AuditData.TreeNodes;

namespace AuditData.Handler.JumpPoints
{
    public class ExternalReferenceJumpPoint : TreeJumpPoint
    {
        #region Constructors
        public ExternalReferenceJumpPoint()
        {
        }

        public ExternalReferenceJumpPoint(BaseJumpPoint poParent, string psText, string psDetailText, BaseNode poADSourceNode, TargetTreeTypes peTargetTreeType, UserReference poReference, double pdFillOrder)
            : base(poParent, psText, psDetailText, poADSourceNode, peTargetTreeType, pdFillOrder)
        {
            Reference = poReference;
        }
        #endregion Constructors

        public UserReference Reference;

    }
}
