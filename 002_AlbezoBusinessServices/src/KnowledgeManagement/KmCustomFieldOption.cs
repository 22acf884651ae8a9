/*
 * One selectable custom-field option: a description and its Guid code.
 */
using System;

namespace Albezo.BusinessServices.KnowledgeManagement
{
    public class KmCustomFieldOption
    {
        public string Description { get; set; }

        public Guid Code { get; set; }
    }
}
