/*
 * Carries options and identifiers with no logic of its own; each property has a public setter, so
 * callers fill it in and nothing is validated or defaulted here.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Security.Principal;
using Csla;
using Albezo.CommonServices.Enumerations;
using System.Data.SqlClient;
using System.Transactions;

namespace Albezo.BusinessServices.Task
{
    public class TaskTreeEntityHelperArgs
    {
        public bool AutoActivateNewTasks { get; set; }
        public string ApplicationType { get; set; }
        /// <summary>
        /// Non-generic IDictionary, so keys and values are untyped; stays null until assigned.
        /// </summary>
        public IDictionary CslaContext { get; set; }
        public bool ExecuteInProcess { get; set; }
        public Guid ProjectId { get; set; }
        public Guid ResourceId { get; set; }
        public Guid SessionId { get; set; }
        public Uri RequestUri { get; set; }
        public bool ValidateRollup { get; set; }
    }
}
