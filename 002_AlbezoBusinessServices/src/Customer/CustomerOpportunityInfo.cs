/*
 * Read-only snapshot of one opportunity linked to a customer, built from a single reader row. Each
 * identity field combines an id column with a name column and an alternate-name column. The sales
 * rep may be absent, so its id is nullable. Nothing here queries the database; the caller supplies
 * the reader, already positioned on a row.
 */
using System;
using System.Data;
using System.Text;
using System.ComponentModel;

using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

using Albezo.CommonServices.BO.DataTypes;


namespace Albezo.BusinessServices.Customer
{
	#region CustomerOpportunityInfo

    [Serializable()]
    public class CustomerOpportunityInfo : CPReadOnlyBase<CustomerOpportunityInfo>
    {

		#region Properties

		public static readonly PropertyInfo<IdentityField<Guid>> CustomerProperty = RegisterProperty<IdentityField<Guid>>(p => p.Customer);
		public IdentityField<Guid> Customer
		{
			get { return GetProperty(CustomerProperty); }
		}

		public static readonly PropertyInfo<IdentityField<Guid>> OpportunityProperty = RegisterProperty<IdentityField<Guid>>(p => p.Opportunity);
		public IdentityField<Guid> Opportunity
		{
			get { return GetProperty(OpportunityProperty); }
		}

		public static readonly PropertyInfo<IdentityField<Guid?>> SalesRepProperty = RegisterProperty<IdentityField<Guid?>>(p => p.SalesRep);
		public IdentityField<Guid?> SalesRep
		{
			get { return GetProperty(SalesRepProperty); }
		}

		public static readonly PropertyInfo<IdentityField<String>> ResourceTypeProperty = RegisterProperty<IdentityField<String>>(p => p.ResourceType);
		public IdentityField<String> ResourceType
		{
			get { return GetProperty(ResourceTypeProperty); }
		}

		public static readonly PropertyInfo<String> DescriptionProperty = RegisterProperty<String>(p => p.Description);
		public String Description
		{
			get { return GetProperty(DescriptionProperty); }
		}

		public static readonly PropertyInfo<Int32> AvailableToMeProperty = RegisterProperty<Int32>(p => p.AvailableToMe);
		public Int32 AvailableToMe
		{
			get { return GetProperty(AvailableToMeProperty); }
		}

		public static readonly PropertyInfo<String> OpportunityStatusProperty = RegisterProperty<String>(p => p.OpportunityStatus);
		public String OpportunityStatus
		{
			get { return GetProperty(OpportunityStatusProperty); }
		}

		#endregion

        #region Factory Methods

		/// <summary>
		/// Called once per row by the owning list; the reader must already be positioned on the row
		/// to load.
		/// </summary>
		internal static CustomerOpportunityInfo GetItem(Albezo.CommonServices.BO.Data.CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<CustomerOpportunityInfo>(reader);
		}

		protected void Child_Fetch(Albezo.CommonServices.BO.Data.CPSafeDataReader reader)
		{
			LoadProperty(CustomerProperty, reader.GetIdentityField("CustomerId", "CustomerName", "CustomerAltName"));
			LoadProperty(OpportunityProperty, reader.GetIdentityField("OpportunityId", "Name", "AlternateName"));
			// The nullable variant lets a row with no sales rep still load instead of failing on
			// an empty id.
			LoadProperty(SalesRepProperty, reader.GetNullableIdentityField("SalesRepId", "SalesRepName", "SalesRepAltName"));
            // ResourceType is a code field: its key comes from the Code column and its text from
            // ResourceTypeDesc, so its key is a string rather than a Guid.
            LoadProperty(ResourceTypeProperty, reader.GetCodeField("Code", "ResourceTypeDesc"));
			LoadProperty(DescriptionProperty, reader.GetString("Description"));
			// The result set column is read under the lowercase name availableToMe.
			LoadProperty(AvailableToMeProperty, reader.GetInt32("availableToMe"));
			LoadProperty(OpportunityStatusProperty, reader.GetString("OpportunityStatus"));
		}

        #endregion
    }
	#endregion
}
