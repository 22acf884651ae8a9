/*
 * Writes a resource's workgroup, resource type, password, email address and login changes to the
 * database, looks up a workgroup's default approvers, tracks features and roles removed from the
 * child lists, and records the values that later updates compare against. SetupPropertyTracking
 * fills OriginalValues, and UpdateWorkgroup, UpdateResourceTypeShort, GetCurrentWorkgroup and
 * GetCurrentReportsTo read keys from it, so it must run before any of them. The workgroup and
 * resource type updates run inside the caller's transaction. The password, email and login updates
 * each open and close their own connection, so their writes do not depend on that transaction.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using System.Transactions;
using Albezo.BusinessServices.Shared;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.DbCache;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Logging;
using Albezo.CommonServices.Shared;
using Csla;
using Csla.Core;
using Csla.Data;
using Csla.Rules;
using Microsoft.Practices.EnterpriseLibrary.Common.Utility;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using CPCache = Albezo.CommonServices.CPCache;
using CacheKeys = Albezo.CommonServices.CPCache.CacheKeys;

namespace Albezo.BusinessServices.Resource
{
	/// <summary>
	/// Albezo Business Entitiy. <see cref="ResourceEntity"/>
	/// </summary>
	public partial class ResourceEntity : CPBusinessBase<ResourceEntity>, IPropertyTracking, IMetadata
	{
		#region Methods

		/// <summary>
		/// Updates the workgroup
		/// </summary>
		/// <param name="tx">The transaction.</param>
        ///<param name="curWg">The cur wg.</param>
        ///<param name="wgType"> string wgtype</param>
		private void UpdateWorkgroup(DbTransaction tx, Guid curWg, string wgType)
		{
			// Reads the licence flag from the snapshot taken by SetupPropertyTracking, not from
			// the edited property.
			var bOldLicense = Convert.ToBoolean(OriginalValues["Licensed"].Value);
			var sqlDb = CPUtilities.CreateDatabase();
			var curGWg = Guid.Empty;
			var curWgId = Guid.Empty;
			// A new resource has no recorded original, so its current type stands in as the old
			// type.
			var sOldType = IsNew ? ReadProperty(resourceTypeProperty).DBValue.ToString() : OriginalValues["ResourceType"].Value.ToString();
			// Mode 0 fills only the latest applied history row up to today and leaves wgType as
			// passed in.
			GetCurrentWorkgroup(ref curGWg, ref curWgId, ref wgType, 0);
			// Captured before the fallback below, so with no applied history this stays Guid.Empty
			// even though the ids sent to the procedure come from the edited properties.
			var newGwgId = curWgId;
			// Empty ids mean no applied history row exists. In that case the edited workgroup
			// properties are used.
			if (curGWg == Guid.Empty && curWgId == Guid.Empty)
			{
				curGWg = ReadProperty(globalWorkgroupProperty).Id;
				curWgId = ReadProperty(workgroupProperty).Id;
			}
			// The licence is granted only when the passed workgroup differs from the one in
			// applied history, and only when licences are being counted.
			if (!curWg.Equals(newGwgId) && CountLicense)
			{
				// This covers a new resource that has a workgroup, or an existing one that had no
				// workgroup when tracking began and whose isUndefinedToEnterprise value is unset.
				if ((IsNew && !Workgroup.IsEmpty) || (!hadWorkgroupMember && !isUndefinedToEnterprise.HasValue))
				{
					//when adding a user to a workgroup - give the business user license (if they don't already have it)
					FeaturesRolesCommand.AddFeature(ReadProperty(ResourceIdProperty).ToString(), this.HistoryId, securityTracking, "BUL", true, tx);
					// The key check keeps repeated saves from adding "BUL" to
					// addedFeaturesLicenced a second time.
					if (!addedFeaturesLicenced.ContainsKey("BUL"))
						addedFeaturesLicenced.Add("BUL", true);
				}
			}

			#region workgroup update

			using (var command = CPUtilities.GetStoredProcCommand(sqlDb, "UpdateResourceWorkgroup"))
			{
				command.Connection = tx.Connection;
				command.Transaction = tx;
				sqlDb.AddInParameter(command, "@GlobalWorkgroupId", DbType.Guid, curGWg);
				sqlDb.AddInParameter(command, "@WorkgroupId", DbType.Guid, curWgId);
				sqlDb.AddInParameter(command, "@WorkgroupHistoryMemberType", DbType.String, wgType);
				sqlDb.AddInParameter(command, "@ResourceId", DbType.Guid, this.ReadProperty(ResourceIdProperty));
				sqlDb.AddInParameter(command, "@UpdatedBy", DbType.Guid, this.ReadProperty(UpdatedByProperty).DBValue);
				// A signature is sent only when the old type was "E" and the resource was
				// unlicensed. In every other case an empty string is sent.
				if (sOldType == "E" && !bOldLicense)
				{
					sqlDb.AddInParameter(command, "@Signature", DbType.String, FeaturesRolesCommand.CreateSignature(ReadProperty(ResourceIdProperty).ToString(), "1", "0").ReturnValue);
				}
				else
					sqlDb.AddInParameter(command, "@Signature", DbType.String, string.Empty);

				command.ExecuteNonQuery();
			}
			// The two key removals are followed by a clear of the whole ResourceInfo region, which
			// also drops entries cached for other resources.
			CPCache.MemCache.CacheRemove(string.Format("{0}{1}", CacheKeys.ResInfo, ResourceId), CacheRegion.ResourceInfo);
			CPCache.MemCache.CacheRemove(string.Format("{0}{1}", CacheKeys.ResourceInformationNameValueList, ResourceId), CacheRegion.ResourceInfo);
			CPCache.MemCache.CacheClearRegion(CacheRegion.ResourceInfo);
			#endregion

			#region non working day check

			// The non-working-day procedure receives the passed workgroup as the old one and the
			// history workgroup as the new one, with no specific impacted date.
			using (var nonWorkingDayCommand = CPUtilities.GetStoredProcCommand(sqlDb, "ProcessNonWorkingDayImpacts"))
			{
				nonWorkingDayCommand.Connection = tx.Connection;
				nonWorkingDayCommand.Transaction = tx;
				sqlDb.AddInParameter(nonWorkingDayCommand, "@ResourceId", DbType.Guid, this.ReadProperty(UpdatedByProperty).DBValue);
				sqlDb.AddInParameter(nonWorkingDayCommand, "@Type", DbType.String, "RES");
				sqlDb.AddInParameter(nonWorkingDayCommand, "@LevelId", DbType.Guid, this.ReadProperty(ResourceIdProperty));
				sqlDb.AddInParameter(nonWorkingDayCommand, "@ImpactedResourceId", DbType.Guid, this.ReadProperty(ResourceIdProperty));
				sqlDb.AddInParameter(nonWorkingDayCommand, "@OldWorkgroupId", DbType.Guid, curWg);
				sqlDb.AddInParameter(nonWorkingDayCommand, "@NewWorkgroupId", DbType.Guid, newGwgId);
				sqlDb.AddInParameter(nonWorkingDayCommand, "@ImpactedDate", DbType.DateTime, DBNull.Value);
				nonWorkingDayCommand.ExecuteNonQuery();
			}
			#endregion
		}

		/// <summary>
		/// Updates the web password for the resource if it is different from the old one.
		/// </summary>
        ///<param name="iType">int iType</param>
		private void UpdatePassword(int iType)
		{
			Guid resourceId = this.ResourceId;
			String webPassword = this.WebPassword;
			string newPassword = string.Empty;
			string reason = string.Empty;
			int bForceChagePass = 0;
			// The encryption key is derived from this resource's formatted id, so an encrypted
			// password only matches this resource.
			var state = new Crypto();
			var sessObj = new Session();
			state.GenerateKey(Albezo.CommonServices.Utility.FormatGuid(resourceId.ToString(), false));
			// Only mode 0 runs the login password check. Any other iType leaves bForceChagePass at
			// 0, so the password is always encrypted and saved.
			if (iType == 0)
			{
				sessObj.checkPasswordVerificationAtLogin("USER", resourceId.ToString(), webPassword, ref bForceChagePass, ref reason, Csla.ApplicationContext.GlobalContext["Language"].ToString(), Csla.ApplicationContext.GlobalContext["CodeId"].ToString());
			}
			// When the check forces a change, the reason is stored in ReturnValue and newPassword
			// stays empty, so the update below is skipped.
			if (bForceChagePass == 0)
				newPassword = state.Encrypt(webPassword);
			else
				base.LoadProperty(ReturnValueProperty, reason);
			//update the password if it changed and add the ForceChagePass entry if necessary
			if (newPassword != string.Empty)
			{
				var sqlDb = CPUtilities.CreateDatabase();
				using (var connection = (SqlConnection)sqlDb.CreateConnection())
				{
					connection.Open();
					// ResetPwd is taken from the current force-password-change setting, not from
					// the check above.
					using (var cmd = CPUtilities.GetSqlStringCommand(sqlDb, @"UPDATE Resources SET WebPassword=@WebPassword, ResetPwd = @ResetPwd WHERE ResourceId=@ResourceId"))
					{
						cmd.Connection = connection;
						sqlDb.AddInParameter(cmd, "@WebPassword", DbType.AnsiString, newPassword);
						sqlDb.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
						sqlDb.AddInParameter(cmd, "@ResetPwd", DbType.Boolean, ResourceCommand.CheckForcePasswordChange().bForcePasswordChange);
						cmd.ExecuteNonQuery();
					}
					connection.Close();
				}
			}
		}

		/// <summary>
		/// Updates the resource type.
		/// </summary>
		/// <param name="tx">The transaction.</param>
		private void UpdateResourceTypeShort(DbTransaction tx)
		{
			// The workgroup as first loaded decides whether a Business User feature is removed.
			// The edited workgroup decides whether it is added.
			var oldWorkgroup = (IdentityField<Guid>)OriginalValues["WorkgroupId"].Value;
			var sqlDb = CPUtilities.CreateDatabase();
			#region Features & Roles
			// Type "E" with a workgroup adds "BUL". A non-"E" type removes it only if the resource
			// had a workgroup when tracking began. In any other case the features stay unchanged.
			if ((ResourceType.Id == "E" && !Workgroup.IsEmpty))
			{
				FeaturesRolesCommand.AddFeature(ReadProperty(ResourceIdProperty).ToString(), this.HistoryId, securityTracking, "BUL", true, tx);
				if (!addedFeaturesLicenced.ContainsKey("BUL"))
					addedFeaturesLicenced.Add("BUL", true);
			}
			else if (ResourceType.Id != "E" && !oldWorkgroup.IsEmpty)
			{
				//when a resource is moved to license type != to E, delete Business User Feature from resource Features if resource is in a Workgroup
				#region Features & Roles

				FeaturesRolesCommand.DeleteFeature(ReadProperty(ResourceIdProperty).ToString(), this.HistoryId, securityTracking, "BUL", true, tx);

				// deletedFeaturesLicenced records "BUL" with false, unlike the added list, which
				// records true.
				if (!deletedFeaturesLicenced.ContainsKey("BUL"))
					deletedFeaturesLicenced.Add("BUL", false);

				#endregion
			}
			#endregion
			// The Licensed column is written with the same test that grants the feature, so a
			// non-"E" type or an empty workgroup saves false.
			var licenceChange = ResourceType.Id == "E" && !Workgroup.IsEmpty;
			#region Resource update

			using (var command = CPUtilities.GetSqlStringCommand(sqlDb, "UPDATE Resources SET ResourceType=@ResourceType, Signature=@Signature, Licensed=@Licensed, UpdatedBy = @UpdatedBy, UpdatedOn = GetDate() WHERE ResourceId = @ResourceId"))
			{
				command.Connection = tx.Connection;
				command.Transaction = tx;
				sqlDb.AddInParameter(command, "@ResourceType", DbType.String, this.ReadProperty(resourceTypeProperty).DBValue);
				sqlDb.AddInParameter(command, "@Signature", DbType.String, FeaturesRolesCommand.CreateSignature(ReadProperty(ResourceIdProperty).ToString(), "1", "0").ReturnValue);
				sqlDb.AddInParameter(command, "@Licensed", DbType.Boolean, licenceChange);
				sqlDb.AddInParameter(command, "@UpdatedBy", DbType.Guid, this.ReadProperty(UpdatedByProperty).DBValue);
				sqlDb.AddInParameter(command, "@ResourceId", DbType.Guid, this.ReadProperty(ResourceIdProperty));
				command.ExecuteNonQuery();
			}
			#endregion
		}

		/// <summary>
		/// Updates the user's email address
		/// </summary>
		private void UpdateEmailAddress()
		{
			// The update uses its own connection and sets the address on every ResourceAddress row
			// with this resource id.
			string emailAddress = this.ReadProperty(emailAddressProperty);
			var resourceId = this.ReadProperty(ResourceIdProperty);
			var sqlDb = CPUtilities.CreateDatabase();
			using (var connection = (SqlConnection)sqlDb.CreateConnection())
			{
				connection.Open();
				using (var cmd = CPUtilities.GetSqlStringCommand(sqlDb, @"UPDATE ResourceAddress SET EmailAddress=@EmailAddress WHERE ResourceId=@ResourceId"))
				{
					cmd.Connection = connection;
					sqlDb.AddInParameter(cmd, "@EmailAddress", DbType.AnsiString, emailAddress);
					sqlDb.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
					cmd.ExecuteNonQuery();
				}
				connection.Close();
			}
		}

		/// <summary>
		/// Updates the user's NT Login ID
		/// </summary>
		private void UpdateNTLoginId()
		{
			var resourceId = this.ReadProperty(ResourceIdProperty);
			var sqlDb = CPUtilities.CreateDatabase();
			using (var connection = (SqlConnection)sqlDb.CreateConnection())
			{
				connection.Open();
				// The NT login is cleared to an empty string rather than set to NULL, on every
				// SQLLogin row for this resource.
				using (var cmd = CPUtilities.GetSqlStringCommand(sqlDb, @"UPDATE SQLLogin SET NTLoginId='' WHERE ResourceId=@ResourceId"))
				{
					cmd.Connection = connection;
					sqlDb.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
					cmd.ExecuteNonQuery();
				}
				connection.Close();
			}
		}

		/// <summary>
		/// Gets the deafault approvers.
		/// </summary>
		/// <param name="workgroupid">The workgroupid.</param>
		/// <param name="globalWgId">The global workgroup id.</param>
		public static DeafaultApproversResult GetDeafaultApprovers(string workgroupid, string globalWgId)
		{
			var retResult = new DeafaultApproversResult();
			// An empty workgroup id returns the default-constructed result without querying. A
			// null id throws at Length, and either id that is not a Guid string throws when
			// parsed.
			if (workgroupid.Length > 0)
			{
				var db = CPUtilities.CreateDatabase();
				var sbSql = new StringBuilder();
				sbSql.Append("SELECT w.DefaultTimeApprover, r.Name as TName, r.AlternateName as TAlt, w.DefaultExpenseApprover, r2.Name as EName, r2.AlternateName as EAlt ");
				sbSql.Append("FROM WorkGroup w with(nolock) ");
				// Left joins keep the workgroup row when an approver is missing or deleted. In
				// that case only that approver's name columns come back null.
				sbSql.Append("LEFT OUTER JOIN Resources r with(nolock) ON w.DefaultTimeApprover = r.ResourceId AND r.Deleted=0x0 ");
				sbSql.Append("LEFT OUTER JOIN Resources r2 with(nolock) ON w.DefaultExpenseApprover = r2.ResourceId AND r2.Deleted=0x0 ");
				sbSql.Append("WHERE w.WorkGroupId=@WorkGroupId And w.GlobalWorkGroupID=@GlobalWorkGroupID AND w.Deleted=0");
				CPSafeDataReader dr;
				using (var command = CPUtilities.GetSqlStringCommand(db, sbSql.ToString()))
				{
					db.AddInParameter(command, "@WorkGroupId", DbType.Guid, new Guid(workgroupid));
					db.AddInParameter(command, "@GlobalWorkGroupID", DbType.Guid, new Guid(globalWgId));
					dr = new CPSafeDataReader(db.ExecuteReader(command));
				}
				// Only the first matching row is used.
				if (dr.Read())
				{
					retResult = new DeafaultApproversResult(dr.GetGuid("DefaultTimeApprover"), dr.GetString("TName"), dr.GetString("TAlt"), dr.GetGuid("DefaultExpenseApprover"), dr.GetString("EName"), dr.GetString("EAlt"));
				}
				dr?.Dispose();
			}
			return retResult;
		}

		/// <summary>
		/// Null and empty input return false with MinValue. Other input uses DateTime.TryParse, so
		/// for example "abc" returns false.
		/// </summary>
		private bool IsDate(String anyString, out DateTime resultDate)
		{
			bool retVal = true;
			if (anyString == null || anyString == String.Empty)
			{
				retVal = false;
				resultDate = DateTime.MinValue;
			}
			else
			{
				retVal = DateTime.TryParse(anyString, out resultDate);
			}
			return retVal;
		}

		private void Features_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
		{
			// check if the parent is the ResourceEntity
			var resourceEntity = (ResourceEntity)((IParent)sender).Parent;
			if (resourceEntity == null)
				return;

			var removed = resourceEntity.removedFeatures;

			switch (e.Action)
			{
				// An Add means codes that were put back in the list are taken off the removed
				// list. When that list is empty it returns early and skips the rule check.
				case NotifyCollectionChangedAction.Add:
					{
						// remove the items from the cache that have been put back into the list
						// nothing to do if the cache is empty
						if (!removed.Any())
							return;

						e.NewItems.Cast<FeatureEntity>().Select(x => x.FeatureCode).ForEach(x => removedFeatures.Remove(x));
						break;
					}
				// Removed feature codes pile up here until the save handles them. Replace and
				// Reset actions change nothing and only rerun the rule.
				case NotifyCollectionChangedAction.Remove:
					{
						removed.AddRange(e.OldItems.Cast<FeatureEntity>().Select(x => x.FeatureCode));
						break;
					}
			}
			resourceEntity.BusinessRules.CheckRules(FeaturesProperty);
		}

		private void Roles_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
		{
			// check if the parent is the ResourceEntity
			var resourceEntity = (ResourceEntity)((IParent)sender).Parent;
			if (resourceEntity == null)
				return;

			var removed = resourceEntity.removedRoles;

			switch (e.Action)
			{
				case NotifyCollectionChangedAction.Add:
					{
						// remove the items from the cache that have been put back into the list
						// nothing to do if the cache is empty
						if (!removed.Any())
							return;

						e.NewItems.Cast<RoleEntity>().Select(x => x.RoleId).ForEach(x => removedRoles.Remove(x));
						break;
					}
				case NotifyCollectionChangedAction.Remove:
					{
						removed.AddRange(e.OldItems.Cast<RoleEntity>().Select(x => x.RoleId));
						break;
					}
			}
			resourceEntity.BusinessRules.CheckRules(RolesProperty);
		}

		#endregion

		protected override void OnChildChanged(ChildChangedEventArgs e)
		{
			if (e.PropertyChangedArgs != null)
			{
				// Resource child rules
				if ((e.PropertyChangedArgs.PropertyName == "EffectiveDate" || e.PropertyChangedArgs.PropertyName == "Active"))
				{
					BusinessRules.CheckRules();
				}

			}
			else if (e.CollectionChangedArgs != null)
			{
				// The type is matched by name, so any child type whose name contains "RateEntity"
				// reruns the rules when an item is removed.
				Type t = e.ChildObject.GetType();
				if (t.ToString().Contains("RateEntity"))
				{
					if (e.CollectionChangedArgs.Action.ToString() == "Remove")
						BusinessRules.CheckRules();
				}

			}

			// The base call keeps the standard child-changed notification going after the extra
			// rule checks.
			base.OnChildChanged(e);
		}

		#region Metadata Properties

		/// <summary>
		/// Metadata for resource object
		/// </summary>
		public MobileDictionary<string, IDataField> OriginalValues { get; set; }

		/// <summary>
		/// Setup the property tracking list
		/// </summary>
		public void SetupPropertyTracking()
		{
			// Each call replaces the dictionary, so calling it again after edits moves the
			// baseline to the current values.
			OriginalValues = new MobileDictionary<string, IDataField>();
			// Null properties are stored as empty values, so later lookups by key find an entry
			// instead of null.
			DataField<string> wpPassword = ReadProperty(webPasswordProperty) == null ? new DataField<string>(string.Empty) : new DataField<string>(ReadProperty(webPasswordProperty));
			OriginalValues.Add("Password", wpPassword);
			DataField<string> tzTimeZone = ReadProperty(timeZoneProperty).DBValue == null ? new DataField<string>(string.Empty) : new DataField<string>(ReadProperty(timeZoneProperty).Id);
			OriginalValues.Add("TimeZone", tzTimeZone);
			var dfDayStartTime = new DataField<SmartDate>((SmartDate)ReadProperty(dayStartTimeProperty));
			OriginalValues.Add("DayStartTime", dfDayStartTime);
			var dfDayEndTime = new DataField<SmartDate>((SmartDate)ReadProperty(dayEndTimeProperty));
			OriginalValues.Add("DayEndTime", dfDayEndTime);
			DataField<IdentityField<string>> resType = ReadProperty(resourceTypeProperty) == null ? new DataField<IdentityField<string>>(new IdentityField<string>(string.Empty)) : new DataField<IdentityField<string>>(ReadProperty(resourceTypeProperty));
			OriginalValues.Add("ResourceType", resType);
			var lLicensed = new DataField<bool>(ReadProperty(licensedProperty));
			OriginalValues.Add("Licensed", lLicensed);
			var dfWorkgroup = ReadProperty(workgroupProperty) == null ? new DataField<IdentityField<Guid>>(new IdentityField<Guid>(Guid.Empty)) : new DataField<IdentityField<Guid>>(ReadProperty(workgroupProperty));
			OriginalValues.Add("WorkgroupId", dfWorkgroup);
			var dfGlobalWorkgroup = ReadProperty(globalWorkgroupProperty) == null ? new DataField<Guid>(Guid.Empty) : new DataField<Guid>(ReadProperty(globalWorkgroupProperty).Id);
			OriginalValues.Add("GlobalWorkgroupId", dfGlobalWorkgroup);
			DataField<IdentityField<Guid>> dfPrimaryFunc = ReadProperty(primaryFunctionProperty) == null ? new DataField<IdentityField<Guid>>(new IdentityField<Guid>(Guid.Empty)) : new DataField<IdentityField<Guid>>(ReadProperty(primaryFunctionProperty));
			OriginalValues.Add("PrimaryFunctionId", dfPrimaryFunc);
			DataField<IdentityField<Guid?>> dfReportsTo = ReadProperty(reportsToProperty) == null ? new DataField<IdentityField<Guid?>>(new IdentityField<Guid?>(new Guid?(Guid.Empty))) : new DataField<IdentityField<Guid?>>(ReadProperty(reportsToProperty));
			OriginalValues.Add("ReportsTo", dfReportsTo);
			// UpdateWorkgroup uses this to tell whether the resource already had a workgroup
			// before this edit.
			hadWorkgroupMember = !ReadProperty(workgroupProperty).IsEmpty;
			var serverSettingsInfo = ServerSettingsInfo.GetServerSettingsInfo();
			// This server setting controls how the feature add and delete calls in this class
			// record security history.
			securityTracking = Convert.ToBoolean(serverSettingsInfo.SecurityTracking);
			// Copies the list into a new one, so adding or removing qualifications later does not
			// change this baseline.
			oldQualifications = new List<QualificationEntity>(Qualifications);

		}
		#endregion

	}
}
