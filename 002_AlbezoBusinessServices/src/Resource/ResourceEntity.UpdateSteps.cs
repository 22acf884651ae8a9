/*
 * Writes parts of a resource record, which are payroll figures, organizational links, resource
 * manager restrictions, workforce planning criteria members, primary function and workgroup
 * history. Every write step runs on the caller's DbTransaction. Each write method creates a
 * Database, builds a SQL text or stored procedure command, attaches it to tx.Connection and tx,
 * binds values read from the object's properties, and executes it. GetCurrentReportsTo and
 * GetCurrentWorkgroup only read, through db.ExecuteReader on commands not bound to tx, and return
 * their answers through ref parameters. The criteria-member prune reads
 * ResourceManagerRestriction, so its outcome depends on whether the restriction rows were
 * rewritten earlier in the same transaction.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
//End Namespaces
namespace Albezo.BusinessServices.Resource
{
    /// <summary>
    /// This is the Generated Business Object class for ResourceEntity, which inherits from CPBusinessBase.
    /// </summary>
    public partial class ResourceEntity : CPBusinessBase<ResourceEntity>, IPropertyTracking, IMetadata
    {
        #region Business Methods
        #region Methods
        /// <summary>
        /// Updates the four payroll hour figures and the audit columns for this resource's
        /// ResourcePayroll row. If no row has this ResourceId, the statement affects zero rows and
        /// nothing is inserted.
        /// </summary>
        private void UpdatePayrollConfidential(DbTransaction tx)
        {
            Database db = CPUtilities.CreateDatabase();
            StringBuilder sqlCommand = new StringBuilder();
            Guid resourceId = ReadProperty(ResourceIdProperty);

            sqlCommand.Append(@"UPDATE ResourcePayroll ");
            sqlCommand.Append(@"SET AnnualVacationHours=@AnnualVacationHours, HolidayCarryOver=@HolidayCarryOver, ");
            sqlCommand.Append(@"AnnualTargetHours=@AnnualTargetHours, LieuTimeCarryOver=@LieuTimeCarryOver, ");
            // UpdatedOn takes the database server's clock, while UpdatedBy comes from the object.
            sqlCommand.Append(@"UpdatedBy = @UpdatedBy, UpdatedOn = GetDate() ");
            sqlCommand.Append(@"WHERE ResourceId = @ResourceId ");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sqlCommand.ToString()))
            {
                // Binding both the connection and the transaction makes this statement commit or
                // roll back together with the other steps run on tx.
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@AnnualVacationHours", DbType.Decimal, ReadProperty(annualVacationHoursProperty));
                db.AddInParameter(cmd, "@HolidayCarryOver", DbType.Decimal, ReadProperty(holidayCarryOverProperty));
                db.AddInParameter(cmd, "@AnnualTargetHours", DbType.Decimal, ReadProperty(annualTargetHoursProperty));
                db.AddInParameter(cmd, "@LieuTimeCarryOver", DbType.Decimal, ReadProperty(lieuTimeCarryOverProperty));
                db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);

                cmd.ExecuteNonQuery();
            }
            // Evicts the cached resource info for this resource, keyed by CacheKeys.ResInfo
            // followed by the resource Guid, so later reads reload the new payroll values from the
            // database. This runs only after ExecuteNonQuery returns; if that call throws, the
            // cache entry stays.
            MemCache.CacheRemove(string.Format("{0}{1}", CacheKeys.ResInfo, resourceId), CacheRegion.ReadOnlyData, true);
        }
        /// <summary>
        /// Calls UpdateResOrganizationInfo with the three changed flags alongside the new
        /// reports-to, time approver and expense approver ids, all sharing one effective date.
        /// </summary>
        private void UpdateResourceOrganizationalInfo(DbTransaction tx)
        {
            Database db = CPUtilities.CreateDatabase();

            DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "UpdateResOrganizationInfo");
            cmd.Connection = tx.Connection;
            cmd.Transaction = tx;

            db.AddInParameter(cmd, "@ReportsToChanged", DbType.Boolean, ReadProperty(ReportsToChangedProperty));
            db.AddInParameter(cmd, "@primaryTimeApproverChanged", DbType.Boolean, ReadProperty(primaryTimeApproverChangedProperty));
            db.AddInParameter(cmd, "@primaryExpenseApproverChanged", DbType.Boolean, ReadProperty(primaryExpenseApproverChangedProperty));
            db.AddInParameter(cmd, "@EffectiveDate", DbType.DateTime, ReadProperty(OrganizationalInfoEffectiveDateProperty));
            // Each relation is an identity field; only its Id Guid is sent, not the whole field.
            db.AddInParameter(cmd, "@ReportsTo", DbType.Guid, ReadProperty(reportsToProperty).Id);
            db.AddInParameter(cmd, "@TimeApproverId", DbType.Guid, ReadProperty(timeApproverProperty).Id);
            db.AddInParameter(cmd, "@ExpenseApproverId", DbType.Guid, ReadProperty(expenseApproverProperty).Id);
            db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));
            db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);

            cmd.ExecuteNonQuery();
        }
        /// <summary>
        /// Rewrites this resource's manager restriction settings by deleting the existing rows and
        /// inserting one new row. The row is inserted only when restriction is switched on.
        /// </summary>
        private void UpdateResourceAssignmentRestrictions(DbTransaction tx)
        {
            Database db = CPUtilities.CreateDatabase();
            StringBuilder sqlCommand = new StringBuilder(500);

            sqlCommand.Append(@"DELETE ResourceManagerRestriction WHERE RMresourceId = @RMResourceId; ");
            // Example: with RestrictResources false, only the DELETE takes effect, so no
            // restriction row remains for this manager. With it true, exactly one row holding the
            // three flags is inserted.
            sqlCommand.Append(@"IF @RestrictResources = 0x1 ");
            sqlCommand.Append(@"INSERT INTO ResourceManagerRestriction(RMResourceId, RestrictResources, IncludeExemptResources, IncludeChildWorkgroup) ");
            sqlCommand.Append(@"SELECT @RMResourceId, @RestrictResources, @IncludeExemptResources, @IncludeChildWorkgroups; ");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sqlCommand.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                db.AddInParameter(cmd, "@RestrictResources", DbType.Boolean, ReadProperty(ResourceManagerRestrictResourcesProperty));
                db.AddInParameter(cmd, "@IncludeExemptResources", DbType.Boolean, ReadProperty(ResourceManagerIncludeExemptResourcesProperty));
                db.AddInParameter(cmd, "@IncludeChildWorkgroups", DbType.Boolean, ReadProperty(ResourceManagerIncludeChildWorkgroupProperty));
                db.AddInParameter(cmd, "@RMResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));

                cmd.ExecuteNonQuery();
            }

        }
        /// <summary>
        /// Deletes this manager's workforce planning criteria members that fall outside the
        /// manager's current restrictions. A resource member has MemberType 'r' and a workgroup
        /// member has MemberType 'w'. Only rows whose ResourceManagerId is this resource are
        /// touched.
        /// </summary>
        private void RemoveRestrictedResourcesWorkgroupsFromWorkforceSettings(DbTransaction tx)
        {
            Database db = CPUtilities.CreateDatabase();
            // With IncludeChildWorkgroup set, a workgroup member is kept if it is a restricted
            // workgroup or a child of one through WorkgroupRelation. A resource member is kept if
            // it is a restricted resource or a non-historical member of a workgroup whose parent
            // is restricted. Otherwise the ELSE branch runs, where workgroups must be restricted
            // directly and resources must be restricted directly or be non-historical members of a
            // restricted workgroup. With no restriction row at all, the ELSE branch runs too.
            string strSQL = @"IF EXISTS
                        (
                            SELECT TOP 1 1
                            FROM ResourceManagerRestriction WITH (NOLOCK)
                            WHERE RMResourceId = @RMResourceId
                                  AND IncludeChildWorkgroup = 0x1
                        )
                            BEGIN
                        --Resource
                                DELETE [WorkforcePlanning].CriteriaMembers
                                FROM [WorkforcePlanning].CriteriaMembers wcm
                                WHERE NOT EXISTS
                        (
                            SELECT TOP 1 1
                            FROM ResourceManagerResourceRestriction rmr WITH (NOLOCK)
                            WHERE rmr.ResourceId = wcm.MemberId
                            UNION
                            SELECT TOP 1 1
                            FROM Resources r WITH (NOLOCK)
                                 INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON wm.ResourceId = r.ResourceId
                                 INNER JOIN WorkgroupRelation wr WITH (NOLOCK) ON wr.ChildWorkgroupID = wm.WorkgroupId
                                 INNER JOIN ResourceManagerWorkgroupRestriction rmwr WITH (NOLOCK) ON rmwr.WorkgroupId = wr.ParentWorkgroupID
                            WHERE r.ResourceId = wcm.MemberId
                                  AND wm.Historical = 0x0
                        )
                            AND wcm.ResourceManagerId = @RMResourceId
                            AND wcm.MemberType = 'r';

                        --Workgroup
                                DELETE [WorkforcePlanning].CriteriaMembers
                                FROM [WorkforcePlanning].CriteriaMembers wcm WITH (NOLOCK)
                                WHERE NOT EXISTS
                        (
                            SELECT TOP 1 1
                            FROM ResourceManagerWorkgroupRestriction rmwr WITH (NOLOCK)
                            WHERE rmwr.WorkgroupId = wcm.MemberId
                            UNION
                            SELECT TOP 1 1
                            FROM ResourceManagerWorkgroupRestriction rmwr WITH (NOLOCK)
                                 INNER JOIN WorkgroupRelation wr WITH (NOLOCK) ON rmwr.WorkgroupId = wr.ParentWorkgroupID
                            WHERE wr.ChildWorkgroupID = wcm.MemberId
                        )
                            AND wcm.ResourceManagerId = @RMResourceId
                            AND wcm.MemberType = 'w';
                            END;
                         ELSE
                            BEGIN
                                DELETE [WorkforcePlanning].CriteriaMembers
                                FROM [WorkforcePlanning].CriteriaMembers wcm
                                WHERE NOT EXISTS
                        (
                            SELECT TOP 1 1
                            FROM ResourceManagerResourceRestriction rmr WITH (NOLOCK)
                            WHERE rmr.ResourceId = wcm.MemberId

                            UNION

                            SELECT TOP 1 1
                            FROM Resources r WITH (NOLOCK)
                                 INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON wm.ResourceId = r.ResourceId
                                 INNER JOIN ResourceManagerWorkgroupRestriction rmwr WITH (NOLOCK) ON rmwr.WorkgroupId = wm.WorkgroupId
                            WHERE r.ResourceId = wcm.MemberId
                                  AND wm.Historical = 0x0
                        )
                                      AND wcm.ResourceManagerId = @RMResourceId
                                      AND wcm.MemberType = 'r';

                                DELETE [WorkforcePlanning].CriteriaMembers
                                FROM [WorkforcePlanning].CriteriaMembers wcm WITH (NOLOCK)
                                WHERE NOT EXISTS
                        (
                            SELECT TOP 1 1
                            FROM ResourceManagerWorkgroupRestriction rmwr WITH (NOLOCK)
                            WHERE rmwr.WorkgroupId = wcm.MemberId
                        )
                                      AND wcm.ResourceManagerId = @RMResourceId
                                      AND wcm.MemberType = 'w';
                            END;";
            using (var cmd = CPUtilities.GetSqlStringCommand(db, strSQL.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                // The single parameter serves as both the restriction lookup key and the
                // ResourceManagerId filter in every DELETE.
                db.AddInParameter(cmd, "@RMResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));
                cmd.ExecuteNonQuery();
            }
        }
        /// <summary>
        /// Calls UpdatePrimaryFunction to record the primary function for this resource from the Q
        /// effective date. A default date is filled in first when that date is missing.
        /// </summary>
        private void UpdatePrimaryFunction(DbTransaction tx)
        {
            Database db = CPUtilities.CreateDatabase();

            DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "UpdatePrimaryFunction");
            // Default date rule: an existing resource gets today, and a new resource gets its
            // HireDate if set, else today. Example: for a new resource with an empty HireDate, the
            // date becomes today. LoadProperty stores the default on the object, so later reads of
            // QEffectiveDateProperty see it too.
            if (ReadProperty(QEffectiveDateProperty) == null || ReadProperty(QEffectiveDateProperty).IsEmpty)
            {
                LoadProperty(QEffectiveDateProperty, !IsNew ? (SmartDate)DateTime.Today : (HireDate != null && !HireDate.IsEmpty ? HireDate : (SmartDate)DateTime.Today));
            }
            cmd.Connection = tx.Connection;
            cmd.Transaction = tx;

            db.AddInParameter(cmd, "@EffectiveDate", DbType.DateTime, ReadProperty(QEffectiveDateProperty).DBValue);
            db.AddInParameter(cmd, "@PrimaryFunctionId", DbType.Guid, ReadProperty(primaryFunctionProperty).DBValue);
            db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));
            db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);

            cmd.ExecuteNonQuery();
        }
        /// <summary>
        /// Calls UpdateWorkgroupHistoryMember with the given workgroup ids, member type, effective
        /// date and Updated flag. ResourceId is taken from the object.
        /// </summary>
        private void UpdateWorkgroupHistoryMember(DbTransaction tx, Guid GWGid, Guid WGId, Guid resId, string sType, DateTime dEffectiveDate, bool Updated)
        {
            // UpdatedBy is overwritten with the logged-in user before binding. The GlobalContext
            // entry LoggedInUser must be present and hold a Guid string, or the Guid constructor
            // throws.
            LoadProperty(UpdatedByProperty, new IdentityField<System.Nullable<System.Guid>>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            Database db = CPUtilities.CreateDatabase();

            DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "UpdateWorkgroupHistoryMember");
            cmd.Connection = tx.Connection;
            cmd.Transaction = tx;
            // A 600-second timeout gives this procedure far more time than other commands here.
            cmd.CommandTimeout = 600;

            db.AddInParameter(cmd, "@GlobalWorkgroupId", DbType.Guid, GWGid);
            db.AddInParameter(cmd, "@WorkgroupId", DbType.Guid, WGId);
            db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));
            db.AddInParameter(cmd, "@WorkgroupHistoryMemberType", DbType.String, sType);
            db.AddInParameter(cmd, "@EffectiveDate", DbType.DateTime, dEffectiveDate);
            db.AddInParameter(cmd, "@Updated", DbType.Boolean, Updated);
            db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);

            cmd.ExecuteNonQuery();
        }
        /// <summary>
        /// Returns through ReportsTo the manager in effect for this resource at the organizational
        /// info effective date.
        /// </summary>
        private void GetCurrentReportsTo(ref Guid ReportsTo)
        {

            Database db = CPUtilities.CreateDatabase();
            SqlConnection conn = (SqlConnection)db.CreateConnection();

            StringBuilder strSQL = new StringBuilder();
            DbCommand cmd = null;
            CPSafeDataReader dr = null;

            // For a date of today or earlier, the answer is the ReportsTo value the object was
            // loaded with, not any edited value. A null original Id becomes Guid.Empty.
            if (ReadProperty(OrganizationalInfoEffectiveDateProperty) <= DateTime.Today)
            {
                ReportsTo = ((IdentityField<System.Nullable<System.Guid>>)this.OriginalValues["ReportsTo"].Value).Id.GetValueOrDefault();
            }
            else
            {
                // Picks the latest ManagerChanges row on or before the effective date, comparing
                // dates only through F_DropTime. Example: with the effective date ten days ahead
                // and changes dated thirty days ago and five days ahead, the five-days-ahead row
                // wins.
                strSQL.Append("SELECT TOP 1 dbo.F_DropTime(EffectiveDate), ReportToId ");
                strSQL.Append("FROM ManagerChanges with(nolock) WHERE ResourceId=@ResourceId ");
                strSQL.Append("AND dbo.F_Droptime(EffectiveDate)<= dbo.F_Droptime(@EffectiveDate) ORDER BY EffectiveDate DESC ");

                cmd = CPUtilities.GetSqlStringCommand(db, strSQL.ToString());
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));
                db.AddInParameter(cmd, "@EffectiveDate", DbType.DateTime, ReadProperty(OrganizationalInfoEffectiveDateProperty));

                dr = new CPSafeDataReader(db.ExecuteReader(cmd));

                if (dr.Read())
                {
                    ReportsTo = dr.GetGuid("ReportToId");
                }
                else
                {
                    // With no change recorded on or before that date, the result is Guid.Empty.
                    ReportsTo = System.Guid.Empty;
                }
            }
            // The reader and command exist only when the query branch ran, hence the
            // null-conditional disposal.
            dr?.Dispose();
            cmd?.Dispose();
            conn?.Dispose();
        }
        /// <summary>
        /// Finds a workgroup pair and a type code for this resource through the ref parameters. The
        /// mode i and the effective date choose among three lookups. A lookup that finds no row
        /// leaves GWgId and WgId as passed in.
        /// </summary>
        private void GetCurrentWorkgroup(ref Guid GWgId, ref Guid WgId, ref string wgType, int i)
        {
            Database db = CPUtilities.CreateDatabase();
            SqlConnection conn = (SqlConnection)db.CreateConnection();

            StringBuilder strSQL = new StringBuilder();
            DbCommand cmd = null;
            CPSafeDataReader dr = null;

            // The ELSE branch runs only when i is 1 and the effective date is today or earlier.
            // Any other i, or a future date, takes this branch.
            if (i != 1 || !(ReadProperty(OrganizationalInfoEffectiveDateProperty) <= DateTime.Today))
            {
                // Mode 0 takes the latest history row marked Updated with an effective date up to
                // today. It sets only the ids and leaves wgType untouched.
                if (i == 0)
                {
                    strSQL.Append("SELECT TOP 1 dbo.F_DropTime(EffectiveDate), GlobalWorkgroupid, Workgroupid ");
                    strSQL.Append("FROM workgrouphistorymember with(nolock) WHERE ResourceId=@ResourceId ");
                    strSQL.Append("AND Updated= 0x1 and dbo.F_DropTime(EffectiveDate) <= dbo.F_DropTime(getdate()) ORDER BY EffectiveDate DESC ");
                    cmd = CPUtilities.GetSqlStringCommand(db, strSQL.ToString());
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));

                    dr = new CPSafeDataReader(db.ExecuteReader(cmd));
                    if (dr.Read())
                    {
                        GWgId = dr.GetGuid("GlobalWorkgroupid");
                        WgId = dr.GetGuid("Workgroupid");
                    }
                }
                else
                {
                    // Every other mode reaching here reads the latest history row on or before the
                    // effective date. It also reads the member type so a transfer can be told from
                    // a first assignment.
                    strSQL.Append("SELECT TOP 1 dbo.F_DropTime(EffectiveDate), GlobalWorkgroupid, Workgroupid, WorkgroupHistoryMemberType ");
                    strSQL.Append("FROM workgrouphistorymember with(nolock) WHERE ResourceId=@ResourceId ");
                    strSQL.Append("AND dbo.F_Droptime(EffectiveDate)<= dbo.F_Droptime(@EffectiveDate) ORDER BY EffectiveDate DESC ");

                    cmd = CPUtilities.GetSqlStringCommand(db, strSQL.ToString());
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));
                    db.AddInParameter(cmd, "@EffectiveDate", DbType.DateTime, ReadProperty(OrganizationalInfoEffectiveDateProperty));

                    dr = new CPSafeDataReader(db.ExecuteReader(cmd));
                    if (dr.Read())
                    {
                        // Example: if the latest row's type is "uns", the result is "act". Any
                        // other stored type gives "trf".
                        if (dr.GetString("WorkgroupHistoryMemberType") == "uns")
                        {
                            wgType = "act";
                        }
                        else
                        {
                            wgType = "trf";
                        }
                        GWgId = dr.GetGuid("GlobalWorkgroupid");
                        WgId = dr.GetGuid("Workgroupid");
                    }
                    else
                    {
                        // With no history row on or before the date, the resource is treated as an
                        // activation.
                        wgType = "act";
                    }
                }
            }
            else
            {
                // A new resource has no prior workgroup, so this is always an activation.
                if (IsNew)
                {
                    wgType = "act";
                }
                else
                {
                    // The ids returned are the loaded (original) workgroup values. The query below
                    // only checks whether any updated history row exists.
                    WgId = ((IdentityField<System.Guid>)this.OriginalValues["WorkgroupId"].Value).Id;
                    GWgId = (System.Guid)this.OriginalValues["GlobalWorkgroupId"].Value;

                    //Select the most recent effective date less than today's effective date
                    string strCql = @"SELECT TOP 1 dbo.F_DropTime(EffectiveDate), GlobalWorkgroupid, Workgroupid 
                                FROM workgrouphistorymember with(nolock) WHERE ResourceId=@ResourceId 
                                AND Updated= 0x1 and dbo.F_DropTime(EffectiveDate) <= dbo.F_DropTime(getdate()) 
                                ORDER BY EffectiveDate DESC ";
                    Guid workgroupId = Guid.Empty;
                    Guid globalWorkgroupId = Guid.Empty;
                    cmd = CPUtilities.GetSqlStringCommand(db, strCql.ToString());
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));
                    dr = new CPSafeDataReader(db.ExecuteReader(cmd));
                    if (dr.Read())
                    {
                        globalWorkgroupId = dr.GetGuid("GlobalWorkgroupid");
                        workgroupId = dr.GetGuid("Workgroupid");
                    }
                    // If no updated history row exists up to today, the result is "act". Otherwise
                    // it is "trf" only when both original ids are non-empty, else "act".
                    if (globalWorkgroupId.Equals(System.Guid.Empty) && workgroupId.Equals(System.Guid.Empty))
                    {
                        wgType = "act";
                    }
                    else if (!WgId.Equals(System.Guid.Empty) && !GWgId.Equals(System.Guid.Empty))
                    {
                        wgType = "trf";
                    }
                    else
                    {
                        wgType = "act";
                    }
                }
            }

            // Only the lookup that ran created a reader and command, so each is disposed only if
            // set.
            dr?.Dispose();
            cmd?.Dispose();
            conn?.Dispose();
        }
        #endregion //Methods
        #endregion //Business Methods
    }
}
