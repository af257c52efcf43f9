/*
 * Collects counts for variable items: the base counts plus assignment state, optional flags,
 * permission presence and the latest value change time, with one AddItem call per variable.
 */
using AuditData.DatastoreItems.ClassElements;
using System;

namespace AuditHandler.Statistics
{
    public class VariablesStatistic : BaseStatistic
    {
        public int UnassignedVariables = 0;       
        public int ImportAssignedVariables = 0;          
        public int UserAssignedVariables = 0;
        public int OptionalVariables = 0;
        public int OptionalAssignedVariables = 0;
        public int RepetitionAssignments = 0;
        public int WithPermission = 0;
        public int WithoutPermission = 0;
        public DateTime LastChangeDate = DateTime.MinValue;

        /// <summary>
        /// This is an overload, not an override. A call whose argument is typed as BaseItem picks
        /// the base method and skips these variable counts.
        /// </summary>
        public void AddItem(BaseClassVariableItem poItem)   //Only for variable items....
        {
            base.AddItem(poItem);

            if (poItem.IsOptional())
            {
                OptionalVariables += 1;
            }

            // LastChangeDate starts at DateTime.MinValue, so the first item with any later modify
            // time sets it, and after that only later times replace it.
            if (poItem.ValueModifyDateTime > LastChangeDate)             //Keep latest value change
            {
                LastChangeDate = poItem.ValueModifyDateTime;
            }

            // Each variable lands in exactly one of import-assigned, user-assigned, unassigned but
            // optional (counted in OptionalAssignedVariables) or unassigned. Optional variables
            // are also counted in OptionalVariables above.
            if (poItem.IsAssigned)
            {
                if (poItem.Assignment.RepetitionAnswer)
                {
                    RepetitionAssignments += 1;
                }

                if (poItem.IsImportAssigned)
                {
                    ImportAssignedVariables += 1;
                }
                else
                {
                    UserAssignedVariables += 1;
                }

            }else if (poItem.IsOptional())
            {
                OptionalAssignedVariables += 1;
            }
            else
            {
                UnassignedVariables += 1;
            }

            // A null or empty permissions collection counts as without permission.
            if (poItem.Permissions != null && poItem.Permissions.Count > 0)
            {
                WithPermission += 1;
            }
            else
            {
                WithoutPermission += 1;
            }
        }

    }



}
