using System;
using System.Data.SqlClient;
using Csla;
using Csla.Rules;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Rules;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Transactions;

namespace Albezo.BusinessServices.Request
{
    /// <summary>
    ///CPF 1.0 Generated Code
    ///<summary>
    ///Business object for RequestClientPortal. 
    ///</summary>
    [Serializable]
    public class RequestClientPortalEntity : RequestEntity
    {
        #region CPBase extended code

        #region Methods

        /// <summary>
        /// Creates a new RequestClientPortalEntity for insert into the database.
        /// </summary>
        public static RequestClientPortalEntity NewClientPortalRequest(System.Guid newRequestId)
        {
            // The caller supplies the new request id instead of having one created here, so the
            // caller knows the id before the request is saved.
            return DataPortal.Create<RequestClientPortalEntity>(new CriteriaNewClientPortalRequest(newRequestId));
        }
        #endregion
        #endregion // CPBase extended code
    }
}
