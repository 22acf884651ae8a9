/*
 * Loads the revenue-recognition settings and audit fields of a single engagement as a read-only
 * object. GetEngagementRevRec wraps the id in a SingleCriteria and calls the data portal, which
 * runs DataPortal_Fetch. That method builds a parameterised SQL query, reads the first row and
 * passes it to Fetch, which copies each column into a property. Every property has only a getter,
 * so its values change only by fetching again.
 */
using System;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using System.Data;
using System.Data.Common;
using System.Linq.Expressions;

namespace Albezo.BusinessServices.Engagement
{
    [Serializable]
	public class EngagementRevRecInfo : CPReadOnlyBase<EngagementRevRecInfo>
	{
		#region Properties

		public static readonly PropertyInfo<System.Guid> EngagementIdProperty = RegisterProperty<System.Guid>(p => p.EngagementId);
		public System.Guid EngagementId => GetProperty(EngagementIdProperty);

		public static readonly PropertyInfo<bool> rRChgProperty = RegisterProperty<bool>(p => p.RRChg);
		public bool RRChg => GetProperty(rRChgProperty);

		public static readonly PropertyInfo<bool> rRExpChgProperty = RegisterProperty<bool>(p => p.RRExpChg);
		public bool RRExpChg => GetProperty(rRExpChgProperty);

		public static readonly PropertyInfo<bool> rRTimeChgProperty = RegisterProperty<bool>(p => p.RRTimeChg);
		public bool RRTimeChg => GetProperty(rRTimeChgProperty);

		public static readonly PropertyInfo<bool> rROnProperty = RegisterProperty<bool>(p => p.RROn);
		public bool RROn => GetProperty(rROnProperty);

		public static readonly PropertyInfo<bool> rRDelProperty = RegisterProperty<bool>(p => p.RRDel);
		public bool RRDel => GetProperty(rRDelProperty);

		/// <summary>
		/// SmartDate, from CSLA, can represent an empty date, so this field and the audit dates
		/// need no nullable type.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> rRAfterDateProperty = RegisterProperty<SmartDate>(p => p.RRAfterDate);
		public SmartDate RRAfterDate => GetProperty(rRAfterDateProperty);

		/// <summary>
		/// TotRev, Lm and Rraf are nullable, so a database NULL stays null here instead of becoming
		/// zero.
		/// </summary>
		public static readonly PropertyInfo<decimal?> totRevProperty = RegisterProperty<decimal?>(p => p.TotRev);
		public decimal? TotRev => GetProperty(totRevProperty);

		public static readonly PropertyInfo<decimal?> lmProperty = RegisterProperty<decimal?>(p => p.Lm);
		public decimal? Lm => GetProperty(lmProperty);

		public static readonly PropertyInfo<decimal?> rrafProperty = RegisterProperty<decimal?>(p => p.Rraf);
		public decimal? Rraf => GetProperty(rrafProperty);

		public static readonly PropertyInfo<bool> costCenterTypeProperty = RegisterProperty<bool>(p => p.CostCenterType);
		public bool CostCenterType => GetProperty(costCenterTypeProperty);

		/// <summary>
		/// ExpenseGLA wraps a string key while the two GL time fields wrap Guid keys, which is why
		/// Fetch reads them with different reader helpers.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<string>> expenseGLAProperty = RegisterProperty<IdentityField<string>>(p => p.ExpenseGLA);
		public IdentityField<string> ExpenseGLA
        {
            get { return GetProperty(expenseGLAProperty); }
        }

		public static readonly PropertyInfo<IdentityField<Guid>> drGLTimeProperty = RegisterProperty<IdentityField<Guid>>(p => p.DrGLTime);
		public IdentityField<Guid> DrGLTime
        {
            get { return GetProperty(drGLTimeProperty); }
		}

		public static readonly PropertyInfo<IdentityField<Guid>> crGLTimeProperty = RegisterProperty<IdentityField<Guid>>(p => p.CrGLTime);
		public IdentityField<Guid> CrGLTime
        {
            get { return GetProperty(crGLTimeProperty); }
		}

		public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
        }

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

		/// <summary>
		/// UpdatedBy wraps a nullable Guid and is read with GetNullableIdentityField, so a row with
		/// no updater still loads. CreatedBy uses the non-nullable form.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        public IdentityField<Guid?> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
        }

        #endregion


		#region Data Access

		/// <summary>
		/// When no engagement has the id, DataPortal_Fetch throws RecordNotFoundException, so this
		/// call does not hand back an empty object for an unknown id.
		/// </summary>
		public static EngagementRevRecInfo GetEngagementRevRec(Guid id)
        {
            return DataPortal.Fetch<EngagementRevRecInfo>(new SingleCriteria<EngagementRevRecInfo, Guid>(id));
        }

        protected void DataPortal_Fetch(SingleCriteria<EngagementRevRecInfo, Guid> criteria)
        {
            var db = CPUtilities.CreateDatabase();

            // The query joins Resources twice, once for the creator and once for the updater. The
            // LEFT OUTER JOINs keep the engagement row when either id has no matching resource,
            // and isnull turns the missing names into empty strings. The NOLOCK hints let the read
            // proceed without waiting on locks held by other transactions.
            StringBuilder strCommand = new StringBuilder();
            strCommand.Append("SELECT e.EngagementId,e.CostCenterType, e.ExpenseGLA,e.CRGLTime, e.DRGLTime, e.LM,e.RRAF,e.RRAfterDate,e.RRDel, ");
            strCommand.Append("	   e.RROn,e.TotRev,e.CreatedBy,e.CreatedOn,e.UpdatedBy,e.UpdatedOn,e.RRChg,e.RRExpChg,e.RRTimeChg, ");
            strCommand.Append("       isnull(r1.name, '') CreatedByName, ");
            strCommand.Append("       isnull(r1.alternatename, '') CreatedByAlternateName, ");
            strCommand.Append("       isnull(r2.name, '') UpdatedByName, ");
            strCommand.Append("       isnull(r2.alternatename, '') UpdatedByAlternateName ");
            strCommand.Append("FROM   Engagement e WITH (NOLOCK) ");
            strCommand.Append("       LEFT OUTER JOIN Resources r1 WITH (NOLOCK) ");
            strCommand.Append("         ON r1.resourceid = e.createdby ");
            strCommand.Append("       LEFT OUTER JOIN Resources r2 WITH (NOLOCK) ");
            strCommand.Append("         ON r2.resourceid = e.updatedby ");
            strCommand.Append("WHERE  e.EngagementId = @EngagementId ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, strCommand.ToString()))
            {
                // The id goes in as a typed parameter rather than being concatenated into the SQL
                // text. The criteria is cast to SingleCriteria<Guid> to read its Value.
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, ((SingleCriteria<Guid>)criteria).Value);
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // Only the first row is read and any further rows are ignored.
                    if (reader.Read())
                        Fetch(reader);
                    else
                        throw new RecordNotFoundException();
                }
            }
        }

        /// <summary>
        /// Maps columns by name. The name and alternate-name columns produced by the joins are
        /// folded into the CreatedBy and UpdatedBy identity fields together with their ids.
        /// </summary>
        protected void Fetch(CPSafeDataReader reader)
        {
            LoadProperty<System.Guid>(EngagementIdProperty, reader.GetGuid("EngagementId"));
            LoadProperty<bool>(costCenterTypeProperty, reader.GetBoolean("CostCenterType"));
            LoadProperty<bool>(rRDelProperty, reader.GetBoolean("RRDel"));
			LoadProperty<bool>(rRChgProperty, reader.GetBoolean("RRChg"));
			LoadProperty<bool>(rRTimeChgProperty, reader.GetBoolean("RRTimeChg"));
			LoadProperty<bool>(rRExpChgProperty, reader.GetBoolean("RRExpChg"));
            LoadProperty<bool>(rROnProperty, reader.GetBoolean("RROn"));
            LoadProperty<SmartDate>(rRAfterDateProperty, (reader.GetSmartDate("RRAfterDate")));
            LoadProperty<decimal?>(totRevProperty, reader.GetNullableDecimal("TotRev"));
            LoadProperty<decimal?>(lmProperty, reader.GetNullableDecimal("LM"));
			LoadProperty<decimal?>(rrafProperty, reader.GetNullableDecimal("RRAF"));
            LoadProperty<IdentityField<string>>(expenseGLAProperty, reader.GetCodeField("ExpenseGLA"));
            LoadProperty<IdentityField<Guid>>(drGLTimeProperty, reader.GetIdentityField("DrGLTime"));
			LoadProperty<IdentityField<Guid>>(crGLTimeProperty, reader.GetIdentityField("CrGLTime"));
            LoadProperty<SmartDate>(CreatedOnProperty, (reader.GetSmartDate("CreatedOn")));
            LoadProperty<IdentityField<Guid>>(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty<SmartDate>(UpdatedOnProperty, (reader.GetSmartDate("UpdatedOn")));
            LoadProperty<IdentityField<Guid?>>(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
        }
        #endregion

        public EngagementRevRecInfo()
        {
        }
    }
}
