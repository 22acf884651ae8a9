/*
 * Holds one read-only portfolio summary row loaded from a data reader: its identifier, name,
 * description, and who created and last updated it and when. A parent loader calls GetItem on a
 * reader already positioned on a row. The CSLA child data portal then calls Child_Fetch, which
 * hands off to Fetch to copy each column into the registered properties. No property has a setter,
 * so values change only through that load.
 */
using Csla;
using System;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;
using System.Text;

namespace Albezo.BusinessServices.Portfolio
{
    [Serializable]
    public class PortfolioInfo : CPReadOnlyBase<PortfolioInfo>
    {

        public static readonly PropertyInfo<Guid> PortfolioIdProperty = RegisterProperty<Guid>(p => p.PortfolioId);
        public Guid PortfolioId
        {
            get { return GetProperty(PortfolioIdProperty); }
        }
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
        }
        /// <summary>
        /// CreatedBy wraps a non-nullable Guid while UpdatedBy wraps Guid?, matching the two
        /// different reader calls used in Fetch.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
        }
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
        }
        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        public IdentityField<Guid?> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
        }
        public static readonly PropertyInfo<String> NameProperty = RegisterProperty<String>(c => c.Name);
        public String Name
        {
            get { return GetProperty(NameProperty); }
        }
        public static readonly PropertyInfo<String> DescriptionProperty = RegisterProperty<String>(c => c.Description);
        public String Description
        {
            get { return GetProperty(DescriptionProperty); }
        }

        /// <summary>
        /// Does not advance the reader; the caller's loop owns Read() and must call this only while
        /// a row is current.
        /// </summary>
        internal static PortfolioInfo GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<PortfolioInfo>(reader);
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            Fetch(reader);
        }

        /// <summary>
        /// Column names here must match the query feeding the reader. Each identity field is built
        /// from three columns: the id, a name and an alternate name. UpdatedBy uses the nullable
        /// variant so that a row with no updater id can still be loaded.
        /// </summary>
        protected void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(PortfolioIdProperty, reader.GetGuid("PortfolioId"));
            LoadProperty(NameProperty, reader.GetString("Name"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
        }
    }

}
