/*
 * Loads the budget services of a budget revision into a list through stored procedures and the
 * CSLA data portal, and adds new service items to it. Each factory method wraps its arguments in a
 * criteria object, and the data portal runs the DataPortal_Fetch overload whose parameter type
 * matches that criteria. Each fetch reads one result set in which service rows and fiscal-period
 * rows are mixed. Period rows are attached to a service already in the list, so a service's row
 * must arrive before its period rows. Saving goes through the children, and an extension method
 * reports the first item whose business rules are broken.
 */
using System;
using Csla;
using Albezo.BusinessServices;
using Albezo.BusinessServices.Budget;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;
using System.Data;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.BO;


namespace Albezo.BusinessServices.Budget
{
    [Serializable()]
      public class ServiceEntityList : CPBusinessListBase<ServiceEntityList, ServiceEntity>
    {
       #region Factory Methods
        public static ServiceEntityList GetServices(Guid budgetId, Guid projectId, Guid revisionId, Guid billingOfficeId, Int16 iStart, Int16 iEnd, Boolean bTotals, String unitUsed)
        {
            
            return Csla.DataPortal.Fetch<ServiceEntityList>(new CriteriaGetServiceEntity (budgetId, projectId, revisionId, billingOfficeId, iStart, iEnd, bTotals, unitUsed));
        }
          
        /// <summary>
        /// Builds a list for a single budget service, so no project or position range is passed.
        /// The result is still a list, because the fetch can return total rows and period rows
        /// along with the service row.
        /// </summary>
        public static ServiceEntityList GetServiceById(Guid budgetId, Guid revisionId, Guid billingOfficeId, Guid budgetServicesId, String unitUsed)
        {

            return Csla.DataPortal.Fetch<ServiceEntityList>(new CriteriaGetServiceById(budgetId, revisionId, billingOfficeId, budgetServicesId, unitUsed));
        }  

        /// <summary>
        /// The new child is made with CreateChild, so it is marked as a child of this list.
        /// List-changed notifications are switched off while it is added and switched back on
        /// afterwards, and the same instance is returned so the caller can fill it in.
        /// </summary>
        public ServiceEntity NewItem(Guid budgetId, Guid revisionId)
        {
            this.RaiseListChangedEvents = false;
            var newBudgetRole = Csla.DataPortal.CreateChild<ServiceEntity>(new ServiceEntity.CriteriaCreateServiceEntity(budgetId,revisionId));
            this.Add(newBudgetRole);
            this.RaiseListChangedEvents = true;
            return newBudgetRole;
        }

        /// <summary>
        /// Makes an empty list in memory without calling the data portal or the database.
        /// </summary>
        internal static ServiceEntityList NewList()
        {
            return new ServiceEntityList();
        }

        /// <summary>
        /// Linear scan that returns the first item whose BudgetServiceId matches, so a duplicate id
        /// yields only the earlier item. It returns null when nothing matches, including on an
        /// empty list.
        /// </summary>
        public ServiceEntity FindBudgetService(Guid id)
        {
            foreach (ServiceEntity service in this)
                if (service.BudgetServiceId.Equals(id))
                    return service;
            return null;
        }

        /// <summary>
        /// Returns null both when no service matches and when the matching service never received a
        /// period list. Callers cannot tell these two cases apart.
        /// </summary>
        public ServiceFiscalPeriodEntityList FindServicePeriodsList(Guid budgetServiceId)
        {
            foreach (ServiceEntity service in this)
                if (service.BudgetServiceId.Equals(budgetServiceId))
                    return service.FiscalPeriods;
            return null;
        }

        #endregion

      #region Data Access

        /// <summary>
        /// Runs for GetServices, because the data portal picks the overload whose parameter is
        /// CriteriaGetServiceEntity.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetServiceEntity criteria)
        {

            SqlDatabase db = CPUtilities.CreateDatabase();
            // The procedure name is passed through ParseQueryForTempDb with the logged-in user's
            // id and the budget id before the command is built. GlobalContext["LoggedInUser"] must
            // hold a Guid string: new Guid throws if the text is not a Guid, and ToString fails if
            // the entry is missing.
            using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db, "[~BGT_LoadServices]".ParseQueryForTempDb(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), criteria.BudgetId, true)))
            {
                db.AddInParameter(dbCommand, "@BudgetId", DbType.Guid, criteria.BudgetId);
                db.AddInParameter(dbCommand, "@ProjectId", DbType.Guid, criteria.ProjectId);
                db.AddInParameter(dbCommand, "@RevisionId", DbType.Guid, criteria.RevisionId);
                db.AddInParameter(dbCommand, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId);
                // The resource sent to the procedure is the logged-in user again, not a value
                // taken from the criteria.
                db.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(dbCommand, "@StartPosition", DbType.Int32, criteria.StartPosition);
                db.AddInParameter(dbCommand, "@EndPosition", DbType.Int32, criteria.EndPosition);
                db.AddInParameter(dbCommand, "@bProjectTotal", DbType.Boolean, criteria.Totals);
                db.AddInParameter(dbCommand, "@UnitUsed", DbType.String, criteria.UnitUsed);
                using (CPSafeDataReader dataReader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    // Notifications stay off for the whole bulk load so that bound controls are
                    // not told about each row.
                    RaiseListChangedEvents = false;
                    ServiceEntity serv = null;
                    Guid bId = Guid.Empty;

                    // Rows with Type -1 or 1 become ServiceEntity items. Every other Type is read
                    // as a fiscal period of the service named in its BudgetServicesId column.
                    while (dataReader.Read())
                    {
                        //Add Billing Rate totals and services one by one..
                        if (dataReader.GetInt16("Type") == -1 || dataReader.GetInt16("Type") == 1)
                            Add(ServiceEntity.GetItem(dataReader));
                        else
                        {
                            // The service that was last looked up is cached, and FindBudgetService
                            // runs only when BudgetServicesId changes. For period rows A, A, B the
                            // lookup runs twice, for A and then for B. The first period row always
                            // triggers a lookup because serv starts out null.
                            if(serv == null || !bId.Equals(dataReader.GetGuid("BudgetServicesId")))
                            {
                                bId = dataReader.GetGuid("BudgetServicesId");
                                // The service must already have been added by an earlier row. If
                                // it has not, serv is null and the next line throws
                                // NullReferenceException.
                                serv = this.FindBudgetService(bId);
                                // The period list is created on first use, so a service with no
                                // period rows keeps whatever FiscalPeriods it had from GetItem.
                                if (serv.FiscalPeriods == null)
                                    serv.FiscalPeriods = ServiceFiscalPeriodEntityList.NewList();
                            }

                            // Notifications of the child list are turned off only around each
                            // single Add and turned on again straight after.
                            serv.FiscalPeriods.RaiseListChangedEvents = false;
                            serv.FiscalPeriods.Add(ServiceFiscalPeriodEntity.GetItem(dataReader));
                            serv.FiscalPeriods.RaiseListChangedEvents = true;
                        }
                    }

                    // Notifications are turned back on only when the reader finishes normally,
                    // because an exception in the loop skips this line.
                    RaiseListChangedEvents = true;
                }
                
            }

        }



        /// <summary>
        /// Runs for GetServiceById. The procedure, its parameters and the row grouping follow the
        /// same pattern as the other fetch.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetServiceById criteria)
        {

            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db, "[~BGT_LoadServiceById]".ParseQueryForTempDb(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), criteria.BudgetId, true)))
            {
                db.AddInParameter(dbCommand, "@BudgetId", DbType.Guid, criteria.BudgetId);
                db.AddInParameter(dbCommand, "@RevisionId", DbType.Guid, criteria.RevisionId);
                db.AddInParameter(dbCommand, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId);
                db.AddInParameter(dbCommand, "@BudgetServicesId", DbType.Guid, criteria.BudgetServicesId);
                db.AddInParameter(dbCommand, "@UnitUsed", DbType.String, criteria.UnitUsed);
                using (CPSafeDataReader dataReader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    RaiseListChangedEvents = false;
                    ServiceEntity serv = null;
                    Guid bId = Guid.Empty;

                    // Unlike the other fetch, Type is read here as a string and compared with "-1"
                    // and "1". Any other text, including a differently formatted number, is
                    // treated as a period row.
                    while (dataReader.Read())
                    {
                        //Add Billing Rate totals and services one by one..
                        if (dataReader.GetString("Type") == "-1" || dataReader.GetString("Type") == "1")
                            this.Add(ServiceEntity.GetItem(dataReader));
                        else
                        {
                            if (serv == null || !bId.Equals(dataReader.GetGuid("BudgetServicesId")))
                            {
                                bId = dataReader.GetGuid("BudgetServicesId");
                                serv = this.FindBudgetService(bId);
                                if (serv.FiscalPeriods == null)
                                    serv.FiscalPeriods = ServiceFiscalPeriodEntityList.NewList();
                            }

                            serv.FiscalPeriods.RaiseListChangedEvents = false;
                            serv.FiscalPeriods.Add(ServiceFiscalPeriodEntity.GetItem(dataReader));
                            serv.FiscalPeriods.RaiseListChangedEvents = true;
                        }
                    }

                    RaiseListChangedEvents = true;
                }

            }

        }

        #region Children Update Funct

        /// <summary>
        /// The list runs no SQL of its own when saved; Child_Update passes the save on to the child
        /// items.
        /// </summary>
        protected override void DataPortal_Update()
        {
            Child_Update();
        }
        #endregion 
     #endregion

      
        #region Critera

        /// <summary>
        /// The fields are CSLA managed properties, so they travel with the criteria through the
        /// data portal. They are set with LoadProperty, which skips rule checks.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetServiceEntity : CPCriteriaBase<CriteriaGetServiceEntity>
        {
            internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);
            internal Guid BudgetId
            {
                get
                {
                    return ReadProperty(BudgetIdProperty);
                }
                set
                {
                    LoadProperty(BudgetIdProperty, value);
                }
            }
            internal static PropertyInfo<Guid> RevisionIdProperty = RegisterProperty<Guid>(c => c.RevisionId);
            internal Guid RevisionId
            {
                get
                {
                    return ReadProperty(RevisionIdProperty);
                }
                set
                {
                    LoadProperty(RevisionIdProperty, value);
                }
            }
            internal static PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            internal Guid ProjectId
            {
                get
                {
                    return ReadProperty(ProjectIdProperty);
                }
                set
                {
                    LoadProperty(ProjectIdProperty, value);
                }
            }
            internal static PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
            internal Guid BillingOfficeId
            {
                get
                {
                    return ReadProperty(BillingOfficeIdProperty);
                }
                set
                {
                    LoadProperty(BillingOfficeIdProperty, value);
                }
            }
            internal static PropertyInfo<Int32> StartPositionProperty = RegisterProperty<Int32>(c => c.StartPosition);
            internal Int32 StartPosition
            {
                get
                {
                    return ReadProperty(StartPositionProperty);
                }
                set
                {
                    LoadProperty(StartPositionProperty, value);
                }
            }
            internal static PropertyInfo<Int32> EndPositionProperty = RegisterProperty<Int32>(c => c.EndPosition);
            internal Int32 EndPosition
            {
                get
                {
                    return ReadProperty(EndPositionProperty);
                }
                set
                {
                    LoadProperty(EndPositionProperty, value);
                }
            }
            internal static PropertyInfo<Boolean> TotalsProperty = RegisterProperty<Boolean>(c => c.Totals);
            internal Boolean Totals
            {
                get
                {
                    return ReadProperty(TotalsProperty);
                }
                set
                {
                    LoadProperty(TotalsProperty, value);
                }
            }
            internal static PropertyInfo<String> UnitUsedProperty = RegisterProperty<String>(c => c.UnitUsed);
            internal String UnitUsed
            {
                get
                {
                    return ReadProperty(UnitUsedProperty);
                }
                set
                {
                    LoadProperty(UnitUsedProperty, value);
                }
            }

            internal CriteriaGetServiceEntity() { /* Required for MobileFormatter */ }

            /// <summary>
            /// The positions are stored unchanged. The factory's Int16 values fit in Int32 without
            /// loss.
            /// </summary>
            internal CriteriaGetServiceEntity(Guid budgetId, Guid projectId, Guid revisionId, Guid billingOfficeId, Int32 iStart, Int32 iEnd, Boolean bTotals, String unitUsed)
            {
                BudgetId = budgetId;
                ProjectId = projectId;
                RevisionId = revisionId;
                BillingOfficeId = billingOfficeId;
                StartPosition = iStart;
                EndPosition = iEnd;
                Totals = bTotals;
                UnitUsed = unitUsed;
            }
        }


        /// <summary>
        /// Carries the keys of one budget service. There is no project id and no position range,
        /// because the by-id procedure does not take them.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetServiceById : CPCriteriaBase<CriteriaGetServiceById>
        {
            internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);
            internal Guid BudgetId
            {
                get
                {
                    return ReadProperty(BudgetIdProperty);
                }
                set
                {
                    LoadProperty(BudgetIdProperty, value);
                }
            }
            internal static PropertyInfo<Guid> RevisionIdProperty = RegisterProperty<Guid>(c => c.RevisionId);
            internal Guid RevisionId
            {
                get
                {
                    return ReadProperty(RevisionIdProperty);
                }
                set
                {
                    LoadProperty(RevisionIdProperty, value);
                }
            }
            internal static PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
            internal Guid BillingOfficeId
            {
                get
                {
                    return ReadProperty(BillingOfficeIdProperty);
                }
                set
                {
                    LoadProperty(BillingOfficeIdProperty, value);
                }
            }
            internal static PropertyInfo<Guid> BudgetServicesIdProperty = RegisterProperty<Guid>(c => c.BudgetServicesId);
            internal Guid BudgetServicesId
            {
                get
                {
                    return ReadProperty(BudgetServicesIdProperty);
                }
                set
                {
                    LoadProperty(BudgetServicesIdProperty, value);
                }
            }

            internal static PropertyInfo<String> UnitUsedProperty = RegisterProperty<String>(c => c.UnitUsed);
            internal String UnitUsed
            {
                get
                {
                    return ReadProperty(UnitUsedProperty);
                }
                set
                {
                    LoadProperty(UnitUsedProperty, value);
                }
            }

            internal CriteriaGetServiceById() { /* Required for MobileFormatter */ }

            internal CriteriaGetServiceById(Guid budgetId, Guid revisionId, Guid billingOfficeId, Guid budgetServicesId, String unitUsed)
            { 
                BudgetId = budgetId;
                RevisionId = revisionId;
                BillingOfficeId = billingOfficeId;
                BudgetServicesId = budgetServicesId;
                UnitUsed = unitUsed;
            }
        }

        #endregion

    }

 public static class ServiceEntityListUtility
    {
        /// <summary>
        /// Only the broken rules of the first item that has any are turned into a message, and
        /// later items are not looked at. An empty string comes back when the list is null, empty,
        /// or has no broken rules. Because this is an extension method, it can be called on a null
        /// reference.
        /// </summary>
        public static string RenderBrokenRulesMessages(this ServiceEntityList entityRef)
        {
            if (entityRef != null)
            {
                foreach (var entity in entityRef)
                {
                    var brokenRules = entity.GetAllBrokenRules();
                    if (brokenRules.Count > 0)
                    {
                        return Albezo.CommonServices.BO.Rules.CPBusinessRule.GetBrokenRulesMessage(brokenRules);
                    }
                }
            }
            return string.Empty;
        }
    }

}
