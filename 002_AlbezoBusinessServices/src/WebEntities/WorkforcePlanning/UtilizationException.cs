/*
 * Plain data carriers describing one resource's utilization on a given date, with a per-entity
 * breakdown of hours; they hold no logic.
 */
using Albezo.WebApi.Models;
using System;
using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.WorkforcePlanning
{
	public class UtilizationException
	{
		public DateTime Date { get; set; }

		public bool NonWorkingDay { get; set; }

		public string ResourceName { get; set; }

		public Guid ResourceId { get; set; }

		public Guid ResourceManagerId { get; set; }

		public decimal Utilization { get; set; }

		public decimal AvailableHours { get; set; }

		/// <summary>
		/// Each entry pairs a type label and an identified entity with the hours it contributes.
		/// </summary>
		public IEnumerable<UtilizationExceptionDetails> Details { get; set; }

        public IEnumerable<string> NWDDetails { get; set; }
    }

	public class UtilizationExceptionDetails
	{
		public string Type { get; set; }

		public IdentityModel<Guid> Entity { get; set; }

		public decimal Hours { get; set; }
	}
}
