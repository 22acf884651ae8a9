using System;
using System.Data.SqlClient;
using System.Data.Common;
using Csla;
using Csla.Data;
using System.Transactions;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.BusinessServices;

namespace Albezo.BusinessServices.Request
{
	/// <summary>
	/// RequestTemplate business object.
	/// </summary>
	[Serializable()]
	public class RequestTemplateEntity : RequestEntity
	{
		#region Factory Methods

		/// <summary>
		/// Gets the specified Request template object based on a Id.
		/// </summary>
		/// <param name="templateId">The Id</param>
		/// <returns>A RequestTemplate object.</returns>
		public static RequestTemplateEntity GetRequestTemplate(Guid templateId)
		{
            // Loading is done by the data portal methods of the base class RequestEntity.
            return DataPortal.Fetch<RequestTemplateEntity>(new CriteriaGetRequestTemplate(templateId));
		}

		/// <summary>
		/// Creates a new Request template
		/// </summary>
		/// <param name="newTemplateId">The Id</param>
		/// <returns>A RequestTemplate object.</returns>
		public static RequestTemplateEntity NewRequestTemplate(Guid newTemplateId)
		{
			// The new template takes the id the caller supplies; no new id is made here.
			return DataPortal.Create<RequestTemplateEntity>(new CriteriaNewRequestTemplate(newTemplateId));
		}

		#endregion

		#region Constructor

		/// <summary>
		/// Automatic CSLA Default constructor for a readonly/from Factory use
		/// Cons do not need to be private based on new CSLA constructs
		/// </summary>
		public RequestTemplateEntity()
		{
		}

		#endregion
	}
}
