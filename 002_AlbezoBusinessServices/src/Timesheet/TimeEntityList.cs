/*
 * Holds the time entries of one timesheet, which start empty, are filled from a data reader
 * through the CSLA child data portal, or grow by one new entry at a time. Time codes are loaded
 * once per fetch and shared by every row.
 */
using System;
using System.Collections.Generic;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Extensions;
using Csla.Core;

namespace Albezo.BusinessServices.Timesheet
{
	[Serializable]
	public class TimeEntityList
		: CPBusinessListBase<TimeEntityList, TimeEntity>
	{

		/// <summary>
		/// Factory method for adding new child entity
		/// </summary>
		public TimeEntity NewItem()
		{
			// The cast throws if the parent is not a TimesheetEntity.
			TimeEntity item = TimeEntity.NewChild((TimesheetEntity)base.Parent);
			this.Add(item);
			return item;
		}

		internal static TimeEntityList NewList()
		{
			return new TimeEntityList();
		}

		internal static TimeEntityList GetList(CPSafeDataReader reader)
		{
			return GetList(reader, false);
		}

		internal static TimeEntityList GetList(CPSafeDataReader reader, bool suppressRuleCheck = false)
		{
			// FetchChild routes to the Child_Fetch overload matching these arguments.
			return Csla.DataPortal.FetchChild<TimeEntityList>(reader, suppressRuleCheck);
		}

		protected void Child_Fetch(CPSafeDataReader reader)
		{
			Child_Fetch(reader, false);
		}

		/// <summary>
		/// Protected Child_fetch method
		/// </summary>
		/// <param name="reader">A safe data reader</param>
		protected void Child_Fetch(CPSafeDataReader reader, bool suppressRuleCheck = false)
		{
			List<KeyValuePair<string, string>> timeCodes = TimeEntity.GetTimeCodes();

			// Change events stay off during the bulk load, so no event is raised per added row.
			RaiseListChangedEvents = false;
			while (reader.Read())
			{
				this.Add(TimeEntity.GetItem(reader, timeCodes, suppressRuleCheck));
			}
			RaiseListChangedEvents = true;
		}
	}
}
