/*
 * Extends the base item counts with container-wide counts of unreferenced items, function items,
 * variable items and assigned variables that have repetition answers.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.ClassElements;

namespace AuditHandler.Statistics
{
    public class ContainerStatistic : BaseStatistic
    {
        public int UnreferencedItems = 0;       
        public int FunctionItems = 0;          
        public int VariableItems = 0;           
        public int RepetitionAssignments = 0;


        /// <summary>
        /// This hides rather than overrides the base method, so only calls made through a
        /// ContainerStatistic reference add these counts. The base counts are always added first.
        /// </summary>
        public new void AddItem(BaseItem poItem)   //All for items....
        {
            base.AddItem(poItem);

            if (poItem.NodesRefCount == 0)  //Count items which are not referenced with any node (garbage)
            {
                UnreferencedItems += 1;
            }

            if (poItem is BaseClassFunctionItem)
            {
                FunctionItems += 1;
            }
            else if (poItem is BaseClassVariableItem myVariableItem)
            {
                VariableItems += 1;

                // The && short-circuit reads Assignment only for assigned variables.
                if (myVariableItem.IsAssigned && myVariableItem.Assignment.RepetitionAnswer)    //Check if seetings for repetition where made
                {
                    RepetitionAssignments += 1;                  
                }
            }
        }

    }



}
