/*
 * Builds the extra WHERE-clause text for a request listing query from named values in the
 * inherited Filters collection. GetFilterSql reads six keys and hands each value, with its fixed
 * SQL fragment, to the inherited GetFilter. It then joins the six results in a fixed order. Every
 * fragment begins with AND and names parameters (@assignee, @customer, @request, @status,
 * @RequestPriorities, @RequestTypes) and aliases (r, c, rs, q, resResource). The query that uses
 * the text must therefore already have a WHERE condition, define those aliases and bind those
 * parameters.
 */
using Albezo.BusinessServices.Repositories.NameValueLists;
namespace Albezo.BusinessServices.Repositories.Request
{
    using Albezo.BusinessServices.Repositories.EntityFilter;
    using Albezo.BusinessServices.Request;
    using Albezo.CommonServices.Extensions;

    using System;
    using System.Collections.Generic;

    public class RequestFilter : EntityFilter, IRequestFilter
    {
        /// <summary>
        /// Matches either the resource name or the queue name. With ESCAPE '|', a bound value must
        /// write a literal % or _ as |% or |_.
        /// </summary>
        private const string AssigneeFilter = @" 
 AND ( resResource.Name LIKE @assignee ESCAPE '|' 
 OR q.QueueName LIKE @assignee ESCAPE '|')
";

        private const string CustomerFilter = @" AND c.Name LIKE @customer ESCAPE '|'";

        private const string RequestNumberFilter = @" AND r.RequestNum LIKE @request ESCAPE '|'";

        /// <summary>
        /// The parameter is bound to a collection of priority ids, in line with the Guid array read
        /// for "Priority".
        /// </summary>
        private const string RequestPrioritiesFilter = @" AND r.RequestPriority IN @RequestPriorities ";

        private const string RequestTypesFilter = @" AND r.RequestType IN @RequestTypes ";

        private const string StatusFilter = @" AND rs.Description LIKE @status ESCAPE '|'";

        public Guid EntityId { get; set; }

        public RequestFilterEntityType EntityType { get; set; }

        public List<string> ExcludedStatuses { get; set; }

        public List<string> ExcludedTypes { get; set; }

        public bool? Open { get; set; }

        public List<string> Statuses { get; set; }

        public List<string> Types { get; set; }

        public override String GetFilterSql()
        {
            // Priority is read as a Guid array and Type as a string array. The four text filters
            // are read as single strings for LIKE matching.
            var priorityIds = Filters?.Get<Guid[]>("Priority");
            var types = Filters?.Get<string[]>("Type");
            var customer = Filters.Get<string>("Customer");
            var request = Filters.Get<string>("RequestNumber");
            var status = Filters.Get<string>("Status");
            var assignee = Filters.Get<string>("Assignee");

            // The result is one string with each GetFilter result on its own line, in this order,
            // for appending after the base query's conditions.
            return $@"
                {GetFilter(priorityIds, RequestPrioritiesFilter)}
                {GetFilter(types, RequestTypesFilter)}
                {GetFilter(customer, CustomerFilter)}
                {GetFilter(request, RequestNumberFilter)}
                {GetFilter(assignee, AssigneeFilter)}
                {GetFilter(status, StatusFilter)}
            ";
        }

        public bool IntersectMyRequests { get; set; }

        public Guid? RequestQueueId { get; set; }
    }
}
