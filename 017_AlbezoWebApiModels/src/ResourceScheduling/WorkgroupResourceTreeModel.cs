/*
 * Describes a tree node by its child ids, an optional parent id and a Selected flag. Children
 * starts as an empty list.
 */
namespace Albezo.WebApi.Models.ResourceScheduling
{
    using System;
    using System.Collections.Generic;

    public class WorkgroupResourceTreeModel
    {
        public WorkgroupResourceTreeModel() => this.Children = new List<Guid>();

        public IList<Guid> Children { get; set; }

        public string CPtype { get; set; }

        public Guid? ParentId { get; set; }

        public bool Selected { get; set; }
    }
}
