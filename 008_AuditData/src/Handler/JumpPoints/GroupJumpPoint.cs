/*
 * Grouping point in the jump point tree: GroupType says which kind of group it is, and the group
 * can remove a non-group point from anywhere beneath it.
 */
using System;

namespace AuditData.Handler.JumpPoints
{
    public sealed class GroupJumpPoint  : BaseJumpPoint
    {
        #region Constructors
        public GroupJumpPoint()
            : base()
        { }

        public GroupJumpPoint(BaseJumpPoint poParent, string psText, string psDetailText, GroupTypes peGroupType)
            : base(poParent, psText, psDetailText, new Guid())
        {
            _GroupType = peGroupType;
        }
        #endregion Constructors

        #region Fields
        
       
        private GroupTypes _GroupType;
       
        #endregion Fields

        #region Properties

        public GroupTypes GroupType
        {
            get { return _GroupType; }
            set { _GroupType = value; }
        }

        public enum GroupTypes
        {
            BookmarkRootGroup ,
            SearchRootGroup ,
            SearchClassGroup ,
            SearchDocumentGroup,
            SearchDialogGroup,
            DependencyChilds,
            DependecyParents,
            BranchValuesGroup,
            BranchValuesCompleted,
            BranchValuesReporterAssigned,
            BranchValuesUnassigned,
            BranchValuesOptionalAssigned,
            BranchValuesImportAssigned,
            BranchValuesInactive,
            DependencyBranchExternalReferences,
            ErrorRootGroup,
            ErrorMessagesGroup,
            WarningMessagesGroup,
            NotesRootGroup,
            AdaptionRootGroup,
            ExternalReferencesRootGroup
        }
        #endregion Properties



        /// <summary>
        /// Walks the list: a nested group is searched recursively and then stepped over, while a
        /// non-group equal to the target stops the walk with iIndex on it. If nothing matched,
        /// iIndex ends equal to Count and the list is unchanged. At most the first match in each
        /// list is removed, but every nested group is still searched. Example: with [groupA, leafX,
        /// leafY] and target leafY, the walk stops at index 2 and removes leafY.
        /// </summary>
        private void RemoveChildRec(GroupJumpPoint poGroupJumpPoint, BaseJumpPoint poJPToDelte)
        {
            int iIndex = 0;
            foreach (BaseJumpPoint poJPElem in poGroupJumpPoint.Childs)
            {
                if (poJPElem is GroupJumpPoint)
                {
                    RemoveChildRec((GroupJumpPoint)poJPElem, poJPToDelte);

                }
                else
                {
                    if (poJPElem.Equals(poJPToDelte))
                        break;
                }

                iIndex++;
            }

            if (iIndex < poGroupJumpPoint.Childs.Count)
            {
                poGroupJumpPoint.Childs.RemoveAt(iIndex);
            }

        }

        /// <summary>
        /// Groups are never removed through this call; a group argument is ignored.
        /// </summary>
        public void RemoveJumpPoint(BaseJumpPoint poJPToDelete)
        {
            if (poJPToDelete is GroupJumpPoint)
                return;

            RemoveChildRec(this, poJPToDelete);


        }
    }
}
