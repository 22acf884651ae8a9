/*
 * Represents one link between a customer and a billing office as a CSLA child object. The object
 * is filled from a data reader row or created from its parent customer. It is saved by inserting
 * or deleting a row in CustomerBillingOffice on the caller's open transaction. Validation rules
 * come from metadata looked up under the object name "CustomerBillingOfficeEntity". Insert and
 * delete both use the same two values as parameters, CustomerId and the database value of
 * BillingOfficeId.
 */
using System;
using System.Linq;
using System.Text;

using Csla;
using Csla.Core;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.MetaDataV2;
using System.Data;
using System.Data.Common;


namespace Albezo.BusinessServices.Customer
{
  [Serializable()]
  public class CustomerBillingOfficeEntity : CPBusinessBase<CustomerBillingOfficeEntity>, IMetadata
  {
    public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(p => p.CustomerId);
    public Guid CustomerId
    {
      get { return GetProperty(CustomerIdProperty); }
      set { SetProperty(CustomerIdProperty, value); }
    }

    /// <summary>
    /// Holds both the billing office id and its description, and only its DBValue is sent to the
    /// database.
    /// </summary>
    public static readonly PropertyInfo<IdentityField<Guid>> BillingOfficeIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.BillingOfficeId);
    public IdentityField<Guid> BillingOfficeId
    {
      get { return GetProperty(BillingOfficeIdProperty); }
      set { SetProperty(BillingOfficeIdProperty, value); }
    }

    /// <summary>
    /// Each read builds a new MetadataCache and looks the entry up again by name.
    /// </summary>
    public MetaDataEntityList MetaData
    {
      get
      {
        MetadataCache oCache = new MetadataCache();
        return oCache.Get("CustomerBillingOfficeEntity"); //NB: this name must match the "objectname" in the database metadata table.
      }
    }

    protected override void AddBusinessRules()
    {
      base.AddBusinessRules();

      // The two fixed entries are passed to the loader as they stand, together with the object
      // name.
      MobileList<string> _propertyNames = new MobileList<string>();
      _propertyNames.Add("99999");
      _propertyNames.Add("99998");

      BusinessRulesLoaderCommand _cmd =
            BusinessRulesLoaderCommand.Execute(_propertyNames, "CustomerBillingOfficeEntity");

      // Only the returned metadata is used to add rules, and the page content argument is passed
      // along without being read.
      AddRules(_cmd.PageContent, _cmd.MetaData);
    }

    private void AddRules(CommonServices.BO.Globalization.PageContentNameValueList pc, MetaDataEntityList metaData)
    {

      // When the loader returns no metadata, the object ends up with only the base rules.
      if (metaData != null)
      {
        metaData.AddMetaDataRules(BusinessRules, FieldManager);
      }

    }

    # region Constructors

    public CustomerBillingOfficeEntity()
    {
      //The following two lines are required for child objects.
      MarkAsChild();
      DisableIEditableObject = true;
    }

    # endregion

    # region Data Access

    protected void InitializeReferenceTypeProperties()
    {
      InitializeIdentityFields();
    }

    /// <summary>
    /// Reached through DataPortal.CreateChild from the list, with the parent customer as criteria.
    /// Only CustomerId is loaded here, so the rule check runs while BillingOfficeId still has no
    /// value loaded.
    /// </summary>
    protected void Child_Create(SingleCriteria<CustomerBillingOfficeEntity, CustomerEntity> criteria)
    {
      LoadProperty(CustomerIdProperty, criteria.Value.CustomerId);
      BusinessRules.CheckRules();
    }

    /// <summary>
    /// The reader must already be positioned on a row, because the list calls this once after each
    /// successful Read.
    /// </summary>
    internal static CustomerBillingOfficeEntity GetCustomerBillingOfficeEntity(CPSafeDataReader reader)
    {
      return DataPortal.FetchChild<CustomerBillingOfficeEntity>(reader);
    }

    protected void Child_Fetch(CPSafeDataReader reader)
    {
      // The description column is read together with the id so the identity field can be shown
      // without another lookup.
      LoadProperty(BillingOfficeIdProperty, reader.GetIdentityField("BillingOfficeId", "Description"));
      LoadProperty(CustomerIdProperty, reader.GetGuid("CustomerId"));
      BusinessRules.CheckRules();
    }

    protected void Child_Insert(DbTransaction tx)
    {
      SqlDatabase _database = CPUtilities.CreateDatabase();
      StringBuilder _sql = new StringBuilder();

      _sql.Append("INSERT INTO CustomerBillingOffice ");
      _sql.Append("           (CustomerId, ");
      _sql.Append("            BillingOfficeId) ");
      _sql.Append("VALUES     (@CustomerId,@BillingOfficeId)");

      using (DbCommand _dbCommand = CPUtilities.GetSqlStringCommand(_database, _sql.ToString()))
      {
        // The command needs both the connection and the transaction, so that the insert commits or
        // rolls back with the rest of the parent's save.
        _dbCommand.Connection = tx.Connection;
        _dbCommand.Transaction = tx;

        _database.AddInParameter(_dbCommand, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty));
        _database.AddInParameter(_dbCommand, "@BillingOfficeId", DbType.Guid, ReadProperty(BillingOfficeIdProperty).DBValue);

        _dbCommand.ExecuteNonQuery();
      }
    }

    /// <summary>
    /// Removes only the row that matches both keys, and the affected-row count is not checked, so a
    /// missing row raises no error here.
    /// </summary>
    protected void Child_DeleteSelf(DbTransaction tx)
    {

      SqlDatabase _database = CPUtilities.CreateDatabase();
      StringBuilder _sql = new StringBuilder();

      _sql.Append("DELETE FROM CustomerBillingOffice  ");
      _sql.Append("WHERE CustomerId = @CustomerId ");
      _sql.Append("AND BillingOfficeId = @BillingOfficeId ");

      using (DbCommand _dbCommand = CPUtilities.GetSqlStringCommand(_database, _sql.ToString()))
      {
        _dbCommand.Connection = tx.Connection;
        _dbCommand.Transaction = tx;

        _database.AddInParameter(_dbCommand, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty));
        _database.AddInParameter(_dbCommand, "@BillingOfficeId", DbType.Guid, ReadProperty(BillingOfficeIdProperty).DBValue);

        _dbCommand.ExecuteNonQuery();
      }
    }
    #endregion
  }
}
