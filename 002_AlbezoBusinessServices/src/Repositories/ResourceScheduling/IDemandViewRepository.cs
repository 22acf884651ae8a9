/*
 * Manages saved demand views; add, update, list and fetch by id take the execution context, while
 * Delete needs only the view id.
 */
using System;
using System.Collections.Generic;

using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    public interface IDemandViewRepository
    {
        DemandViewModel Add(IExecutionContext executionContext, DemandViewModel view);

        void Delete(Guid viewId);

        IEnumerable<DemandViewModel> Get(IExecutionContext executionContext);

        /// <summary>
        /// Returns one view by id, whereas Get returns a whole sequence for the context.
        /// </summary>
        DemandViewModel GetView(IExecutionContext executionContext, Guid viewId);

        DemandViewModel Update(IExecutionContext executionContext, DemandViewModel view);
    }
}
