/*
 * Loads read-only lists of customers, keyed by customer id, through the CSLA data portal. GetList
 * runs the parameterless fetch, which returns each customer that is not deleted, has Qualified set
 * to '1' and allows engagements, sorted by name then alternate name, with its business address.
 * GetCustomerById wraps an engagement id in a criteria object, so the portal calls the criteria
 * overload of DataPortal_Fetch instead. That overload returns the customer that owns the
 * engagement, together with the engagement's name. Both fetches fill the shared Result type
 * through different constructors, so fields a query does not select keep their defaults. Each
 * fetch unlocks the list, adds rows, then locks it again.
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
  /// Represents a list of customers that allow engagements.
  /// </summary>
  [Serializable]
  public class EngagementCustomerNameValueList : CPNameValueListBase<Guid, EngagementCustomerNameValueList.Result>
  {
    /// <summary>
    /// Gets a list of <see cref="EngagementCustomerNameValueList"/>.
    /// </summary>
    public static EngagementCustomerNameValueList GetList()
    {
      // No criteria are passed, so the data portal creates an instance and calls the parameterless
      // DataPortal_Fetch.
      return Csla.DataPortal.Fetch<EngagementCustomerNameValueList>();
    }

    /// <summary>
    /// Looks up by engagement id. The returned list holds the customer that owns that engagement,
    /// or is empty if no non-deleted engagement with a non-deleted customer matches.
    /// </summary>
    public static EngagementCustomerNameValueList GetCustomerById(Guid engagementId)
    {
      // Passing a CriteriaGetCustomerById makes the data portal choose the DataPortal_Fetch
      // overload that takes that criteria type.
      return Csla.DataPortal.Fetch<EngagementCustomerNameValueList>(new EngagementCustomerNameValueList.CriteriaGetCustomerById(engagementId));
    }

    /// <summary>
    /// Called by the Csla's DataPortal to process data retrieval operations.
    /// </summary>
    protected void DataPortal_Fetch()
    {
      //When loading this list, avoid populating the bound list view at the same time to get
      //a better performance. Suppress the list view from populating its data till the load
      //is completed and this list has turned read-only. Then re-enable the list to populate
      //its data (and hence bound data has now a read-only list source).
      RaiseListChangedEvents = false;
      // Add only succeeds while the base list is writable. The list is locked again once the
      // reader has been drained.
      IsReadOnly = false;
      SqlDatabase sqlDatabase = CPUtilities.CreateDatabase();
      // 550 is only the starting capacity. The builder grows if the query text turns out longer.
      StringBuilder sb = new StringBuilder(550);

      sb.Append("SELECT   c.CustomerId, ");
      sb.Append("         c.Name, ");
      sb.Append("         c.AlternateName, ");
      sb.Append("         c.UserdefinedCustomerId, ");
      sb.Append("         c.Business1Address, ");
      sb.Append("         c.Business1Addressline2, ");
      sb.Append("         c.Business1Addressline3, ");
      sb.Append("         c.Business1City, ");
      sb.Append("         c.Business1Province, ");
      sb.Append("         c.Business1Postal, ");
      sb.Append("         c.Business1Country ");
      // NOLOCK reads without taking shared locks, so rows that other transactions are changing may
      // be read uncommitted.
      sb.Append("FROM     Customer c(NOLOCK) ");
      // The outer join keeps customers that have no matching account type. None of the AccountType
      // columns are selected.
      sb.Append("         LEFT OUTER JOIN AccountType a(NOLOCK) ");
      sb.Append("           ON c.Accounttype = a.Code ");
      // Deleted and AllowEngagement are bit columns compared with cast bit literals, while
      // Qualified is compared with the character '1'.
      sb.Append("WHERE    c.Deleted = CAST(0 AS BIT) ");
      sb.Append("         AND c.Qualified = '1' ");
      sb.Append("         AND c.AllowEngagement = CAST(1 AS BIT) ");
      // Rows are appended in the order they are read, so this ordering becomes the order of the
      // items in the list.
      sb.Append("ORDER BY c.Name, ");
      sb.Append("         c.AlternateName");


      // The using blocks dispose both the command and the reader, even if reading throws.
      using (System.Data.Common.DbCommand dbCommand = CPUtilities.GetSqlStringCommand(sqlDatabase, sb.ToString()))
      {
        using (CPSafeDataReader rdr = new CPSafeDataReader(sqlDatabase.ExecuteReader(dbCommand)))
        {
          while (rdr.Read())
          {
            // The customer id serves both as the pair's key and as a field inside the Result.
            // Business1Province is read as a Guid and the other address parts as strings, matching
            // the eleven-argument constructor.
            Add(new Csla.NameValueListBase<Guid, Result>.NameValuePair(rdr.GetGuid("CustomerId"), new Result(
              rdr.GetGuid("CustomerId"),
              rdr.GetString("Name"),
              rdr.GetString("AlternateName"),
              rdr.GetString("UserDefinedCustomerId"),
              rdr.GetString("Business1Address"),
              rdr.GetString("Business1AddressLine2"),
              rdr.GetString("Business1AddressLine3"),
              rdr.GetString("Business1City"),
              rdr.GetGuid("Business1Province"),
              rdr.GetString("Business1Postal"),
              rdr.GetString("Business1Country"))));
          }
        }
      }
      // Undoes the two settings made at the start of the fetch, in reverse order.
      IsReadOnly = true;
      RaiseListChangedEvents = true;
    }

    /// <summary>
    /// Handles CriteriaGetCustomerById. The inner join requires both the engagement and its
    /// customer to be non-deleted. If either is deleted, or the id matches nothing, the list stays
    /// empty and no exception is raised.
    /// </summary>
    protected void DataPortal_Fetch(CriteriaGetCustomerById criteria)
    {
      //When loading this list, avoid populating the bound list view at the same time to get
      //a better performance. Suppress the list view from populating its data till the load
      //is completed and this list has turned read-only. Then re-enable the list to populate
      //its data (and hence bound data has now a read-only list source).
      RaiseListChangedEvents = false;
      IsReadOnly = false;
      SqlDatabase sqlDatabase = CPUtilities.CreateDatabase();
      StringBuilder sb = new StringBuilder(350);
      // Columns are aliased to lower-case names, which the reader loop below reads back.
      sb.Append("SELECT c.CustomerId AS customerid, ");
      sb.Append("       c.Name AS customername, ");
      sb.Append("       e.Name AS engagementname ");
      // Unlike the parameterless fetch, this query uses no NOLOCK hints.
      sb.Append("FROM   Engagement e ");
      sb.Append("       INNER JOIN Customer c ");
      sb.Append("         ON c.CustomerId = e.CustomerId ");
      sb.Append("            AND c.Deleted = Cast(0 AS BIT) ");
      sb.Append("WHERE  e.Deleted = Cast(0 AS BIT) ");
      // The engagement id is bound as a parameter rather than concatenated into the SQL text.
      sb.Append("       AND e.Engagementid = @EngagementId");

      using (System.Data.Common.DbCommand dbCommand = CPUtilities.GetSqlStringCommand(sqlDatabase, sb.ToString()))
      {
        // The parameter must be added before ExecuteReader, so that the @EngagementId placeholder
        // has a value when the query runs.
        sqlDatabase.AddInParameter(dbCommand, "@EngagementId", System.Data.DbType.Guid, criteria.EngagementId);
        using (CPSafeDataReader rdr = new CPSafeDataReader(sqlDatabase.ExecuteReader(dbCommand)))
        {
          while (rdr.Read())
          {
            // Uses the three-argument Result constructor. AltName, UserDefinedCustomerId and the
            // address fields therefore stay unset on these items.
            Add(new Csla.NameValueListBase<Guid, Result>.NameValuePair(rdr.GetGuid("CustomerId"), new Result(
              rdr.GetGuid("customerid"),
              rdr.GetString("customername"),
              rdr.GetString("engagementname")
              )));
          }
        }
      }
      IsReadOnly = true;
      RaiseListChangedEvents = true;
    }



    #region ' ========================== Public Interface ==========================  '

    #region ' ~~~~~~~~~~~~~~~~~~~~~~ Inner Class : CrieteriaGetCustomerById ~~~~~~~~~~~~~~~~~~~~~~  '

    /// <summary>
    /// Carries the engagement id to the data portal. Being serializable lets it be sent to a remote
    /// data portal.
    /// </summary>
    [Serializable]
    protected internal class CriteriaGetCustomerById : CPCriteriaBase<CriteriaGetCustomerById>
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
      internal CriteriaGetCustomerById()
      {

      }
      internal CriteriaGetCustomerById(Guid engagementId)
      {
        EngagementId = engagementId;
      }

    }

    #endregion ' ~~~~~~~~~~~~~~~~~~~~~~ End : CrieteriaGetCustomerById ~~~~~~~~~~~~~~~~~~~~~~  '

    #region ' ~~~~~~~~~~~~~~~~~~~~~~ Inner Class : Result ~~~~~~~~~~~~~~~~~~~~~~  '


    /// <summary>
    /// A single list item. Which of its fields are filled depends on which fetch created it.
    /// </summary>
    [Serializable]
    public class Result : CPReadOnlyBase<Result>
    {

      #region ' ........................... Constructors .........................  '


      /// <summary>
      /// Leaves every property at its default value.
      /// </summary>
      public Result()
      {
      }


      /// <summary>
      /// Used by the full customer list. Parameter names match property names, so the assignments
      /// use this. to reach the properties. The AlternateName argument is stored in AltName.
      /// </summary>
      public Result(Guid CustomerId, string Name, string AlternateName, string UserDefinedCustomerId, string Business1Address, string Business1AddressLine2, string Business1AddressLine3, string Business1City, Guid Business1Province, string Business1Postal, string Business1Country)
      {
        this.CustomerId = CustomerId;
        this.Name = Name;
        this.AltName = AlternateName;
        this.UserDefinedCustomerId = UserDefinedCustomerId;
        this.Business1Address = Business1Address;
        this.Business1AddressLine2 = Business1AddressLine2;
        this.Business1AddressLine3 = Business1AddressLine3;
        this.Business1City = Business1City;
        this.Business1Province = Business1Province;
        this.Business1Postal = Business1Postal;
        this.Business1Country = Business1Country;
      }

      /// <summary>
      /// Used by the engagement lookup. Name receives the customer's name, and EngagementName is
      /// set only by this constructor.
      /// </summary>
      public Result(Guid CustomerId, string Name, string EngagementName)
      {
        this.CustomerId = CustomerId;
        this.Name = Name;
        this.EngagementName = EngagementName;
      }

      #endregion ' ........................... End : Constructors .........................  '

      #region ' ----------------------------~ Properties ~--------------------------------  '



      /// <summary>
      /// Each property pairs a registered PropertyInfo with a getter through GetProperty and a
      /// private setter through LoadProperty, so values are set only by the constructors.
      /// </summary>
      public static readonly Csla.PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
      public Guid CustomerId
      {
        get { return GetProperty(CustomerIdProperty); }
        private set { LoadProperty(CustomerIdProperty, value); }
      }

      public static readonly Csla.PropertyInfo<String> NameProperty = RegisterProperty<String>(c => c.Name);
      public String Name
      {
        get { return GetProperty(NameProperty); }
        private set { LoadProperty(NameProperty, value); }
      }

      public static readonly Csla.PropertyInfo<String> AltNameProperty = RegisterProperty<String>(c => c.AltName);
      public String AltName
      {
        get { return GetProperty(AltNameProperty); }
        private set { LoadProperty(AltNameProperty, value); }
      }

      public static readonly Csla.PropertyInfo<String> UserDefinedCustomerIdProperty = RegisterProperty<String>(c => c.UserDefinedCustomerId);
      public String UserDefinedCustomerId
      {
        get { return GetProperty(UserDefinedCustomerIdProperty); }
        private set { LoadProperty(UserDefinedCustomerIdProperty, value); }
      }

      public static readonly Csla.PropertyInfo<String> Business1AddressProperty = RegisterProperty<String>(c => c.Business1Address);
      public String Business1Address
      {
        get { return GetProperty(Business1AddressProperty); }
        private set { LoadProperty(Business1AddressProperty, value); }
      }

      public static readonly Csla.PropertyInfo<String> Business1AddressLine2Property = RegisterProperty<String>(c => c.Business1AddressLine2);
      public String Business1AddressLine2
      {
        get { return GetProperty(Business1AddressLine2Property); }
        private set { LoadProperty(Business1AddressLine2Property, value); }
      }

      public static readonly Csla.PropertyInfo<String> Business1AddressLine3Property = RegisterProperty<String>(c => c.Business1AddressLine3);
      public String Business1AddressLine3
      {
        get { return GetProperty(Business1AddressLine3Property); }
        private set { LoadProperty(Business1AddressLine3Property, value); }
      }

      public static readonly Csla.PropertyInfo<String> Business1CityProperty = RegisterProperty<String>(c => c.Business1City);
      public String Business1City
      {
        get { return GetProperty(Business1CityProperty); }
        private set { LoadProperty(Business1CityProperty, value); }
      }

      /// <summary>
      /// Province is held as a Guid, unlike the other address parts, which are strings.
      /// </summary>
      public static readonly Csla.PropertyInfo<Guid> Business1ProvinceProperty = RegisterProperty<Guid>(c => c.Business1Province);
      public Guid Business1Province
      {
        get { return GetProperty(Business1ProvinceProperty); }
        private set { LoadProperty(Business1ProvinceProperty, value); }
      }

      public static readonly Csla.PropertyInfo<String> Business1PostalProperty = RegisterProperty<String>(c => c.Business1Postal);
      public String Business1Postal
      {
        get { return GetProperty(Business1PostalProperty); }
        private set { LoadProperty(Business1PostalProperty, value); }
      }

      public static readonly Csla.PropertyInfo<String> Business1CountryProperty = RegisterProperty<String>(c => c.Business1Country);
      public String Business1Country
      {
        get { return GetProperty(Business1CountryProperty); }
        private set { LoadProperty(Business1CountryProperty, value); }
      }

      /// <summary>
      /// Filled only by the three-argument constructor. Items built for GetList leave it at its
      /// default.
      /// </summary>
      public static readonly Csla.PropertyInfo<String> EngagementNameProperty = RegisterProperty<String>(c => c.EngagementName);
      public String EngagementName
      {
        get { return GetProperty(EngagementNameProperty); }
        private set { LoadProperty(EngagementNameProperty, value); }
      }

      #endregion ' ----------------------------~ End : Properties ~--------------------------------  '

    }

    #endregion ' ~~~~~~~~~~~~~~~~~~~~~~ End : Inner Class : Result ~~~~~~~~~~~~~~~~~~~~~~  '


    #endregion ' ======================== End : Public Interface =======================  '
  }
}
