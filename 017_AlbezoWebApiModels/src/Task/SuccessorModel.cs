/*
 * Describes a successor task by its Guid and its integer identity, with a lag and a dependency
 * type held as text.
 */
using System;

namespace Albezo.WebApi.Models.Task
{
    public class SuccessorModel
    {        
        public Guid TaskId { get; set; }
        public int TaskIdentity { get; set; }
        public int Lag { get; set; }
        public string Type { get; set; }
    }
}
