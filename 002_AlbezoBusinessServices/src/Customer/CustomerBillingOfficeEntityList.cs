/*
 * Holds the billing office links of one customer as a child list under a CustomerEntity. A new
 * item is made by passing the parent customer to the entity's Child_Create, and a fetch builds one
 * entity for each row left in a data reader. Both the list and its items use metadata under the
 * same object name.
 */
using System;

using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;
using Albezo.CommonServices.MetaDataV2;

namespace Albezo.BusinessServices.Customer
{
  [Serializable()]
  public class CustomerBillingOfficeEntityList : CPBusinessListBase<CustomerBillingOfficeEntityList, CustomerBillingOfficeEntity>, IMetadata
  {

    public MetaDataEntityList MetaData
    {
      get
      {
        MetadataCache oCache = new MetadataCache();
        return oCache.Get("CustomerBillingOfficeEntity"); //NB: this name must match the "objectname" in the database metadata table.
      }
    }

    # region Constructors

    public CustomerBillingOfficeEntityList()
    {
      MarkAsChild();
    }

    public CustomerBillingOfficeEntity NewCustomerBillingOfficeItem()
    {
      // Before this is called, the list's Parent must be a CustomerEntity, because the cast and
      // the entity's Child_Create read CustomerId from it.
      CustomerBillingOfficeEntity _customerBillingOfficeEntity = DataPortal.CreateChild<CustomerBillingOfficeEntity>(new SingleCriteria<CustomerBillingOfficeEntity, CustomerEntity>((CustomerEntity)base.Parent));
      Add(_customerBillingOfficeEntity);
      return _customerBillingOfficeEntity;
    }

    /// <summary>
    /// Returns an empty child list, with nothing read from the database.
    /// </summary>
    internal static CustomerBillingOfficeEntityList NewList()
    {
      return new CustomerBillingOfficeEntityList();
    }

    # endregion

    # region Data Access

    internal static CustomerBillingOfficeEntityList GetCustomerBillingOfficeEntityList(CPSafeDataReader reader)
    {
      return DataPortal.FetchChild<CustomerBillingOfficeEntityList>(reader);
    }

    /// <summary>
    /// Rows are read until the reader is exhausted, and list-changed events are held back during
    /// the loop so that a bulk load raises no event for each item.
    /// </summary>
    protected void Child_Fetch(CPSafeDataReader reader)
    {
      RaiseListChangedEvents = false;

      while (reader.Read())
      {
        Items.Add(CustomerBillingOfficeEntity.GetCustomerBillingOfficeEntity(reader));
      }

      RaiseListChangedEvents = true;
    }

    # endregion

  }
}
