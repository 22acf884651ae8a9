#region using
using System;
using System.Data.SqlClient;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
#endregion

namespace Albezo.BusinessServices.Request
{
	/// <summary>
	/// This is the object that keeps the Request Templates. 
	/// </summary>
	/// <remarks>The objects contains information about the current templates and the request template that is default for administrator</remarks>
	[Serializable]
	public class RequestTemplateSettingInfoList : CPReadOnlyListBase<RequestTemplateSettingInfoList, RequestTemplateSettingInfo>
	{
        #region methods
        /// <summary>
		/// Gets the default request template that administrator can use
		/// </summary>
        public RequestTemplateSettingInfo FindDefaultTemplate()
		{
			// Returns the first row flagged as the default template, so if the data ever flags
			// more than one, list order decides which one wins.
			foreach (RequestTemplateSettingInfo item in this)
			{
				if (item.DefaultTemplate)
				{
					return item;
				}
			}

			// Null is returned both for an empty list and for a list in which no row is flagged,
			// so callers must check for null before use.
			return null;
		}
        #endregion

        #region fetch
        /// <summary>
        /// Gets the request template from the resource list
        /// </summary>
        /// <param name="reader">The data reader containing the current information</param>
        /// <returns>A <see cref="RequestTemplateSettingInfoList" /> containing the request templates</returns>
        internal static RequestTemplateSettingInfoList GetRequestTemplateList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<RequestTemplateSettingInfoList>(reader);
        }

        /// <summary>
        /// This method is called when a new RequestTemplateSettingInfoList child object is being created.
        /// </summary>
        /// <param name="reader">The object containing the fetch data</param>
		protected void Child_Fetch(CPSafeDataReader reader)
		{
            // Change notification is switched off while rows are added so that no bound listener
            // reacts to a half-filled list.
            RaiseListChangedEvents = false;
            // The list is read-only to callers, so it must be opened for the load and closed again
            // afterwards; if a row fails to load, it stays writable.
            IsReadOnly = false;
            while (reader.Read())
            {
                // Each row of the reader becomes one read-only item, so the list keeps the same
                // order as the rows the query returns.
                this.Add((RequestTemplateSettingInfo.GetRequestTemplateInfo(reader)));
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion
	}
}
