/*
 * Looks up the billing office and billing type recorded on one opportunity and exposes them as a
 * read-only name/value list keyed by Guid. GetList wraps the opportunity id in a serializable
 * criteria object and passes it to the CSLA data portal. The data portal creates the list and runs
 * the DataPortal_Fetch overload whose parameter type matches that criteria. The fetch runs one
 * parameterized SQL query, builds a Result from each row and adds it under the opportunity's
 * BillingOfficeId. The list is unlocked only while rows are added.
 */
using System;
using System.Data;
using Csla;
using Albezo.CommonServices.BO;

namespace Albezo.CommonServices.Shared.NameValueLists
{
  /// <summary>
  /// Billing office and billing type information of an opportunity
  /// </summary>
  [Serializable]
  public class BillingOfficeBillingTypeInfoNameValueList : CPNameValueListBase<System.Guid, BillingOfficeBillingTypeInfoNameValueList.Result>
  {
    #region Factory Methods
    /// <summary>
    /// Returns billing office info for an opportunity 
    /// </summary>
    /// <returns>A BillingOfficeBillingTypeInfoNameValueList</returns>
    public static BillingOfficeBillingTypeInfoNameValueList GetList(System.Guid OpportunityId)
    {
      // The criteria type, not a method name, selects which DataPortal_Fetch overload runs; an
      // opportunity id with no matching row yields an empty list rather than null.
      return Csla.DataPortal.Fetch<BillingOfficeBillingTypeInfoNameValueList>(new CriteriaBillingOfficeBillingTypeInfo(OpportunityId));
    }

    #endregion

    #region Data Access Portal

    /// <summary>
    /// Loads a BillingOfficeBillingTypeInfoNameValueList collection.
    /// </summary>
    protected void DataPortal_Fetch(CriteriaBillingOfficeBillingTypeInfo criteria)
    {
      // The base list refuses Add while IsReadOnly is true, so it is unlocked for loading; change
      // notifications are switched off so bound consumers do not see one event per added row.
      this.RaiseListChangedEvents = false;
      this.IsReadOnly = false;

      Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase database = CPUtilities.CreateDatabase();
      System.Text.StringBuilder query = new System.Text.StringBuilder();
      // BillingOfficeId and FPBillingOfficeId are separate Opportunity columns: the first becomes
      // the list key, while the second is carried in the Result and is also the column the join to
      // BillingOffice uses.
      query.Append("SELECT  ISNULL(o.BillingOfficeId,'{00000000-0000-0000-0000-000000000000}') BillingOfficeId, o.FPBillingOfficeId, ");
      query.Append("ISNULL(bo.Description, '') as BillingOfficeName, o.BillingType, bo.CostRateToUse ");
      query.Append("FROM Opportunity o with(nolock) ");
      // A left outer join keeps the opportunity row when FPBillingOfficeId has no BillingOffice
      // match; the office name then comes back as an empty string through ISNULL.
      query.Append("left outer join BillingOffice bo with(nolock) on bo.BillingOfficeId=o.FPBillingOfficeId ");
      query.Append("WHERE  o.OpportunityId=@OpportunityId ");

      using (System.Data.Common.DbCommand cmd = CPUtilities.GetSqlStringCommand(database, query.ToString()))
      {
        // The opportunity id is bound as a typed Guid parameter, not concatenated into the SQL
        // text.
        database.AddInParameter(cmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);

        using (var reader = new Albezo.CommonServices.BO.Data.CPSafeDataReader(database.ExecuteReader(cmd)))
        {
          while (reader.Read())
          {
            // Columns are read by their alias names, so renaming an alias in the SELECT means
            // changing it here too; the office description travels in the constructor's second
            // argument.
            var item = new Result(
              reader.GetGuid("FPBillingOfficeId"),
              reader.GetString("BillingOfficeName"),
              reader.GetString("BillingType"),
              reader.GetBoolean("CostRateToUse")
              );
            // Each row read adds one pair, so the number of pairs equals the number of Opportunity
            // rows matching the id.
            this.Add(new NameValuePair(reader.GetGuid("BillingOfficeId"), item));
          }
        }
      }

      // The list is relocked before events are re-enabled, which restores the read-only state
      // callers receive.
      this.IsReadOnly = true;
      this.RaiseListChangedEvents = true;
    }
    #endregion

    #region Constructors
    /// <summary>
    /// The data portal creates the list through a parameterless constructor before calling
    /// DataPortal_Fetch.
    /// </summary>
    public BillingOfficeBillingTypeInfoNameValueList() { }
    #endregion

    #region Nested Types

    #region CriteriaBillingOfficeBillingTypeInfo
    /// <summary>
    /// Carries the opportunity id through the data portal; being serializable lets it cross to a
    /// remote data portal, and its type routes Fetch to the matching overload.
    /// </summary>
    [Serializable]
    protected internal class CriteriaBillingOfficeBillingTypeInfo : CPCriteriaBase<CriteriaBillingOfficeBillingTypeInfo>
    {
      internal static PropertyInfo<System.Guid> OpportunityIdProperty = RegisterProperty<System.Guid>(c => c.OpportunityId);
      internal System.Guid OpportunityId
      {
        get { return ReadProperty(OpportunityIdProperty); }
        set { LoadProperty(OpportunityIdProperty, value); }
      }

      #region Constructors
      internal CriteriaBillingOfficeBillingTypeInfo() { }
      /// <summary>
      /// The setter uses LoadProperty, so storing the id runs no authorization or business rules.
      /// </summary>
      internal CriteriaBillingOfficeBillingTypeInfo(System.Guid OpportunityId)
      {
        this.OpportunityId = OpportunityId;
      }
      #endregion
    }
    #endregion

    #region Result
    /// <summary>
    /// Holds one row's values; four properties are filled through LoadProperty in the four-argument
    /// constructor, and the getters read them back through ReadProperty, or GetProperty, which also
    /// applies CSLA read authorization.
    /// </summary>
    [Serializable]
    public class Result : CPReadOnlyBase<Result>
    {
      public static readonly PropertyInfo<string> KeyFieldProperty = RegisterProperty<string>(c => c.KeyField);
      public string KeyField
      {
        get { return GetProperty(KeyFieldProperty); }
        private set { LoadProperty(KeyFieldProperty, value); }
      }

      public static readonly PropertyInfo<string> ValueFieldProperty = RegisterProperty<string>(c => c.ValueField);
      public string ValueField
      {
        get { return GetProperty(ValueFieldProperty); }
        private set { LoadProperty(ValueFieldProperty, value); }
      }

      public static readonly PropertyInfo<System.String> BillingTypeProperty = RegisterProperty<System.String>(c => c.BillingType);
      public System.String BillingType
      {
        get { return ReadProperty(BillingTypeProperty); }
        set { LoadProperty(BillingTypeProperty, value); }
      }

      public static readonly PropertyInfo<System.Boolean> CostRateToUseProperty = RegisterProperty<System.Boolean>(c => c.CostRateToUse);
      public System.Boolean CostRateToUse
      {
        get { return ReadProperty(CostRateToUseProperty); }
        set { LoadProperty(CostRateToUseProperty, value); }
      }
      public static readonly PropertyInfo<System.Guid> FPBillingOfficeIdProperty = RegisterProperty<System.Guid>(c => c.FPBillingOfficeId);
      public System.Guid FPBillingOfficeId
      {
        get { return ReadProperty(FPBillingOfficeIdProperty); }
        set { LoadProperty(FPBillingOfficeIdProperty, value); }
      }

      public static readonly PropertyInfo<System.String> FiscalPeriodNameProperty = RegisterProperty<System.String>(c => c.FiscalPeriodName);
      public System.String FiscalPeriodName
      {
        get { return GetProperty(FiscalPeriodNameProperty); }
        private set { LoadProperty(FiscalPeriodNameProperty, value); }
      }

      #region Constructors
      public Result() { }

      public Result(System.Guid FPBillingOfficeId, System.String FiscalPeriodName, System.String BillingType, System.Boolean CostRateToUse)
      {
        this.FPBillingOfficeId = FPBillingOfficeId;
        this.FiscalPeriodName = FiscalPeriodName;
        this.BillingType = BillingType;
        this.CostRateToUse = CostRateToUse;
      }
      #endregion
    }
    #endregion

    #endregion
  }
}
