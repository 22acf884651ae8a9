/*
 * Declares per-request context: languages, company profile, enabled features, planning units per
 * entity, request URI, and resource and session ids; IsItd is read-only while the rest are
 * settable.
 */
using System;
using System.Collections.Generic;
using System.Web;

using Albezo.BusinessServices.PlanningUnits;
using Albezo.WebApi.Models;
using Albezo.WebApi.Models.Shell;

namespace Albezo.CommonServices.Framework
{
    public interface IExecutionContext
    {
        string AcceptLanguage { get; set; }

        string CompanyProfile { get; set; }

        ISet<string> Features { get; set; }

        bool IsItd { get; }

        string Language { get; set; }

        IDictionary<PlanningEntities, PlanningUnits> PlanningUnits { get; set; }

        Uri RequestUri { get; set; }

        Guid ResourceId { get; set; }

        Guid SessionId { get; set; }
    }
}
