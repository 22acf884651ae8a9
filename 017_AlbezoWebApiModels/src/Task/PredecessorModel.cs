/*
 * Links a task, by its integer identity, to the integer identities of its predecessors and to its
 * successor records.
 */
using System.Collections.Generic;
namespace Albezo.WebApi.Models.Task
{
    public class PredecessorModel
    {
        public PredecessorModel()
        {
            Predecessors = new List<int>();
        }
        /// <summary>
        /// Copies the items into a new list; a null sequence throws ArgumentNullException.
        /// </summary>
        public PredecessorModel(IEnumerable<int> items)
        {
            Predecessors = new List<int>(items);
        }
        public int TaskIdentity { get; set; }        
        /// <summary>
        /// Get-only, so the list instance is fixed once constructed, but its contents can still
        /// change.
        /// </summary>
        public IList<int> Predecessors { get; }
        public IList<SuccessorModel> Successors { get; set; } = new List<SuccessorModel>();
    }
}
