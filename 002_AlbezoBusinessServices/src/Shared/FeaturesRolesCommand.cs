/*
 * Implements a CSLA command that performs one action per instance, chosen by the private action
 * string. The actions add or remove a resource's direct features and roles, adjust license usage
 * counts, write security history rows, build signatures and read feature lists. Each static
 * factory fills the registered properties, passes the caller's DbTransaction for write actions,
 * and calls DataPortal_Execute directly. That method switches on the action and hands the same
 * instance back, so callers read ReturnValue, iReturnValue and found from it. License changes go
 * through UpdateFeatureLicense, and role-based ones record each changed feature code in the
 * caller's dictionary. FindUsedFeatureCount is a separate static query that counts how many live
 * resources hold given features directly or through roles.
 */
using System;
using System.Data.Common;
using System.Data;
using System.Text;
using Csla;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Extensions;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.CPCache;
using System.Collections.Generic;
using System.Linq;

namespace Albezo.BusinessServices.Shared
{
    /// <summary>
    /// The member or feature to a role or resource
    /// </summary>
	[Serializable()]
	public class FeaturesRolesCommand : CPCommandBase<FeaturesRolesCommand>
	{
        #region Business Methods
        /// <summary>
        /// The caller's dictionary, held by reference, so feature codes that updateRoleLicense or
        /// the UPDATE_RESOURCE_LICENSES branch add here are visible to the caller after the command
        /// returns. Each code is added once, with the direction of the change (true for an
        /// increase). Only AddRole, DeleteRole, UpdateRoleLicense and UpdateResourceLicenses set
        /// it; the other factories leave it null, and their branches do not touch it.
        /// </summary>
        Dictionary<string, bool> featuresLicenced;
        #region Properties

        public static readonly PropertyInfo<Guid> UpdatedByProperty = RegisterProperty<Guid>(p => p.updatedBy);
        private Guid updatedBy
        {
            get { return ReadProperty<Guid>(UpdatedByProperty) ; }
            set { LoadProperty<Guid>(UpdatedByProperty, value); }
        }		
        /// <summary>
        /// When true, successful feature and role writes also insert a history row through a stored
        /// procedure, inside the same transaction as the write.
        /// </summary>
        public static readonly PropertyInfo<bool> SecurityTrackingProperty = RegisterProperty<bool>(p => p.securityTracking);
        private bool securityTracking
        {
            get { return ReadProperty<bool>(SecurityTrackingProperty) ; }
            set { LoadProperty<bool>(SecurityTrackingProperty, value); }
        }			
        /// <summary>
        /// Selects the branch in DataPortal_Execute. Each factory sets one fixed value, and a value
        /// no case matches runs nothing.
        /// </summary>
        public static readonly PropertyInfo<string> actionProperty = RegisterProperty<string>(p => p.action);
        private string action
        {
            get { return ReadProperty<string>(actionProperty) ; }
            set { LoadProperty<string>(actionProperty, value); }
        }		
        /// <summary>
        /// Role Guid as a string. The branches parse it with new Guid, so a non-Guid value throws a
        /// FormatException before any SQL runs.
        /// </summary>
        public static readonly PropertyInfo<string> roleIdProperty = RegisterProperty<string>(p => p.roleId);
        private string roleId
        {
            get { return ReadProperty<string>(roleIdProperty) ; }
            set { LoadProperty<string>(roleIdProperty, value); }
        }		
        /// <summary>
        /// Feature code for DELETE_FEATURE and ADD_FEATURE. It is also part of the feature
        /// signature and is written to the feature history row.
        /// </summary>
        public static readonly PropertyInfo<string> codeIdProperty = RegisterProperty<string>(p => p.codeId);
        private string codeId
        {
            get { return ReadProperty<string>(codeIdProperty) ; }
            set { LoadProperty<string>(codeIdProperty, value); }
        }		
        /// <summary>
        /// Part key passed to createSignature as sPartKey by the SIGNATURE branch.
        /// </summary>
        public static readonly PropertyInfo<string> code1Property = RegisterProperty<string>(p => p.code1);
        private string code1
        {
            get { return ReadProperty<string>(code1Property) ; }
            set { LoadProperty<string>(code1Property, value); }
        }		
        /// <summary>
        /// Signature type as text. The SIGNATURE branch converts it with Convert.ToInt16, so a
        /// non-numeric value throws.
        /// </summary>
        public static readonly PropertyInfo<string> code2Property = RegisterProperty<string>(p => p.code2);
        private string code2
        {
            get { return ReadProperty<string>(code2Property) ; }
            set { LoadProperty<string>(code2Property, value); }
        }		
        /// <summary>
        /// Resource Guid as a string. It is parsed by most branches and again for the cache key
        /// whenever rows were changed.
        /// </summary>
        public static readonly PropertyInfo<string> resourceIdProperty = RegisterProperty<string>(p => p.resourceId);
        private string resourceId
        {
            get { return ReadProperty<string>(resourceIdProperty) ; }
            set { LoadProperty<string>(resourceIdProperty, value); }
        }		
        /// <summary>
        /// For role history, an empty string is sent as DBNull. Feature history is skipped entirely
        /// when this is null or whitespace. RESOURCE_SECURITY uses it as the key of the new row.
        /// </summary>
        public static readonly PropertyInfo<string> historyIdProperty = RegisterProperty<string>(p => p.historyId);
        private string historyId
        {
            get { return ReadProperty<string>(historyIdProperty) ; }
            set { LoadProperty<string>(historyIdProperty, value); }
        }		
        /// <summary>
        /// When true, the feature branches adjust license usage before the row change, and the role
        /// branches adjust it around the row change.
        /// </summary>
        public static readonly PropertyInfo<bool> CountLicenseProperty = RegisterProperty<bool>(p => p.CountLicense);
        private bool CountLicense
        {
            get { return ReadProperty<bool>(CountLicenseProperty) ; }
            set { LoadProperty<bool>(CountLicenseProperty, value); }
        }			
        /// <summary>
        /// Direction of the license change for UPDATE_ROLE_LICENSE and UPDATE_RESOURCE_LICENSES:
        /// true adds usage, false removes it.
        /// </summary>
        public static readonly PropertyInfo<bool> IncreaseProperty = RegisterProperty<bool>(p => p.increase);
        private bool increase
        {
            get { return ReadProperty<bool>(IncreaseProperty) ; }
            set { LoadProperty<bool>(IncreaseProperty, value); }
        }			
        /// <summary>
        /// The caller's transaction. Write commands take its Connection and Transaction so they
        /// commit or roll back with the caller's work. Factories for read-only actions leave it
        /// unset, and their branches never read it.
        /// </summary>
        public static readonly PropertyInfo<DbTransaction> m_txProperty = RegisterProperty<DbTransaction>(p => p.m_tx);
        public DbTransaction m_tx
        {
            get { return ReadProperty<DbTransaction>(m_txProperty) ; }
            private set { LoadProperty<DbTransaction>(m_txProperty, value); }
        }
        /// <summary>
        /// the incremental return value for simulated return value
        /// useful for non stored procedure database calls
        /// </summary>
		public string iReturnValue{ get ; set ; }
        /// <summary>
        /// Set to true by the two read actions once their reader has been fully consumed.
        /// </summary>
        public static readonly PropertyInfo<bool> foundProperty = RegisterProperty<bool>(p => p.found);
        public bool found
        {
            get { return ReadProperty<bool>(foundProperty) ; }
            private set { LoadProperty<bool>(foundProperty, value); }
        }
        /// <summary>
        /// Holds either a "|"-terminated feature list from a read action or the signature last
        /// computed by createSignature.
        /// </summary>
        public static readonly PropertyInfo<string> returnValueProperty = RegisterProperty<string>(p => p.ReturnValue);
        public string ReturnValue
        {
            get { return ReadProperty<string>(returnValueProperty) ; }
            private set { LoadProperty<string>(returnValueProperty, value); }
        }
        #endregion

        /// <summary>
        /// Does any task needed before execution in server culture
        /// </summary>		
		private void BeforeServer() {}

        /// <summary>
        /// Does any task needed after execution in server culture
        /// </summary>
        private void AfterServer() {}

        /// <summary>
        /// Static option which removes a resource feature 
        /// </summary>
        public static FeaturesRolesCommand DeleteFeature( string resourceId, string historyId, bool securityTracking, string featureCode, bool countLicense, DbTransaction tx) 
        {
            // Each factory builds a fresh instance, so no state carries over from one call to the
            // next.
            var r = new FeaturesRolesCommand
            {
                action = "DELETE_FEATURE",
                codeId = featureCode,
                CountLicense = countLicense,
                resourceId = resourceId,
                historyId = historyId,
                securityTracking = securityTracking,
                m_tx = tx
            };
            // DataPortal_Execute is called directly on the new instance. It runs in the current
            // process on the given transaction, and any LicenseException reaches the caller
            // unchanged.
            r.DataPortal_Execute();
            return r;

        }

        /// <summary>
        /// Static option which adss a license for a resource feature
        /// </summary>
        public static FeaturesRolesCommand AddFeature(string resourceId, string historyId, bool securityTracking, string featureCode, bool countLicense, DbTransaction tx) 
        {
            // The license is counted only when countLicense is true and none of the resource's
            // roles already grants featureCode.
            var r = new FeaturesRolesCommand
            {
                action = "ADD_FEATURE",
                codeId = featureCode,
                CountLicense = countLicense,
                resourceId = resourceId,
                historyId = historyId,
                securityTracking = securityTracking,
                m_tx = tx
            };
            r.DataPortal_Execute();
            return r;
        }

        /// <summary>
        /// Static which adds a role with licensing
        /// </summary>
        public static FeaturesRolesCommand AddRole(string resourceId, string historyId, bool securityTracking, string roleId, bool countLicense, ref Dictionary<string, bool> newFeaturesLicenced, bool bInclude, DbTransaction tx) 
        {
            // The dictionary instance is shared with the command, so feature codes added while the
            // role's licenses are increased are visible to the caller afterwards.
            var r = new FeaturesRolesCommand
            {
                action = "ADD_ROLE",
                CountLicense = countLicense,
                roleId = roleId,
                resourceId = resourceId,
                historyId = historyId,
                securityTracking = securityTracking,
                featuresLicenced = newFeaturesLicenced,
                m_tx = tx
            };
            r.DataPortal_Execute();
            return r;
        }

        /// <summary>
        /// Static which deletes a role with licensing
        /// </summary>
        public static FeaturesRolesCommand DeleteRole(string resourceId, string historyId, bool securityTracking, string roleId, bool countLicense, ref Dictionary<string, bool> newFeaturesLicenced, bool bInclude, DbTransaction tx) 
        {
            // The ResourceRole row is deleted before licenses are decreased. If the decrease
            // fails, the LicenseException is thrown after the delete has run in tx, and only
            // rolling back tx undoes it.
            var r = new FeaturesRolesCommand
            {
                action = "DELETE_ROLE",
                CountLicense = countLicense,
                roleId = roleId,
                resourceId = resourceId,
                historyId = historyId,
                securityTracking = securityTracking,
                featuresLicenced = newFeaturesLicenced,
                m_tx = tx
            };
            r.DataPortal_Execute();
            return r;
        }

        /// <summary>
        /// Returns null when features is null, or when neither a non-empty exceptResourceId nor any
        /// role is given. Otherwise it maps each upper-case feature code from relevantFeatures to
        /// the number of distinct (resource, feature, role) rows found for live resources.
        /// </summary>
        public static IDictionary<string, long> FindUsedFeatureCount(Guid? exceptResourceId, IEnumerable<Guid> roles, IEnumerable<string> features)
        {
            if (features is null) return null;
            // Null roles are treated as empty so the Any, Select and First calls below do not
            // throw.
            if (roles is null) roles = Enumerable.Empty<Guid>();

            // Only these codes are kept in the result. The list also replaces an empty feature
            // list in the RESROLE case.
            string[] relevantFeatures = { "CRE", "URE", "MRE", "VRE", "API", "VCI", "MQF", "VQF", "MRF", "VRF", "MAC", "VAC", "SMA" };

            // condition is "RES" when a non-empty resource id is given, "ROLE" when roles exist,
            // and "RESROLE" when both hold. For example, a real Guid with no roles gives "RES",
            // and Guid.Empty with two roles gives "ROLE".
            string condition = (exceptResourceId.HasValue && !exceptResourceId.Value.Equals(Guid.Empty)
                ? "RES" : "")
                + (roles is { } && roles.Any()
                ? "ROLE" : "");

            // Both flags are taken before the substitution below, so featuresExist stays false
            // even when relevantFeatures replaces an empty list.
            bool rolesExist = roles.Any();
            bool featuresExist = features.Any();

            // Neither an excluded resource nor any role was given, so no query runs.
            if (string.IsNullOrWhiteSpace(condition))
            {
                return null;
            }

            const string spFeatureTable = "@specialFeatures";
            const string spRoleTable = "@specialRoles";
            // Rows per INSERT ... VALUES statement. SQL Server accepts at most 1000 rows in one
            // VALUES list.
            const int batch_size = 1000;
            // For RESROLE with no features, every relevant code is counted. Because featuresExist
            // is still false, the except clause then holds only the resource-by-role cross join.
            if (condition == "RESROLE" && !features.Any())
            {
                features = relevantFeatures;
            }

            var specialFeaturesList = features.ToList();
            var sqldb = CPUtilities.CreateDatabase();
            // Splits the codes into buckets by index divided by 1000, giving one INSERT per
            // bucket. For example, 2500 codes give buckets 0, 1 and 2, with 1000, 1000 and 500
            // rows. Single quotes are doubled to keep each code a SQL string literal, and an empty
            // list yields an empty string with no INSERT.
            string createSpecialFeatures = string.Join(Environment.NewLine,
                specialFeaturesList.Select((x, i) => new { Bucket = i / batch_size, Item = x })
                .ToLookup(x => x.Bucket, x => $"('{x.Item.Replace("'", "''")}')")
                .Select(x => $"INSERT INTO {spFeatureTable} (FeatureCode) VALUES {string.Join(",", x)};"));
            // Role Guids are bucketed the same way. A Guid's default text has only hex digits and
            // hyphens, so it is embedded without quote doubling.
            string createSpecialRoles = string.Join(Environment.NewLine,
                roles.Select((x, i) => new { Bucket = i / batch_size, Item = x })
                .ToLookup(x => x.Bucket, x => $"('{x.Item}')")
                .Select(x => $"INSERT INTO {spRoleTable} (RoleId) VALUES {string.Join(",", x)};"));

            // Builds the (ResourceId, FeatureCode, RoleId) rows to remove from found. "ROLE" pairs
            // every resource with each feature and the first role in roles. "RES" pairs the
            // excluded resource with each feature and an empty RoleId, which matches the
            // direct-feature rows. With roles present, it adds the excluded resource paired with
            // each feature and each role, which matches role-granted rows.
            string exceptStatement = condition switch
            {
                "ROLE" => $"SELECT r.ResourceId, sf.FeatureCode, '{roles.First()}' FROM {spFeatureTable} sf CROSS JOIN Resources r WITH (nolock)",
                "RES" or "RESROLE" =>
                    (featuresExist ? $"SELECT '{exceptResourceId.Value}', sf.FeatureCode, '{Guid.Empty}' 'RoleId' FROM {spFeatureTable} sf" : string.Empty) +
                    (rolesExist && featuresExist ? " UNION " : string.Empty) +
                    (rolesExist switch
                    {
                        true => $"SELECT '{exceptResourceId.Value}', sf.FeatureCode, rr.RoleId FROM {spFeatureTable} sf CROSS JOIN {spRoleTable} rr",
                        _ => string.Empty
                    }),
                _ => string.Empty
            };

            // Stays empty when "RES" has neither features nor roles. The feature table is then
            // empty too, so the query returns no rows and the result is an empty dictionary.
            if (!string.IsNullOrWhiteSpace(exceptStatement))
            {
                exceptStatement = $"EXCEPT ({exceptStatement})";
            }

            // The found CTE unions direct ResourceFeature rows (RoleId set to Guid.Empty) with
            // rows granted through ResourceRole and RoleFeature, both limited to resources whose
            // Deleted flag is 0. The optional EXCEPT then removes the excluded rows. The final
            // LEFT JOIN from the feature table gives one row per code, so a code held by no
            // resource gets a count of 0. A resource holding a feature both directly and through a
            // role yields two rows, because RoleId differs.
            using (var cmd = CPUtilities.GetSqlStringCommand(sqldb, $@"
                DECLARE {spFeatureTable} TABLE(FeatureCode VARCHAR(3));
                DECLARE {spRoleTable} TABLE(RoleId UNIQUEIDENTIFIER);

                {createSpecialFeatures}

                {createSpecialRoles}

                WITH found(ResourceId,
                           FeatureCode,
                           RoleId)
                     AS (
                     SELECT rf.ResourceId,
                            sf.FeatureCode,
                            '{Guid.Empty}' 'RoleId'
                     FROM ResourceFeature rf WITH (nolock)
                          INNER JOIN {spFeatureTable} sf ON rf.FeatureCode = sf.FeatureCode
                          INNER JOIN Resources r WITH (nolock) ON rf.ResourceId = r.ResourceId
                     WHERE rf.FeatureCode = sf.FeatureCode AND r.Deleted = 0x0
                     UNION
                     SELECT rr.ResourceId,
                            sf.FeatureCode,
                            rr.RoleId
                     FROM ResourceRole rr WITH (nolock)
                          INNER JOIN RoleFeature rf WITH (nolock) ON rr.RoleId = rf.RoleId
                          INNER JOIN {spFeatureTable} sf ON rf.FeatureCode = sf.FeatureCode
                          INNER JOIN Resources r WITH (nolock) ON rr.ResourceId = r.ResourceId
                     WHERE r.Deleted = 0x0
                     {exceptStatement})
                     SELECT df.*,
                            COUNT(f.ResourceId) AS 'Count'
                     FROM {spFeatureTable} df
                          LEFT JOIN found f ON df.FeatureCode = f.FeatureCode
                     GROUP BY df.FeatureCode;
            "))
            {
                // No command could be built, so null is returned as in the other no-result cases.
                if (cmd == null) return null;
                var result = new Dictionary<string, long>();
                // Rows are read on the connection the database object opens, outside any caller
                // transaction.
                using (var reader = new CPSafeDataReader(sqldb.ExecuteReader(cmd)))
                {
                    while (reader.Read())
                    {
                        // Codes are upper-cased before the filter, and rows whose code is not in
                        // relevantFeatures are dropped. Column 1 is Count, because the feature
                        // table has only the FeatureCode column.
                        var featureCode = reader.GetString("FeatureCode")?.ToUpper();
                        if (featureCode is null || !relevantFeatures.Contains(featureCode)) continue;
                        result.Add(featureCode, Convert.ToInt64(reader.GetValue(1)));
                    }
                }
                return result;
            }
        }

        /// <summary>
        /// Static which increases/decreases role licensing
        /// </summary>
        public static FeaturesRolesCommand UpdateRoleLicense(string resourceId, string roleId, bool increase, ref Dictionary<string, bool> featuresLicenced, DbTransaction tx) 
        {
            // Changes license counts only: no ResourceRole row is written, result stays 0, and the
            // cache entry is not removed. CountLicense is not checked on this path.
            var r = new FeaturesRolesCommand
            {
                action = "UPDATE_ROLE_LICENSE",
                roleId = roleId,
                resourceId = resourceId,
                increase = increase,
                featuresLicenced = featuresLicenced,
                m_tx = tx
            };
            r.DataPortal_Execute();
            return r;
        }

        /// <summary>
        /// Static ks used to check the signature validity
        /// </summary>
        public static FeaturesRolesCommand CreateSignature(string resourceId, string iType, string partKey)
        {
            // No transaction is set, and this path does not need one. The signature ends up in
            // ReturnValue.
            var r = new FeaturesRolesCommand
            {
                action = "SIGNATURE",
                code1 = partKey,
                code2 = iType,
                resourceId = resourceId
            };
            r.DataPortal_Execute();
            return r;

        }
        
        /// <summary>
        /// Adjusts the count for every feature FT_GetResourceFeature returns for the resource,
        /// except BUL. No transaction is set, so the reads run on their own connection.
        /// </summary>
        public static FeaturesRolesCommand UpdateResourceLicenses(string resourceId, bool increase, ref Dictionary<string, bool> featuresLicenced)
        {
            var r = new FeaturesRolesCommand
            {
                action = "UPDATE_RESOURCE_LICENSES",
                resourceId = resourceId,
                increase = increase,
                featuresLicenced = featuresLicenced
            };
            r.DataPortal_Execute();
            return r;
        }

        /// <summary>
        /// Static which generates a history record for resource security
        /// </summary>
        public static FeaturesRolesCommand ResourceSecurityHistoryInsert(string resourceId, string historyId, DbTransaction tx)
        {
            // Inserts one history row keyed by historyId in tx. It changes no ResourceFeature or
            // ResourceRole rows, so the cache is left as it is.
            var r = new FeaturesRolesCommand
            {
                action = "RESOURCE_SECURITY",
                resourceId = resourceId,
                historyId = historyId,
                m_tx = tx
            };
            r.DataPortal_Execute();
            return r;

        }

        /// <summary>
        /// Static which gets role features
        /// </summary>
        public static FeaturesRolesCommand GetRoleFeatures(string roleId)
        {
            // ReturnValue lists the role's feature codes, each followed by "|". Two codes A and B
            // give "A|B|", and no codes give an empty string.
            var r = new FeaturesRolesCommand
            {
                action = "GET_ROLE_FEATURES",
                roleId = roleId
            };
            r.DataPortal_Execute();
            return r;

        }
        
        /// <summary>
        /// Static which gets specific resource features
        /// </summary>
        public static FeaturesRolesCommand GetSpecificResourceFeatures(string resourceId, string features)
        {
            // ReturnValue uses the same "|"-terminated format, limited to the fixed list of codes
            // in the query.
            var r = new FeaturesRolesCommand
            {
                action = "GET_SPEC_FEATURES",
                codeId = features,
                resourceId = resourceId
            };
            r.DataPortal_Execute();
            return r;
        }
        
         
        /// <summary>
        /// DataPortal calls to CPFeaturesRolesCommand.cs
        /// </summary>
        protected override void DataPortal_Execute()
		{
            // Each helper query creates its own database object. Only commands explicitly given
            // m_tx's connection and transaction take part in the caller's transaction.
            var database = CPUtilities.CreateDatabase();
			StringBuilder sqlStr = new StringBuilder();
			DbCommand cmd = null ;
            string sReturnValue = string.Empty;
			// -1 is the success value of UpdateFeatureLicense. Starting at -1 lets the feature
			// branches go ahead when no license change was needed at all.
			int nReturnVal = -1;
            // Sum of ResourceFeature and ResourceRole rows changed. A positive total triggers the
            // cache removal at the end, and RESOURCE_SECURITY does not add to it.
            int result = 0;
            const string QUERY_GET_RESOURCE_FEAT = "SELECT DISTINCT FeatureCode FROM dbo.FT_GetResourceFeature(@ResourceId)";

            switch (action)
            {
                case "DELETE_FEATURE":
                    // A feature that one of the resource's roles also grants leaves the count
                    // untouched, because the resource still holds it through that role.
                    if (CountLicense && !ResourceFeatureInRoles(codeId))
                    {
                        // update license databaset
                        nReturnVal = UpdateFeatureLicense(codeId, false);
                    }
                    // Any value other than -1 means CPLicenses refused the change. No row is
                    // deleted, and the exception message is "111|" followed by the feature code.
                    if (nReturnVal == -1)
                    {
                        sqlStr.Append("DELETE FROM ResourceFeature WHERE ResourceId = @ResourceId AND FeatureCode = @FeatureCode");
                        cmd = CPUtilities.GetSqlStringCommand(database, sqlStr.ToString());
                        // Binds the command to the caller's transaction, so the delete commits or
                        // rolls back with the caller's other writes.
                        cmd.Connection = m_tx.Connection;
                        cmd.Transaction = m_tx;

                        // new Guid throws a FormatException when resourceId is not a Guid string.
                        database.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(resourceId));
                        database.AddInParameter(cmd, "@FeatureCode", DbType.String, codeId);
                        result += cmd.ExecuteNonQuery();
                        if (securityTracking)
                        {
                            // History is written after the delete and in the same transaction. The
                            // helper returns without writing when historyId is blank.
                            generateResFeatureHistory(false);
                        }
                    }
                    else
                    {
                        throw new LicenseException("111|" + codeId);
                    }
                    break;
                
                case "ADD_FEATURE":
                    // The license is increased before the insert. A refused increase throws the
                    // same "111|" message without inserting.
                    if (CountLicense && !ResourceFeatureInRoles(codeId))
                    {
                        // update license databaset
                        nReturnVal = UpdateFeatureLicense(codeId, true);
                    }
                    if (nReturnVal == -1)
                    {
                        sqlStr.Append("INSERT INTO ResourceFeature (ResourceId, FeatureCode, Signature) ");
                        sqlStr.Append("VALUES (@ResourceId, @FeatureCode, @Signature) ");


                        cmd = CPUtilities.GetSqlStringCommand(database, sqlStr.ToString());
                        cmd.Connection = m_tx.Connection;
                        cmd.Transaction = m_tx;

                        database.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(resourceId));
                        database.AddInParameter(cmd, "@FeatureCode", DbType.String, codeId);
                        // Type 2 signs the formatted resource id together with the feature code
                        // and is stored with the row.
                        database.AddInParameter(cmd, "@Signature", DbType.String, createSignature(resourceId, 2, codeId));

                        result += cmd.ExecuteNonQuery();
                        if (securityTracking)
                        {
                            generateResFeatureHistory(true);
                        }
                    }
                    else
                    {
                        throw new LicenseException("111|" + codeId);
                    }
                    break;
                
				case "DELETE_ROLE":
					// The delete runs first, then history, then the license decrease.
					cmd = CPUtilities.GetSqlStringCommand(database, "DELETE FROM ResourceRole WHERE ResourceId=@ResourceId And RoleId=@RoleId");
					cmd.Connection = m_tx.Connection;
                    cmd.Transaction = m_tx;

					database.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(resourceId));
					database.AddInParameter(cmd, "@RoleId", DbType.Guid, new Guid(roleId));

                    result += cmd.ExecuteNonQuery();
					cmd.Parameters.Clear();

					if (securityTracking)
					{
						// Status "DEL" marks a removal in the role history row.
						generateResRoleHistory("DEL", m_tx);
					}

					// If this is a floating role, update the license
					if( CountLicense )
					{
						// A non-empty result is the "110|" message from updateRoleLicense. It is
						// thrown after the delete has already run in m_tx.
						sReturnValue = updateRoleLicense( new Guid( roleId ), false ) ;
						if( sReturnValue.Length > 0 )
						{
							throw new LicenseException( sReturnValue );
						}
					}
					break;

				case "ADD_ROLE":
					// If this is a floating role, update the license
					if( CountLicense )
					{
						// The license is increased before the insert. When CountLicense is false,
						// sReturnValue stays empty and the insert runs without any license change.
						sReturnValue = updateRoleLicense( new Guid( roleId ), true ) ;
					}			
					if(sReturnValue.Length == 0 )
					{
                        cmd = CPUtilities.GetSqlStringCommand(database, "INSERT INTO ResourceRole (ResourceId, RoleId, Signature) VALUES (@ResourceId, @RoleId, @Signature)");
                        cmd.Connection = m_tx.Connection;
                        cmd.Transaction = m_tx;

						database.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(resourceId));
						database.AddInParameter(cmd, "@RoleId", DbType.Guid, new Guid(roleId));
						// Type 3 signs the formatted resource Guid together with the formatted
						// role Guid.
						database.AddInParameter(cmd, "@Signature", DbType.String, createSignature(resourceId, 3, roleId));

                        result += cmd.ExecuteNonQuery();
						cmd.Parameters.Clear();

						if (securityTracking)
						{
							// Status "NEW" marks an addition in the role history row.
							generateResRoleHistory("NEW", m_tx);
						}
					}
					else
					{
						throw new LicenseException( sReturnValue );
					}
					break;

				case "UPDATE_ROLE_LICENSE":
					// If this is a floating role, update the license
					sReturnValue = updateRoleLicense( new Guid( roleId ), increase ) ;
					if( sReturnValue.Length > 0 )
					{
						throw new LicenseException( sReturnValue );
					}					
					break;

				case "SIGNATURE":
					// The return value is not used here, because createSignature also stores the
					// signature in ReturnValue.
					createSignature(resourceId, Convert.ToInt16( code2 ), code1);
					break;

				case "UPDATE_RESOURCE_LICENSES":
                    cmd = CPUtilities.GetSqlStringCommand(database, QUERY_GET_RESOURCE_FEAT);
                    // We do not need explicit transaction here

					database.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(resourceId));
					using (var data = new CPSafeDataReader(database.ExecuteReader(cmd)))
					{
						while (data.Read())
						{
							// The check below is a case-sensitive match on "BUL".
							string featureCode = data.GetString(0);
							if (featureCode.Equals("BUL"))
							{
								continue; // Should never update BUL because this query will not return the roles BUL is licensed to
							}
							// update license databaset
							nReturnVal = UpdateFeatureLicense(featureCode, increase);
							// Each code that changes successfully is recorded once. The first
							// refusal throws "111|" with that code, and counts already changed for
							// earlier codes stay changed.
							if (nReturnVal == -1)
							{
								if (!featuresLicenced.ContainsKey(featureCode))
								{
									featuresLicenced.Add(featureCode, increase);
								}
							}
							else
							{
								throw new LicenseException("111|" + featureCode);
							}
						}
					} // reader for GET_RESOURCE_FEAT disposed here
					break;

				case "RESOURCE_SECURITY":
					// The first history row for a resource gets 'INI' in its last column, and
					// later rows get NULL. getdate() stamps the database server's time, and VALUES
					// without a column list depends on the table's column order.
					sqlStr.Append("IF EXISTS (SELECT 2 FROM ResourceSecurityHistory WHERE ResourceId=@ResourceId) ");
					sqlStr.Append("    INSERT INTO ResourceSecurityHistory VALUES (@ResourceSecurityHistoryId, @ResourceId, getdate(), @CreatedBy, NULL) ");
					sqlStr.Append("ELSE ");
					sqlStr.Append("    INSERT INTO ResourceSecurityHistory VALUES (@ResourceSecurityHistoryId, @ResourceId,  getdate(), @CreatedBy, 'INI') ");

					cmd = CPUtilities.GetSqlStringCommand(database, sqlStr.ToString());
                    cmd.Connection = m_tx.Connection;
                    cmd.Transaction = m_tx;
					database.AddInParameter(cmd, "@ResourceSecurityHistoryId", DbType.Guid, new Guid(historyId));
					database.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(resourceId));
					// The LoggedInUser entry in the CSLA global context must hold a Guid string,
					// or new Guid throws.
					database.AddInParameter(cmd, "@CreatedBy", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
					cmd.ExecuteNonQuery();

					// nReturnVal is not changed in this branch, so iReturnValue is always "-1"
					// here.
					iReturnValue = nReturnVal.ToString();
					break;

				case "GET_ROLE_FEATURES" :
					string sFeatures = "";
					cmd = CPUtilities.GetSqlStringCommand(database, "SELECT FeatureCode FROM RoleFeature WITH (NOLOCK) WHERE RoleId=@RoleId") ;
					// The role id is parsed before the query is built, so a bad id throws a
					// FormatException.
					database.AddInParameter(cmd, "@RoleId", DbType.Guid, new Guid( roleId ) ) ;
					if (cmd != null)
					{
						using (var reader = new CPSafeDataReader(database.ExecuteReader(cmd)))
						{
							// The reader is already open, so disposing the command here does not
							// end the read loop.
							cmd.Dispose();
							while (reader.Read())
							{
								// Each code is followed by "|", so the result always ends in "|"
								// unless it is empty.
								sFeatures = sFeatures + reader.GetString(0) + "|";
							}
						}
					}
					ReturnValue = sFeatures;
					// Always "-1", because this branch never changes nReturnVal.
					iReturnValue = nReturnVal.ToString();
					found = true ;
					break;
				
				case "GET_SPEC_FEATURES" :
					string sSpecFeatures = "";
                    // Same code list as relevantFeatures in FindUsedFeatureCount.
                    const string QUERY_GET_SPEC_FEATURES =
                        @"SELECT FeatureCode 
                        FROM FT_GetResourceFeature(@ResourceId) 
                        WHERE FeatureCode IN (
                            'CRE',
                            'URE',
                            'MRE',
                            'VRE',
                            'API',
                            'VCI',
                            'MQF',
                            'VQF',
                            'MRF',
                            'VRF',
                            'MAC',
                            'VAC',
                            'SMA'
                        );";
                    // The query filters FT_GetResourceFeature's output by this fixed list.
                    cmd = CPUtilities.GetSqlStringCommand(database, QUERY_GET_SPEC_FEATURES);
					database.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid( resourceId ) ) ;
					if (cmd != null)
					{
						using (var reader = new CPSafeDataReader(database.ExecuteReader(cmd)))
						{
							cmd.Dispose();
							while (reader.Read())
							{
								sSpecFeatures = sSpecFeatures + reader.GetString(0) + "|";
							}
						}
					}
					ReturnValue = sSpecFeatures;
					found = true ;
					break;
				
			}
            // Disposes the last command any branch created. Branches that built no command leave
            // cmd null.
            cmd?.Dispose();
            // The cache key is the resource Guid, re-parsed and written in upper-case hyphenated
            // form. "{abc...}" and "ABC..." therefore both remove the same entry.
            if (result > 0)
            {
                MemCache.CacheRemove(new Guid(resourceId).ToString().ToUpper(), CacheRegion.Security, true);
            }
        }
		
		
		
		/// <summary>
		/// Update the feature license count
		/// </summary>
		internal int UpdateFeatureLicense(string featureCode, bool increase)
		{
			// Returns -1 on success and 0 otherwise. An increase goes ahead only when MaxUsage
			// returns 0 and ModifyUsage by 1 then returns 0. A decrease needs only ModifyUsage by
			// 1 to return 0. For example, an increase where MaxUsage returns 3 returns 0, and the
			// callers then throw a LicenseException.
			int nUsageRslt;
			CPLicenses cpLicense = new CPLicenses();
			int nReturnVal = 0;
			if (increase)
			{
				if (cpLicense.MaxUsage(featureCode) == 0)
				{
					if (cpLicense.ModifyUsage(featureCode, 1, increase) == 0)
					{
						nReturnVal = -1;
					}
				}
			}
			else
			{
				nUsageRslt = cpLicense.ModifyUsage(featureCode, 1, increase);
				if (nUsageRslt == 0)
				{
					nReturnVal = -1;
				}
			}

			return nReturnVal;
		}

		/// <summary>
		/// Returns true when any role assigned to this resource lists the feature. It runs on its
		/// own connection with NOLOCK, so it also reads rows not yet committed by other
		/// transactions.
		/// </summary>
		internal bool ResourceFeatureInRoles(string featureCode)
		{
			bool found = false;
            var database = CPUtilities.CreateDatabase();
			DbCommand cmd = null ;
            StringBuilder sqlStr = new StringBuilder();

            sqlStr.Append("SELECT o.ResourceId From ResourceRole o with(nolock) ");
            sqlStr.Append("INNER JOIN RoleFeature f with(nolock) on o.RoleId = f.RoleId ");
            sqlStr.Append("WHERE o.ResourceId = @ResourceId And f.FeatureCode = @FeatureCode");

			cmd = CPUtilities.GetSqlStringCommand(database, sqlStr.ToString() );

			database.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(resourceId));
			database.AddInParameter(cmd, "@FeatureCode", DbType.String, featureCode);

            // Only the existence of a first row matters, so the reader stops after one Read.
            if (cmd == null) return false;
            using (var reader = new CPSafeDataReader(database.ExecuteReader(cmd)))
            {
                if (reader.Read())
                {
                    found = true;
                }
            }

            return found;
        }
		
		/// <summary>
		/// Update the role count
		/// </summary>
		private string updateRoleLicense(Guid roleId, bool increase )
		{
			// Calls GetLicensesByUserByRole with resourceId as @UserId and adjusts the license of
			// each returned feature code. The first refusal stops the loop and returns "110|" +
			// role Guid + "|" + code, and counts changed before it stay changed. If the procedure
			// returns no rows, nUsageRslt stays 0: the method returns an empty string, so callers
			// go ahead, while iReturnValue becomes "110".
			int nUsageRslt = 0 ;
			string sReturnValue = string.Empty ;
            var database = CPUtilities.CreateDatabase();
			DbCommand cmd = CPUtilities.GetStoredProcCommand(database, "GetLicensesByUserByRole");

			database.AddInParameter(cmd, "@UserId", DbType.Guid, new Guid( resourceId ));
			database.AddInParameter(cmd, "@RoleId", DbType.Guid, roleId );

            using (var reader = new CPSafeDataReader(database.ExecuteReader(cmd)))
            {
                while (reader.Read())
                {
                    string sFeatCode = reader.GetString(0);
                    nUsageRslt = this.UpdateFeatureLicense(sFeatCode, increase);
                    if (nUsageRslt != -1)
                    {
                        sReturnValue = "110|" + roleId + "|" + reader.GetString(0);
                        break;
                    }
                    else
                    {
                        // Each successful change is recorded in the shared dictionary, keeping the
                        // first direction seen for a code.
                        if (!featuresLicenced.ContainsKey(sFeatCode))
                        {
                            featuresLicenced.Add(sFeatCode, increase);
                        }
                    }
                }
            }
			// "110" marks a refused or empty run, and "-1" marks that the last processed code
			// succeeded.
			if( nUsageRslt != -1 )
				iReturnValue = "110" ;
			else
				iReturnValue = nUsageRslt.ToString() ;
			
			return sReturnValue ;
		}
		
		/// <summary>
		/// Generate an entry to the resource history table indicating a role change
		/// </summary>
		private void generateResRoleHistory(string Status, DbTransaction trx)
		{
            // The history command always uses m_tx, so it commits together with the role row it
            // describes.
            var database = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(database, "GenerateResRoleHistory"))
            {
                cmd.Connection = m_tx.Connection;
                cmd.Transaction = m_tx;

                // An empty historyId is sent as DBNull, while a null one reaches new Guid and
                // throws.
                if (historyId == string.Empty)
                    database.AddInParameter(cmd, "@HistoryId", DbType.Guid, DBNull.Value);
                else
                    database.AddInParameter(cmd, "@HistoryId", DbType.Guid, new Guid(historyId));

                database.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(resourceId));

                // An empty roleId or Status is likewise sent as DBNull.
                if (roleId == string.Empty)
                    database.AddInParameter(cmd, "@RoleId", DbType.Guid, DBNull.Value);
                else
                    database.AddInParameter(cmd, "@RoleId", DbType.Guid, new Guid(roleId));

                if (Status == string.Empty)
                    database.AddInParameter(cmd, "@Status", DbType.String, DBNull.Value);
                else
                    database.AddInParameter(cmd, "@Status", DbType.String, Status);

                cmd.ExecuteNonQuery();
            }
		}

		private void generateResFeatureHistory(bool addFeature)
		{
			if (string.IsNullOrWhiteSpace(historyId))
				return;

            var database = CPUtilities.CreateDatabase();
			DbCommand cmd = CPUtilities.GetStoredProcCommand(database, "GenerateResFeatureHistory");

            cmd.Connection = m_tx.Connection;
            cmd.Transaction = m_tx;

            database.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(resourceId));
			database.AddInParameter(cmd, "@FeatureCode", DbType.String, codeId);
			database.AddInParameter(cmd, "@History", DbType.Guid, new Guid(historyId));
			// The acting user comes from the LoggedInUser entry of the CSLA global context, which
			// must hold a Guid string.
			database.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
			database.AddInParameter(cmd, "@Action", DbType.Boolean, addFeature);

			cmd.ExecuteNonQuery();
		}


		/// <summary>
		/// The signing key is derived from the formatted, upper-cased registration key. The signed
		/// text depends on iType: 1 gives registration key|resource|part, 2 gives resource|part,
		/// and 3 gives resource|part with the part formatted as a Guid. An empty registration key
		/// or any other iType yields an empty signature, and the result is stored in ReturnValue as
		/// well as returned.
		/// </summary>
		private string createSignature(string resourceId, int iType, string sPartKey)
		{
			string sSignature = string.Empty;
			string sKey = string.Empty;
			Crypto objCrypto = new Crypto();

			string sRegKey = GetRegistrationKey();

			// GenerateKey runs before the length check, so it is called even when the registration
			// key is empty.
			objCrypto.GenerateKey(Albezo.CommonServices.Utility.FormatGuid(sRegKey, false).ToUpper());

			if (sRegKey.Length > 0)
			{
				if (iType == 1)
				{
					sKey = Albezo.CommonServices.Utility.FormatGuid(sRegKey, false).ToUpper() + "|" + Albezo.CommonServices.Utility.FormatGuid(resourceId, false).ToUpper() + "|" + sPartKey;
				}
				else if (iType == 2)
				{
					sKey = Albezo.CommonServices.Utility.FormatGuid(resourceId, false).ToUpper() + "|" + sPartKey;
				}
				else if (iType == 3)
				{
					sKey = Albezo.CommonServices.Utility.FormatGuid(resourceId, false).ToUpper() + "|" + Albezo.CommonServices.Utility.FormatGuid(sPartKey, false).ToUpper();
				}

				if (sKey.Length > 0)
				{
					sSignature = objCrypto.GenerateSignature(sKey);
				}
			}

			ReturnValue = sSignature;
			return ReturnValue;
		}
		
		/// <summary>
		/// Reads the first RegistrationKey row without a transaction. It returns an empty string
		/// when the table has no rows or no command could be built.
		/// </summary>
		private string GetRegistrationKey()
		{
			string sRegistrationKey = string.Empty ;
            var database = CPUtilities.CreateDatabase();
            DbCommand cmd = null;

			cmd = CPUtilities.GetSqlStringCommand(database, "SELECT RegistrationKey from Registration WITH (NOLOCK)");

			if (cmd != null)
			{
				using (var reader = new CPSafeDataReader(database.ExecuteReader(cmd)))
				{
					if (reader.Read())
					{
						sRegistrationKey = reader.GetValue("RegistrationKey").ToString();
					}
				}
			}
			return sRegistrationKey	;
		}

        #endregion       
	}
}
