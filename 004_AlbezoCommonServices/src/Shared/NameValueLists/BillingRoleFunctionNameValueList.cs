/*
 * Loads a read-only list of every non-deleted function, keyed by function id, where each entry
 * also carries one billing role for a given billing office. The two static factories call the CSLA
 * data portal, and the type of criteria they pass decides which DataPortal_Fetch runs. A
 * SingleCriteria holding just the office Guid selects the office-only fetch, and the nested
 * criteria class selects the office-plus-resource fetch. Each fetch unlocks the list, runs a
 * parameterized SQL query, adds one NameValuePair per row and locks the list again. The resource
 * variant sets NonPrimary to 0 for functions linked to the resource and 1 for the rest, and lists
 * the linked ones first.
 */
using System;
using System.Text;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;
using System.Data.Common;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;


namespace Albezo.CommonServices.Shared.NameValueLists
{    
	/// <summary>
    /// CSLA business object class which represents a NameValueList read from the database.  
    /// A NameValueList is a sorted list of name-value pairs suitable for binding against a WinForms or similar control.
    /// </summary>
    [Serializable()]
    public class BillingRoleFunctionNameValueList : CPNameValueListBase<Guid, BillingRoleFunctionNameValueList.Result>
    {
        #region Criteria

        /// <summary>
        /// Criteria holding both ids; its type, not its values, is what sends the data portal to
        /// the second DataPortal_Fetch overload. The constructor is internal, so callers outside
        /// the assembly reach it only through GetResourceFunctionList.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetResBillingRoleFunctionNameValueList : CPCriteriaBase<CriteriaGetResBillingRoleFunctionNameValueList>
        {
            #region Business Methods

            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
            public Guid BillingOfficeId
            {
                get { return ReadProperty(BillingOfficeIdProperty); }
                set { LoadProperty(BillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            /// <summary>
            /// Both values are stored through LoadProperty, so setting them here involves no
            /// authorization or rule checks.
            /// </summary>
            internal CriteriaGetResBillingRoleFunctionNameValueList(Guid billingOfficeId, Guid resourceId)
            {
                this.BillingOfficeId = billingOfficeId;
                this.ResourceId = resourceId;
            }

            #endregion
        }

        #endregion

        #region Business Methods

        #region Result

        /// <summary>
        /// Type of the object stored in each NameValuePair of this NameValueList.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {
            /// <summary>
            /// Setters on this class are private, so values are set only through the five-argument
            /// constructor.
            /// </summary>
            public static readonly PropertyInfo<Guid> FunctionIdProperty = RegisterProperty<Guid>(c => c.FunctionId);
            public Guid FunctionId
            {
                get { return GetProperty(FunctionIdProperty); }
                private set { LoadProperty(FunctionIdProperty, value); }
            }

            public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
            public string Name
            {
                get { return GetProperty(NameProperty); }
                private set { LoadProperty(NameProperty, value); }
            }

            public static readonly PropertyInfo<Guid> BillingRoleIdProperty = RegisterProperty<Guid>(c => c.BillingRoleId);
            public Guid BillingRoleId
            {
                get { return GetProperty(BillingRoleIdProperty); }
                private set { LoadProperty(BillingRoleIdProperty, value); }
            }

            public static readonly PropertyInfo<string> BillingRoleNameProperty = RegisterProperty<string>(c => c.BillingRoleName);
            public string BillingRoleName
            {
                get { return GetProperty(BillingRoleNameProperty); }
                private set { LoadProperty(BillingRoleNameProperty, value); }
            }

            /// <summary>
            /// Set to 0 when the function appears in ResourceFunction for the requested resource
            /// and to 1 otherwise. The office-only fetch always passes 0.
            /// </summary>
            public static readonly PropertyInfo<short> NonPrimaryProperty = RegisterProperty<short>(c => c.NonPrimary);
            public short NonPrimary
            {
                get { return GetProperty(NonPrimaryProperty); }
                private set { LoadProperty(NonPrimaryProperty, value); }
            }

            /// <summary>
            /// For Csla Serialization
            /// </summary> 
            public Result()
            {
            }

            /// <summary>
            /// Both fetches build every entry through this constructor, one instance per result
            /// row.
            /// </summary>
            public Result(Guid functionId, string name, Guid billingroleId, string billingroleName, short nonprimary)
            {
                this.FunctionId = functionId;
                this.Name = name;
                this.BillingRoleId = billingroleId;
                this.BillingRoleName = billingroleName;
                this.NonPrimary = nonprimary;
            }
      }

        #endregion Result


        /// <summary>
		/// Load Billing Role Function NameValueList with all functions and their billing role options.  
		/// </summary>
        public static BillingRoleFunctionNameValueList GetList(Guid billingOfficeId)
        {
            // Wrapping the Guid in SingleCriteria is what routes the call to the first
            // DataPortal_Fetch overload.
            return Csla.DataPortal.Fetch<BillingRoleFunctionNameValueList>(new Csla.SingleCriteria<BillingRoleFunctionNameValueList, Guid>(billingOfficeId));
        }

         
        /// <summary>
        /// Load Billing Role Function NameValueList with all functions and highlighting functions associated to resource.  
        /// </summary>
        public static BillingRoleFunctionNameValueList GetResourceFunctionList(Guid billingOfficeId, Guid resourceId)
        {
            // Both ids travel in the nested criteria object, which routes the call to the second
            // overload.
            return Csla.DataPortal.Fetch<BillingRoleFunctionNameValueList>(new BillingRoleFunctionNameValueList.CriteriaGetResBillingRoleFunctionNameValueList(billingOfficeId, resourceId));
        }


        protected void DataPortal_Fetch(SingleCriteria<BillingRoleFunctionNameValueList, Guid> criteria)
        {
            // List change events are turned off and the read-only lock is lifted so Add can run
            // without raising a notification per row. The last two lines of the method restore
            // both settings in reverse order.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            SqlDatabase cpdb = CPUtilities.CreateDatabase();

            StringBuilder sgl = new StringBuilder(); 
            sgl.Append("SELECT F.FunctionId, F.Name, B.BillingRoleId, B.Description as BillingRoleName ");
            sgl.Append("FROM FunctionDescription F  WITH (NOLOCK) ");
            // OUTER APPLY with TOP 1 yields exactly one row per function. If the office has roles
            // "Audit" and "Billing" for a function, "Audit" is picked because it sorts first by
            // Description. A function with no role for the office still appears, with NULL role
            // columns.
            sgl.Append("Outer Apply (Select top 1 BillingRoleId, Description From BillingRole WITH (NOLOCK) ");
            sgl.Append("             WHERE FunctionId=F.FunctionId AND Deleted=0 AND BillingOfficeid=@BillingOfficeId  ");
            sgl.Append("             Order by Description) B ");
            sgl.Append("WHERE F.Deleted=0  ");
            sgl.Append("ORDER BY F.Name ");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(cpdb, sgl.ToString()))
            {
                // The office id is bound as a typed parameter and is not spliced into the SQL
                // text.
                cpdb.AddInParameter(command, "@BillingOfficeId", DbType.Guid, criteria.Value);  
                using (CPSafeDataReader dr = new CPSafeDataReader(cpdb.ExecuteReader(command)))
                {
                    while (dr.Read())
                    {
                        // FunctionId serves as both the pair key and a field of the Result value.
                        // NonPrimary is fixed at 0 because this query has no resource to compare
                        // against.
                        this.Add(new NameValuePair(dr.GetGuid("FunctionId"), new BillingRoleFunctionNameValueList.Result(dr.GetGuid("FunctionId"), dr.GetString("Name"), dr.GetGuid("BillingRoleId"), dr.GetString("BillingRoleName"), 0)));
                    }
                }
            }
            // Re-locks the list so callers cannot add or remove entries.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetResBillingRoleFunctionNameValueList  criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            SqlDatabase cpdb = CPUtilities.CreateDatabase();

            StringBuilder sgl = new StringBuilder();
            // First branch: functions linked to the resource through ResourceFunction, tagged with
            // the literal 0.
            sgl.Append("SELECT F.FunctionId, F.Name as Name, B.BillingRoleId, B.Description as BillingRoleName, 0 as NonPrimaryFunction ");
            sgl.Append("FROM FunctionDescription F  WITH (NOLOCK) ");
            sgl.Append("Outer Apply (Select top 1 BillingRoleId, Description From BillingRole WITH (NOLOCK) ");
            sgl.Append("             WHERE FunctionId=F.FunctionId AND Deleted=0 AND BillingOfficeid=@BillingOfficeId  ");
            sgl.Append("             Order by Description) B ");
            sgl.Append("WHERE F.Deleted=0  And  F.FunctionId IN (SELECT FunctionId FROM ResourceFunction  WITH (NOLOCK) WHERE ResourceId=@ResourceId) ");
            // The two branches are split by IN and NOT IN on the same subquery, so each
            // non-deleted function falls into exactly one branch.
            sgl.Append("Union ");
            // Second branch: the same per-function role lookup for functions not linked to the
            // resource, tagged with 1.
            sgl.Append("SELECT F.FunctionId, F.Name as Name, B.BillingRoleId, B.Description as BillingRoleName, 1 as NonPrimaryFunction ");
            sgl.Append("FROM FunctionDescription F  WITH (NOLOCK) ");
            sgl.Append("Outer Apply (Select top 1 BillingRoleId, Description From BillingRole WITH (NOLOCK) ");
            sgl.Append("             WHERE FunctionId=F.FunctionId AND Deleted=0 AND BillingOfficeid=@BillingOfficeId  ");
            sgl.Append("             Order by Description) B ");
            sgl.Append("WHERE F.Deleted=0  And  F.FunctionId not in (SELECT FunctionId FROM ResourceFunction  WITH (NOLOCK) WHERE ResourceId=@ResourceId) ");              
            // This ORDER BY sorts the whole union. With linked functions "Tax" and "Audit" and
            // unlinked "Payroll", the order is Audit (0), Tax (0), Payroll (1).
            sgl.Append("ORDER BY NonPrimaryFunction, Name ");   
           
            using (DbCommand command = CPUtilities.GetSqlStringCommand(cpdb, sgl.ToString()))
            {
                cpdb.AddInParameter(command, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId);
                // ResourceId is used twice in the query text but bound once, since both subqueries
                // refer to the same named parameter.
                cpdb.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.ResourceId);
                using (CPSafeDataReader dr = new CPSafeDataReader(cpdb.ExecuteReader(command)))
                {
                    while (dr.Read())
                    {
                        // NonPrimaryFunction comes from an integer literal in the SQL, so it is
                        // read as an object and converted with Convert.ToInt16 to fit the short
                        // field.
                        this.Add(new NameValuePair(dr.GetGuid("FunctionId"), new BillingRoleFunctionNameValueList.Result(dr.GetGuid("FunctionId"), dr.GetString("Name"), dr.GetGuid("BillingRoleId"), dr.GetString("BillingRoleName"), Convert.ToInt16(dr.GetValue("NonPrimaryFunction")))));
                    }
                }
            }
            // Same relock and event restore as the first fetch, so the returned list is read-only
            // in both cases.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        #endregion


    }
}
