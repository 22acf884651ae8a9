/*
 * Builds a read-only list of billing role rates for one engagement, keyed by billing office rate
 * id. GetList packs its six arguments into a criteria object, and the data portal passes that
 * object to DataPortal_Fetch. The fetch first reads the engagement row to obtain its billing
 * office and billing currency, and throws RecordNotFoundException if the id matches no row. It
 * then calls the GetBillingRate stored procedure with those two values plus the caller's billing
 * type, effective date, cost center and discount. Each row the procedure returns becomes one
 * Result item, and the list is writable only while the fetch is filling it.
 */
using System;
using System.Linq;
using System.Text;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.CommonServices.Shared.NameValueLists
{
  /// <summary>
  /// Represents a list of standard billing role rates for an engagement.
  /// </summary>
  [Serializable]
  public class EngagementPopulateStandardRateNameValueList : CPNameValueListBase<Guid, EngagementPopulateStandardRateNameValueList.Result>
  {
    /// <summary>
    /// Gets a list of <see cref="EngagementPopulateStandardRateNameValueList"/>.
    /// </summary>
    public static EngagementPopulateStandardRateNameValueList GetList(Guid engagementId, Csla.SmartDate effectiveDate, decimal discount, string comments, string billingType, Guid costCenterId)
    {
      // All six arguments travel in the criteria object, which lets the data portal route the call
      // to the matching DataPortal_Fetch overload.
      return Csla.DataPortal.Fetch<EngagementPopulateStandardRateNameValueList>(new EngagementPopulateStandardRateNameValueList.CriteriaPopulateBillingRate(engagementId, effectiveDate, discount, comments, billingType, costCenterId));
    }

    /// <summary>
    /// Called by the Csla's DataPortal to process data retrieval operations.
    /// </summary>
    protected void DataPortal_Fetch(CriteriaPopulateBillingRate criteria)
    {
      //When loading this list, avoid populating the bound list view at the same time to get
      //a better performance. Suppress the list view from populating its data till the load
      //is completed and this list has turned read-only. Then re-enable the list to populate
      //its data (and hence bound data has now a read-only list source).
      RaiseListChangedEvents = false;
      // The list is writable only for the duration of the load, and is set back to read-only at
      // the end.
      IsReadOnly = false;


      // These two locals have no initial value. Both are assigned when the engagement row is
      // found, and the throw in the else branch means later code can never read them unassigned.
      Guid customerId;
      Guid billingOfficeId;
      // These defaults are replaced by values from the engagement row. A missing row throws before
      // the rate query runs.
      String billingType = "";
      String billingCurrency = "";
      bool overTime = false;
      decimal OverTimePercentage = 0;

      //Retrieve the Engagement information, required to retrieve Billing Role Rate
      SqlDatabase sqlDatabase = CPUtilities.CreateDatabase();
      StringBuilder sb = new StringBuilder();
      sb.Append("SELECT e.CustomerId, e.billingOfficeId, e.BillingType, e.BillingCurrency,");
      sb.Append("       e.EngagementId, e.OverTime, e.OverTimePercentage ");
      // WITH (NOLOCK) reads the engagement row without taking shared locks.
      sb.Append("From Engagement e WITH (NOLOCK) Where EngagementId=@EngagementId ");
      using (System.Data.Common.DbCommand dbCommand = CPUtilities.GetSqlStringCommand(sqlDatabase, sb.ToString()))
      {
        // Binds the engagement id. The rate query further down uses values read by this query.
        sqlDatabase.AddInParameter(dbCommand, "@EngagementId", System.Data.DbType.Guid, criteria.EngagementId);
        using (CPSafeDataReader rdr = new CPSafeDataReader(sqlDatabase.ExecuteReader(dbCommand)))
        {
          // Only the first row is read. If the id matches no row, RecordNotFoundException ends the
          // fetch before the stored procedure is called.
          if (rdr.Read())
          {
            customerId = rdr.GetGuid("CustomerId");
            billingOfficeId = rdr.GetGuid("billingOfficeId");
            billingType = rdr.GetString("BillingType");
            billingCurrency = rdr.GetString("BillingCurrency");
            overTime = rdr.GetBoolean("OverTime");
            OverTimePercentage = rdr.GetDecimal("OverTimePercentage");
          }
          else
            throw new RecordNotFoundException();
        }
      }

      //Retrieve the Billing Role Rate
      using (System.Data.Common.DbCommand dbCommand = CPUtilities.GetStoredProcCommand(sqlDatabase, "GetBillingRate"))
      {
        // The billing office and billing currency come from the engagement row. The billing type,
        // effective date, cost center and discount come from the caller's criteria.
        sqlDatabase.AddInParameter(dbCommand, "@BillingOfficeId", System.Data.DbType.Guid, billingOfficeId);
        sqlDatabase.AddInParameter(dbCommand, "@billingType", System.Data.DbType.String, criteria.BillingType);
        sqlDatabase.AddInParameter(dbCommand, "@BillingCurrency", System.Data.DbType.String, billingCurrency);
        sqlDatabase.AddInParameter(dbCommand, "@EffectiveDate", System.Data.DbType.DateTime, criteria.EffectiveDate);
        sqlDatabase.AddInParameter(dbCommand, "@CostCenterId", System.Data.DbType.Guid, criteria.CostCenterId);
        sqlDatabase.AddInParameter(dbCommand, "@Discount", System.Data.DbType.Decimal, criteria.Discount);
        // An output parameter of size 1. Its value is set by the procedure and becomes available
        // on the command once the reader is closed.
        sqlDatabase.AddOutParameter(dbCommand, "@IsOverFlow", System.Data.DbType.Boolean, 1);

        //Current Rate

        using (CPSafeDataReader rdr = new CPSafeDataReader(sqlDatabase.ExecuteReader(dbCommand)))
        {
          // Each row of the procedure's result set becomes one item keyed by its
          // billingOfficeRateId. A procedure that returns no rows leaves the list empty.
          while (rdr.Read())
          {
            // The reader returns effectiveDate as a DateTime, and it is passed into the
            // constructor's SmartDate parameter.
            Add(new Csla.NameValueListBase<Guid, Result>.NameValuePair(rdr.GetGuid("billingOfficeRateId"), new Result(
              rdr.GetString("billingRoleDescription"),
              rdr.GetString("currencyDescription"),
              rdr.GetGuid("billingRoleId"),
              rdr.GetString("billingCurrency"),
              rdr.GetDecimal("rate"),
              rdr.GetDecimal("cost"),
              rdr.GetDateTime("effectiveDate"),
              rdr.GetGuid("billingOfficeRateId"))));
          }
        }
      }

      // Locks the list before list-changed events resume, so bound views receive a read-only
      // source.
      IsReadOnly = true;
      RaiseListChangedEvents = true;
    }


    #region ' ========================== Public Interface ==========================  '

    #region ' ~~~~~~~~~~~~~~~~~~~~~~ Inner Class : CriteriaPopulateBillingRate ~~~~~~~~~~~~~~~~~~~~~~  '

    /// <summary>
    /// Carries the six GetList arguments to the data portal. Being serializable lets it be sent to
    /// a remote data portal.
    /// </summary>
    [Serializable]
    protected internal class CriteriaPopulateBillingRate : CPCriteriaBase<CriteriaPopulateBillingRate>
    {

      /// <summary>
      /// Registered CSLA property that backs EngagementId. ReadProperty and LoadProperty access the
      /// value without authorization checks.
      /// </summary>
      public static readonly Csla.PropertyInfo<System.Guid> EngagementIdProperty = RegisterProperty<System.Guid>(c => c.EngagementId);
      internal Guid EngagementId
      {
        get
        {
          return ReadProperty(EngagementIdProperty);
        }
        set
        {
          LoadProperty(EngagementIdProperty, value);
        }
      }

      /// <summary>
      /// Held as a SmartDate, which can represent an empty date as well as a real one.
      /// </summary>
      public static readonly Csla.PropertyInfo<Csla.SmartDate> EffectiveDateProperty = RegisterProperty<Csla.SmartDate>(c => c.EffectiveDate);
      internal Csla.SmartDate EffectiveDate
      {
        get
        {
          return ReadProperty(EffectiveDateProperty);
        }
        set
        {
          LoadProperty(EffectiveDateProperty, value);
        }
      }

      public static readonly Csla.PropertyInfo<decimal> DiscountProperty = RegisterProperty<decimal>(c => c.Discount);
      internal decimal Discount
      {
        get
        {
          return ReadProperty(DiscountProperty);
        }
        set
        {
          LoadProperty(DiscountProperty, value);
        }
      }

      public static readonly Csla.PropertyInfo<string> CommentsProperty = RegisterProperty<string>(c => c.Comments);
      internal string Comments
      {
        get
        {
          return ReadProperty(CommentsProperty);
        }
        set
        {
          LoadProperty(CommentsProperty, value);
        }
      }

      public static readonly Csla.PropertyInfo<String> BillingTypeProperty = RegisterProperty<string>(c => c.BillingType);
      internal string BillingType
      {
        get
        {
          return ReadProperty(BillingTypeProperty);
        }
        set
        {
          LoadProperty(BillingTypeProperty, value);
        }
      }
      public static readonly Csla.PropertyInfo<System.Guid> CostCenterIdProperty = RegisterProperty<System.Guid>(c => c.CostCenterId);
      internal System.Guid CostCenterId
      {
        get
        {
          return ReadProperty(CostCenterIdProperty);
        }
        set
        {
          LoadProperty(CostCenterIdProperty, value);
        }
      }

      internal CriteriaPopulateBillingRate()
      {

      }

      /// <summary>
      /// Copies each argument into its registered property through the internal setters.
      /// </summary>
      internal CriteriaPopulateBillingRate(Guid engagementId, Csla.SmartDate effectiveDate, decimal discount, string comments, string billingType, System.Guid costCenterId)
      {
        EngagementId = engagementId;
        EffectiveDate = effectiveDate;
        Discount = discount;
        Comments = comments;
        BillingType = billingType;
        CostCenterId = costCenterId;
      }

    }

    #endregion ' ~~~~~~~~~~~~~~~~~~~~~~ End : CriteriaPopulateBillingRate ~~~~~~~~~~~~~~~~~~~~~~  '


    #region ' ~~~~~~~~~~~~~~~~~~~~~~ Inner Class : Result ~~~~~~~~~~~~~~~~~~~~~~  '


    /// <summary>
    /// One rate row as returned by GetBillingRate. All its properties are set in the constructor
    /// and are read-only afterwards.
    /// </summary>
    [Serializable]
    public class Result : CPReadOnlyBase<Result>
    {

      #region ' ........................... Constructors .........................  '


      public Result()
      {
      }


      /// <summary>
      /// Parameter order differs from property order. The fetch passes role description, currency
      /// description, role id, currency, rate, cost, date, and then the rate id.
      /// </summary>
      public Result(String billingRoleDescription, String currencyDescription, Guid billingRoleId, String billingCurrency, decimal rate, decimal cost, Csla.SmartDate effectiveDate, Guid billingOfficeRateId)
      {
        this.BillingOfficeRateId = billingOfficeRateId;
        this.CurrencyDescription = currencyDescription;
        this.BillingRoleId = billingRoleId;
        this.BillingRoleDescription = billingRoleDescription;
        this.BillingCurrency = billingCurrency;
        this.Rate = rate;
        this.Cost = cost;
        this.EffectiveDate = effectiveDate;
        this.BillingOfficeRateId = billingOfficeRateId;
      }

      #endregion ' ........................... End : Constructors .........................  '

      #region ' ----------------------------~ Properties ~--------------------------------  '



      /// <summary>
      /// Holds the same id that the fetch uses as the key of the list item.
      /// </summary>
      public static readonly Csla.PropertyInfo<Guid> BillingOfficeRateIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeRateId);
      public Guid BillingOfficeRateId
      {
        get { return GetProperty(BillingOfficeRateIdProperty); }
        private set { LoadProperty(BillingOfficeRateIdProperty, value); }
      }

      public static readonly Csla.PropertyInfo<String> CurrencyDescriptionProperty = RegisterProperty<String>(c => c.CurrencyDescription);
      public String CurrencyDescription
      {
        get { return GetProperty(CurrencyDescriptionProperty); }
        private set { LoadProperty(CurrencyDescriptionProperty, value); }
      }


      public static readonly Csla.PropertyInfo<Guid> BillingRoleIdProperty = RegisterProperty<Guid>(c => c.BillingRoleId);
      public Guid BillingRoleId
      {
        get { return GetProperty(BillingRoleIdProperty); }
        private set { LoadProperty(BillingRoleIdProperty, value); }
      }

      public static readonly Csla.PropertyInfo<String> BillingCurrencyProperty = RegisterProperty<String>(c => c.BillingCurrency);
      public String BillingCurrency
      {
        get { return GetProperty(BillingCurrencyProperty); }
        private set { LoadProperty(BillingCurrencyProperty, value); }
      }

      public static readonly Csla.PropertyInfo<String> BillingRoleDescriptionProperty = RegisterProperty<String>(c => c.BillingRoleDescription);
      public String BillingRoleDescription
      {
        get { return GetProperty(BillingRoleDescriptionProperty); }
        private set { LoadProperty(BillingRoleDescriptionProperty, value); }
      }

      /// <summary>
      /// Rate and Cost hold the decimal values from the procedure's row, with no rounding applied
      /// here.
      /// </summary>
      public static readonly Csla.PropertyInfo<decimal> RateProperty = RegisterProperty<decimal>(c => c.Rate);
      public decimal Rate
      {
        get { return GetProperty(RateProperty); }
        private set { LoadProperty(RateProperty, value); }
      }

      public static readonly Csla.PropertyInfo<decimal> CostProperty = RegisterProperty<decimal>(c => c.Cost);
      public decimal Cost
      {
        get { return GetProperty(CostProperty); }
        private set { LoadProperty(CostProperty, value); }
      }

      /// <summary>
      /// Holds the rate's effective date from the procedure's row, as a SmartDate.
      /// </summary>
      public static readonly Csla.PropertyInfo<Csla.SmartDate> EffectiveDateProperty = RegisterProperty<Csla.SmartDate>(c => c.EffectiveDate);
      public Csla.SmartDate EffectiveDate
      {
        get { return GetProperty(EffectiveDateProperty); }
        private set { LoadProperty(EffectiveDateProperty, value); }
      }

      #endregion ' ----------------------------~ End : Properties ~--------------------------------  '

    }

    #endregion ' ~~~~~~~~~~~~~~~~~~~~~~ End : Inner Class : Result ~~~~~~~~~~~~~~~~~~~~~~  '



    #endregion ' ======================== End : Public Interface =======================  '
  }
}
