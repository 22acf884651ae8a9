/*
 * Holds per-request settings: language, company profile, features, planning units and request
 * identity. The two guarded setters ignore blank input. The company profile accepts only PSO or
 * ITD, in any letter case, and stores it upper-cased.
 */
using System;
using System.Collections.Generic;
using Albezo.BusinessServices.PlanningUnits;

namespace Albezo.CommonServices.Framework
{
    public class ExecutionContext : IExecutionContext
    {
        private readonly HashSet<string> _acceptableProfiles = new HashSet<string>
            {
                "PSO",
                "ITD"
            };

        private string _acceptLanguage = "en-US";
        private string _companyProfile = "PSO";

        public string AcceptLanguage
        {
            get { return _acceptLanguage; }
            set
            {
                // Null, empty or whitespace input keeps the previous value, which starts as en-US.
                _acceptLanguage = string.IsNullOrWhiteSpace(value) ? _acceptLanguage : value;
            }
        }

        public string CompanyProfile
        {
            get { return _companyProfile; }
            set
            {
                // "itd" is stored as "ITD", while "XYZ" or "" keeps the current profile. So IsItd
                // becomes true only after an accepted ITD value.
                _companyProfile = !string.IsNullOrWhiteSpace(value) && _acceptableProfiles.Contains(value.ToUpper())
                    ? value.ToUpper()
                    : _companyProfile;
            }
        }

        public ISet<string> Features { get; set; } =
            new HashSet<string>();

        public bool IsItd => CompanyProfile.Equals("ITD", StringComparison.Ordinal);

        public bool IsModernBrowser { get; set; } = true;

        public string Language { get; set; } = "E";

        public IDictionary<PlanningEntities, PlanningUnits> PlanningUnits { get; set; }

        public Uri RequestUri { get; set; }

        public Guid ResourceId { get; set; }

        public Guid SessionId { get; set; }
    }
}
