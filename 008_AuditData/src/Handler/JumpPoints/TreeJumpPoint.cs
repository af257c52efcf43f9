/*
 * Jump point that leads to a node in one of three trees, named by TargetTreeType, with the node
 * key taken from the source node.
 */
using AuditData.TreeNodes;

namespace AuditData.Handler.JumpPoints
{
    public class TreeJumpPoint : BaseJumpPoint
    {
        #region "Fields"
        private TargetTreeTypes _TargetTreeType;
        
        #endregion

        #region "Properties"
        public TargetTreeTypes TargetTreeType
        {
            get { return _TargetTreeType; }
            set { _TargetTreeType = value; }
        }

        public enum TargetTreeTypes
        {
            ClassTree, DocumentTree, DialogTree
        }
        #endregion "Properties"

        #region Constructors
        protected TreeJumpPoint() { }

        /// <summary>
        /// poADSourceNode must not be null, since its Key is read before the body runs.
        /// </summary>
        public TreeJumpPoint(BaseJumpPoint poParent, string psText, string psDetailText, BaseNode poADSourceNode, TargetTreeTypes peTargetTreeType, double pdOrderIndex)
            : base(poParent, psText, psDetailText, poADSourceNode.Key)
        {
            _TargetTreeType = peTargetTreeType;
            OrderIndex = pdOrderIndex;
        }
        #endregion Constructors

    }
}
