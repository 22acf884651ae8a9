/*
 * Runs one of several read-only expense lookups or validations against the database and hands the
 * answers back in its own properties. Each public static method builds a new instance, stores its
 * arguments in the private parm fields together with a commandType, and passes the instance to
 * Csla.DataPortal.Execute, which calls DataPortal_Execute. That method chooses SQL text or a
 * stored procedure by commandType, binds the parm fields as named parameters, runs the query and
 * fills only the properties that belong to that lookup. Every other property keeps its default.
 * Callers read the result, usually Found plus a few values, from the returned instance.
 */
using System;
using System.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla.Serialization;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;

namespace Albezo.BusinessServices.Expense
{
    /// <summary>
    /// Marked Serializable because the data portal may carry the instance between client and
    /// server. Every input must therefore live in instance fields, not in locals of the factory
    /// methods.
    /// </summary>
    [Serializable]
    public class ExpenseCommand : CPCommandBase<ExpenseCommand>
	{
        /// <summary>
        /// Chooses the branch of DataPortal_Execute. Each factory method sets exactly one value, so
        /// an instance performs a single lookup.
        /// </summary>
        private enum ExpenseCommandType { GetWorkLocationAndCategoryDefaults,
                                          GetCustomerAndEngagementFromProject, 
                                          GetExpenseDefaults,
                                          GetExpenseTax,GetBillingOffice, 
                                          GetFedAudit,
					                      GetCaption,
                                          ValidateCanCreateExpenseAgainstProject,
                                          ValidateWorkLocAndCodeExist,
                                          ValidateIsExpenseEditable,
                                          ValidateIsCurrencySystemEnabled,
                                          HasRejectedExpense,
                                          HasUnsubmittedExpense};

        /// <summary>
        /// Bit values returned by ValidateWorkLocAndCodeExist. The SQL adds one row per value, so
        /// the result is a combination: 1+4 = 5 means the work location and the work code were both
        /// accepted. The two Dependency bits mean the location belongs to the group and the code
        /// belongs to the category.
        /// </summary>
        public enum WorkOptions { WorkLocationExist = 1, WorkLocationGroupExist = 2, WorkCodeExist= 4, WorkCodeCategoryExist=8, WorkLocationDependency=16, WorkCodeDependency=32 };

		private ExpenseCommandType commandType;
        /// <summary>
        /// Generic argument slots whose meaning depends on commandType. For example, parm1Guid is a
        /// project id for the project lookups but an engagement id for GetBillingOffice. The Guids
        /// start as Guid.Empty, which the work validation SQL treats as "not given".
        /// </summary>
        private Guid parm1Guid = Guid.Empty;
        private Guid parm2Guid = Guid.Empty;
        private Guid parm3Guid = Guid.Empty;
        private Guid parm4Guid = Guid.Empty;
		/// <summary>
		/// Read only by GetExpenseTax. For every other command it stays at default(DateTime), which
		/// is DateTime.MinValue.
		/// </summary>
		private DateTime parm1Date;
        /// <summary>
        /// Holds the entity name for GetCaption or the currency code for
        /// ValidateIsCurrencySystemEnabled. parm2String is read only by the Currency caption
        /// lookup.
        /// </summary>
        private string parm1String;
        private string parm2String;
		
        /// <summary>
        /// Set only by ValidateWorkLocAndCodeExist. It is 0 when the summed query returns NULL.
        /// </summary>
        public WorkOptions OutputWorkOptions { get; set; }

		public Guid ResourceId { get; set; }

		public Guid CustomerId { get; set; }

        public Guid EngagementId { get; set; }
		
		public Guid ProjectId { get; set; }

		public Guid BillingOfficeId{get;set;}

		public Boolean Billable { get; set; }

		public Boolean FedAudit{get;set;}

		public Boolean AllowExpenseOveride { get; set; }

		public Boolean AllowExpenseLocOverride { get; set; }

		public Guid WorklocationGroupId { get; set; }

		public Guid WorklocationId { get; set; }

		public Guid WorkcodeCategoryId { get; set; }

		public Guid WorkcodeId{get;set;}

		public string DefaultCurrency{get;set;}

		public Boolean EnableCurrency{get;set;}

		public Boolean EnableCurrencySystemLevel{get;set;}

        public Boolean FixedQuantity{get;set;}

		public Boolean FixedUnitCost{get;set;}

		public decimal Quantity { get; set; }

		public decimal UnitCost { get; set; }

		public Boolean EnableTax { get; set; }

		public Guid RecoverableTaxId { get; set; }

		public decimal Percentage { get; set; }

		public Boolean AutoCal { get; set; }

        public string TaxDescription{get;set;}

		/// <summary>
		/// True when the lookup found a row. The GetExpenseDefaults, GetExpenseTax and GetCaption
		/// branches never assign it, so it keeps its default for those commands.
		/// </summary>
		public bool Found { get; set; }

		/// <summary>
		/// Set to an empty string, never null, when the entity name is unknown or no row matches.
		/// </summary>
		public string Caption { get; set; }

		/// <summary>
		/// Returns defaults only when the project is in the resource's expenseable list with
		/// enableproject set and has a ProjectWorkDefaults row. Otherwise Found is false and the
		/// other properties keep their defaults.
		/// </summary>
		public static ExpenseCommand GetWorkLocationAndCategoryDefaults(Guid projectId, Guid resourceId)
		{
			return Csla.DataPortal.Execute<ExpenseCommand>(
				new ExpenseCommand 
                { 
                    commandType = ExpenseCommandType.GetWorkLocationAndCategoryDefaults,
                    parm1Guid=projectId,
				    parm2Guid=resourceId
                } 
				);
		}

		/// <summary>
		/// Found is false when no Project row has this id.
		/// </summary>
		public static ExpenseCommand GetCustomerAndEngagementFromProject(Guid projectId)
		{
			return Csla.DataPortal.Execute<ExpenseCommand>(
				new ExpenseCommand 
                { 
                    commandType = ExpenseCommandType.GetCustomerAndEngagementFromProject,
                    parm1Guid=projectId
                } 
				);
		}

        /// <summary>
        /// Both ids must match the same expensetype row. With no match the six default properties
        /// keep their initial values.
        /// </summary>
        public static ExpenseCommand GetExpenseDefaults(Guid categoryId, Guid typeId)
		{
			return Csla.DataPortal.Execute<ExpenseCommand>(
				new ExpenseCommand 
                { 
                    commandType = ExpenseCommandType.GetExpenseDefaults,
                    parm1Guid=categoryId,
				    parm2Guid=typeId
                } 
				);
		}

        /// <summary>
        /// Passes all five values to the ExpenseGetTax stored procedure and reads only the first
        /// row it returns.
        /// </summary>
        public static ExpenseCommand GetExpenseTax(Guid workLocationGroupId,Guid workLocationId,Guid category,Guid type,DateTime date)
		{
			return Csla.DataPortal.Execute<ExpenseCommand>(
				new ExpenseCommand 
                { 
                    commandType = ExpenseCommandType.GetExpenseTax,
                    parm1Guid=workLocationGroupId,
				    parm2Guid=workLocationId,
				    parm3Guid=category,
				    parm4Guid=type,
				    parm1Date=date
                } 
				);
		}

        /// <summary>
        /// Found is false when the engagement does not exist.
        /// </summary>
        public static ExpenseCommand GetBillingOffice(Guid engagementId)
		{
			return Csla.DataPortal.Execute<ExpenseCommand>(
				new ExpenseCommand 
                { 
                    commandType = ExpenseCommandType.GetBillingOffice,
                    parm1Guid=engagementId
                } 
				);
		}
		
		
		/// <summary>
		/// FedAudit is meaningful only when Found is true.
		/// </summary>
		public static ExpenseCommand GetFedAudit(Guid engagementId)
		{
			return Csla.DataPortal.Execute<ExpenseCommand>(
				new ExpenseCommand 
                { 
                    commandType = ExpenseCommandType.GetFedAudit,
                    parm1Guid=engagementId
                } 
				);
		}

		
        /// <summary>
        /// The entity name picks the table: Customer, Engagement, Project, ExpenseCategory or
        /// ExpenseType. Any other name gives an empty Caption without running a query.
        /// </summary>
        public static ExpenseCommand GetCaption(string entity,Guid id)
		{
			return Csla.DataPortal.Execute<ExpenseCommand>(
				new ExpenseCommand 
                { 
                    commandType = ExpenseCommandType.GetCaption,
                    parm1String=entity,
				    parm1Guid=id
                } 
				);
		}
		

        /// <summary>
        /// DataPortal_Execute binds the code only when entity is "Currency". For any other entity
        /// it binds parm1Guid, which this overload leaves at Guid.Empty.
        /// </summary>
        public static ExpenseCommand GetCaption(string entity,string code)
		{
			return Csla.DataPortal.Execute<ExpenseCommand>(
				new ExpenseCommand 
                { 
                    commandType = ExpenseCommandType.GetCaption,
                    parm1String=entity,
                    parm2String=code
                } 
				);
		}
		
        /// <summary>
        /// Found is true only when the expense is not on an expense report, is marked editable, and
        /// its own resource can still charge the given project.
        /// </summary>
        public static ExpenseCommand ValidateIsExpenseEditable(Guid expenseId,Guid projectId)
        {
            return Csla.DataPortal.Execute<ExpenseCommand>(
                new ExpenseCommand
                {
                    commandType = ExpenseCommandType.ValidateIsExpenseEditable,
                    parm1Guid = expenseId,
                    parm2Guid = projectId
                }
                );
        }

        /// <summary>
        /// Found is true when the project appears, enabled, among the resource's expenseable
        /// projects.
        /// </summary>
        public static ExpenseCommand ValidateCanCreateExpenseAgainstProject(Guid projectId,Guid resourceId)
        {
            return Csla.DataPortal.Execute<ExpenseCommand>(
                new ExpenseCommand
                {
                    commandType = ExpenseCommandType.ValidateCanCreateExpenseAgainstProject,
                    parm1Guid = projectId,
                    parm2Guid=resourceId
                }
                );
        }

        /// <summary>
        /// The arguments go to parm1 through parm4 in the order location, group, code, category,
        /// and each is bound to the matching SQL name. Swapping two arguments changes which table
        /// each id is checked against. Read the result from OutputWorkOptions.
        /// </summary>
        public static ExpenseCommand ValidateWorkLocAndCodeExist(Guid workLocationId, Guid workLocationGroupId, Guid workCodeId, Guid workCodeCategoryId)
        {
            return Csla.DataPortal.Execute<ExpenseCommand>(
                new ExpenseCommand
                {
                    commandType = ExpenseCommandType.ValidateWorkLocAndCodeExist,
                    parm1Guid=workLocationId,
                    parm2Guid=workLocationGroupId,
                    parm3Guid=workCodeId,
                    parm4Guid=workCodeCategoryId
                }
                );
        }

        /// <summary>
        /// Found is true when a non-deleted Currency row has this code.
        /// </summary>
        public static ExpenseCommand ValidateIsCurrencySystemEnabled(string currencyCode)
        {
            return Csla.DataPortal.Execute<ExpenseCommand>(
                new ExpenseCommand
                {
                    commandType = ExpenseCommandType.ValidateIsCurrencySystemEnabled,
                    parm1String=currencyCode
                }
                );
        }

        /// <summary>
        /// Found is true when the resource, not deleted, has a rejected expense that is not yet on
        /// an expense report.
        /// </summary>
        public static ExpenseCommand HasRejectedExpense(Guid resourceId)
        {
            return Csla.DataPortal.Execute<ExpenseCommand>(
                new ExpenseCommand
                {
                    commandType = ExpenseCommandType.HasRejectedExpense,
                    parm1Guid=resourceId
                }
                );
        }

        /// <summary>
        /// Found is true when the resource has an editable expense that is not submitted for
        /// approval, not on a report, and whose expense type exists.
        /// </summary>
        public static ExpenseCommand HasUnsubmittedExpense(Guid resourceId)
        {
            return Csla.DataPortal.Execute<ExpenseCommand>(
                new ExpenseCommand
                {
                    commandType = ExpenseCommandType.HasUnsubmittedExpense,
                    parm1Guid=resourceId
                }
                );
        }
		

		
		/// <summary>
		/// Every value reaches the database as a named parameter; none is concatenated into the SQL
		/// text. Each case creates its own command, reads the first row or a scalar, and disposes
		/// the command and reader through using blocks. All queries read WITH (NOLOCK), so results
		/// may include uncommitted rows.
		/// </summary>
		protected override void DataPortal_Execute()
		{
            // The cross apply plus the match on ft.ProjectId keeps only projects that the resource
            // may charge and that have enableproject set. The inner join drops projects that have
            // no ProjectWorkDefaults row.
            const string SQL_GetWorkLocAndCategoryDefaults =
                    @"SELECT ft.ProjectId,
                                                p.Billable,
                                                p.AllowExpenseOveride,
                                                w.AllowExpenseLocOverride,
                                                w.WorklocationGroupId,
                                                w.WorklocationId,
                                                w.WorkcodeCategoryId,
                                                w.WorkcodeId
                                        FROM Project p WITH (NOLOCK)
	                                        INNER JOIN ProjectWorkDefaults w WITH (NOLOCK)
		                                        ON w.ProjectId=p.ProjectId
	                                        CROSS APPLY Ft_getexpenseableprojects(@ResourceId) ft
                                        WHERE ft.ProjectId=p.ProjectId
	                                        AND ft.enableproject = 0x1
                                            AND p.ProjectId=@ProjectId";

            // Both keys must match, so a type id that belongs to a different category returns no
            // row.
            const string SQL_ExpenseDefault =
                              @"SELECT EnableCurrency,
                                        DefaultCurrencyCode,
                                        Quantity,
                                        UnitCost,
                                        FixedQuantity,
                                        FixedUnitCost
                                    FROM   expensetype WITH (NOLOCK) 
                                    WHERE  categoryid = @CategoryId
                                        AND expensetypeid = @ExpenseTypeId";

            // Engagement and customer are read straight from the project row.
            const string SQL_GetCustomerAndEngagement = "SELECT EngagementId, CustomerId FROM Project WITH (NOLOCK) WHERE ProjectId=@ProjectId";
            
            // This is a stored procedure name, not SQL text, which is why its case uses
            // GetStoredProcCommand.
            const string SQL_GetExpenseTax = "ExpenseGetTax";

			const string SQL_GetBillingOffice="SELECT BillingOfficeId FROM Engagement WITH (NOLOCK) WHERE EngagementId=@EngagementId";

			const string SQL_GetFedAudit="SELECT FedAudit FROM Engagement WITH (NOLOCK) WHERE EngagementId=@EngagementId";

			// Customer caption. The other caption queries differ only in table and key, and
			// ExpenseType and Currency return Description instead of Name.
			const string SQL_GetCaption="SELECT Name FROM Customer WITH (NOLOCK) WHERE CustomerId=@Id";

			const string SQL_GetCaptionEngagement="SELECT Name FROM Engagement WITH (NOLOCK) WHERE EngagementId=@Id";

			const string SQL_GetCaptionProject="SELECT Name FROM Project WITH (NOLOCK) WHERE ProjectId=@Id";

			const string SQL_GetCaptionCategory="SELECT Name FROM ExpenseCategory WITH (NOLOCK) WHERE Id=@Id";

			const string SQL_GetCaptionType="SELECT Description FROM ExpenseType WITH (NOLOCK) WHERE ExpenseTypeId=@Id";

            const string SQL_GetCaptionCurrency = "SELECT Description FROM CurrencyDescription WITH (NOLOCK) WHERE Code=@Code";

            // Each SELECT yields a bit value when its condition holds. UNION removes duplicate
            // rows, so a bit that qualifies through several branches is added only once and the
            // Sum works as a bitwise OR. Bits 1, 2, 4 and 8 mean the location, group, code or
            // category exists undeleted, or that its id was passed as Guid.Empty. Bit 16 means one
            // of three things: the location belongs to the group, both ids are empty, or only the
            // location is empty and the group has an undeleted location. Bit 32 follows the same
            // pattern for code and category, though its both-empty branch also needs workcodes to
            // contain at least one row.
            const string SQL_ValidateWorkLocAndCodeExist = @"SELECT Sum(ft.bitcounter)
                                    FROM   (SELECT 1 AS bitcounter
                                            FROM   worklocations WITH (NOLOCK)
                                            WHERE  worklocationid = @WorkLocationId
                                                   AND deleted = 0x0

                                            UNION 

                                            SELECT 2 AS bitcounter
                                            FROM   worklocationgroups WITH (NOLOCK)
                                            WHERE  worklocationgroupid = @WorkLocationGroupId
                                                   AND deleted = 0x0

                                            UNION 

                                            SELECT 4 AS bitcounter
                                            FROM   workcodes WITH (NOLOCK)
                                            WHERE  workcodeid = @WorkCodeId
                                                   AND deleted = 0x0

                                            UNION 

                                            SELECT 8 AS bitcounter
                                            FROM   workcodecategories WITH (NOLOCK)
                                            WHERE  workcodecategoryid = @WorkCodeCategoryId
                                                   AND deleted = 0x0

                                            UNION
            
                                            SELECT 16 AS bitcounter
                                            FROM   worklocations WITH (NOLOCK)
                                            WHERE  worklocationgroupid = @WorkLocationGroupId
                                                   AND worklocationid = @WorkLocationId
                                                   AND deleted = 0x0

                                            UNION

                                            SELECT 32 AS bitcounter
                                            FROM   workcodes WITH (NOLOCK)
                                            WHERE  workcodecategoryid = @WorkCodeCategoryId
                                                   AND workcodeid = @WorkCodeId
                                                   AND deleted = 0x0

                                            UNION  

                                            SELECT 1 AS bitcounter
                                            WHERE  @worklocationid = '00000000-0000-0000-0000-000000000000'

                                            UNION 

                                            SELECT 2 AS bitcounter
                                            WHERE  @worklocationgroupid = '00000000-0000-0000-0000-000000000000'


                                            UNION 

                                            SELECT 4 AS bitcounter
                                            WHERE  @workcodeid = '00000000-0000-0000-0000-000000000000'

                                            UNION 

                                            SELECT 8 AS bitcounter
                                            WHERE  @workcodecategoryid = '00000000-0000-0000-0000-000000000000'


                                            UNION
            
                                            SELECT 16 AS bitcounter
                                            WHERE  @worklocationgroupid = '00000000-0000-0000-0000-000000000000'
                                                   AND @worklocationid = '00000000-0000-0000-0000-000000000000'


                                            UNION


                                            SELECT 32 AS bitcounter
                                            FROM   workcodes WITH (NOLOCK)
                                            WHERE  @workcodecategoryid = '00000000-0000-0000-0000-000000000000'
                                                   AND @workcodeid = '00000000-0000-0000-0000-000000000000'

                                            UNION

                                            SELECT 16 AS bitcounter
                                            FROM   worklocations WITH (NOLOCK)
                                            WHERE  worklocationgroupid = @WorkLocationGroupId
                                                   AND @worklocationid = '00000000-0000-0000-0000-000000000000'
                                                   AND deleted = 0x0


                                            UNION


                                            SELECT 32 AS bitcounter
                                            FROM   workcodes WITH (NOLOCK)
                                            WHERE  workcodecategoryid = @WorkCodeCategoryId
                                                   AND @workcodeid = '00000000-0000-0000-0000-000000000000'
                                                    AND deleted = 0x0) ft";

            // Returns a row only when the project is enabled in the resource's expenseable list.
            const string SQL_ValidateCanCreateExpenseAgainstProject = @"SELECT 1 FROM Ft_getexpenseableprojects(@ResourceId)ft WHERE ft.EnableProject=0x1 and ft.ProjectId=@ProjectId";

            // The cross apply uses the expense's own ResourceId, so editability depends on whether
            // that resource can still charge @ProjectId.
            const string SQL_ValidateIsExpenseEditable = @"SELECT 1
                                    FROM   expense e WITH(NOLOCK)
	                                    CROSS APPLY FT_GetExpenseableProjects(e.ResourceId) ft
                                    WHERE  e.expenseid = @ExpenseId
                                            AND e.expensereportid IS NULL
                                            AND e.editable = 0x1
		                                    AND ft.ProjectId=@ProjectId
		                                    AND ft.EnableProject=0x1";

            // A deleted currency counts as not enabled.
            const string SQL_ValidateCurrencySystemEnabled = @"SELECT 1 FROM Currency WITH (NOLOCK) WHERE Code=@CurrencyCode and Deleted=0x0";

            // TOP 1 1 returns a single constant, so ExecuteScalar yields either 1 or null and the
            // caller only tests for presence.
            const string SQL_HasRejectedExpense = @"
SELECT TOP 1 1
FROM   Expense e WITH (NOLOCK)
       INNER JOIN Resources r WITH (NOLOCK)
         ON r.ResourceId = e.ResourceId
            AND r.Deleted = 0x0
WHERE  Rejected = 0x1
       AND ExpenseReportId IS NULL
	   AND e.ResourceId = @ResourceId
";

            // The inner join on ExpenseType skips expenses whose type id has no ExpenseType row.
            const string SQL_HasUnsubmittedExpense = @"
SELECT TOP 1 1
FROM    Expense e WITH (NOLOCK) 
    INNER JOIN ExpenseType et WITH (NOLOCK) 
     ON e.ExpenseType = et.ExpenseTypeId
WHERE   e.ResourceId = @ResourceId 
        AND e.SubmittedForApproval = 0 
        AND e.ExpenseReportId is null 
        AND e.Editable = 1;
";

            // One database object serves the whole execution; each case builds its own command
            // from it.
            SqlDatabase db = CPUtilities.CreateDatabase();
			// Stays empty until a case assigns it. The GetCaption case relies on this to detect an
			// unknown entity name.
			string sql = string.Empty;
			switch(commandType)
			{
                case ExpenseCommandType.GetWorkLocationAndCategoryDefaults:
                    {
                        sql = SQL_GetWorkLocAndCategoryDefaults;

                        // Reset before querying so that a missing row leaves Found false.
                        Found = false;

                        using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql))
                        {
                            // These names must match the @ names in the SQL text. The values come
                            // from the parm slots set by the factory method.
                            db.AddInParameter(cmd, "@ResourceId", DbType.Guid, this.parm2Guid);
                            db.AddInParameter(cmd, "@ProjectId", DbType.Guid, this.parm1Guid);
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            {
                                // Only the first row is read; any further rows are ignored.
                                if (dr.Read())
                                {
                                    Found = true;
                                    ProjectId = dr.GetGuid("ProjectId");
                                    Billable = dr.GetBoolean("Billable");
                                    AllowExpenseOveride = dr.GetBoolean("AllowExpenseOveride");
                                    AllowExpenseLocOverride = dr.GetBoolean("AllowExpenseLocOverride");
                                    WorklocationGroupId = dr.GetGuid("WorklocationGroupId");
                                    WorklocationId = dr.GetGuid("WorklocationId");
                                    WorkcodeCategoryId = dr.GetGuid("WorkcodeCategoryId");
                                    WorkcodeId = dr.GetGuid("WorkcodeId");
                                }
                                // This break leaves the switch, and the using blocks still dispose
                                // the reader and the command on the way out.
                                break;
                            }
                        }
                    }
                    break;
                case ExpenseCommandType.GetCustomerAndEngagementFromProject:
                    sql = SQL_GetCustomerAndEngagement;

                    Found = false;

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql))
                    {
                        db.AddInParameter(cmd, "@ProjectId", DbType.Guid, this.parm1Guid);
                        // Found and the two ids change only when the project row exists.
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                Found = true;
                                CustomerId = dr.GetGuid("CustomerId");
                                EngagementId = dr.GetGuid("EngagementId");
                            }
                            break;
                        }
                    }

                    break;
                case ExpenseCommandType.GetExpenseDefaults:

                    sql = SQL_ExpenseDefault;

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql))
                    {
                        db.AddInParameter(cmd, "@CategoryId", DbType.Guid, this.parm1Guid);
                        db.AddInParameter(cmd, "@ExpenseTypeId", DbType.Guid, this.parm2Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                EnableCurrency = dr.GetBoolean("EnableCurrency");
                                DefaultCurrency = dr.GetString("DefaultCurrencyCode");
                                FixedQuantity = dr.GetBoolean("FixedQuantity");
                                FixedUnitCost = dr.GetBoolean("FixedUnitCost");
                                Quantity = dr.GetDecimal("Quantity");
                                UnitCost = dr.GetDecimal("UnitCost");
                            }
                            break;
                        }
                    }
                    break;
                case ExpenseCommandType.GetExpenseTax:
                    {
                        sql = SQL_GetExpenseTax;

                        // A stored procedure command, so the five parameter names must match the
                        // procedure's declared parameters.
                        using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, sql))
                        {
                            db.AddInParameter(cmd, "@WLGroupId", DbType.Guid, this.parm1Guid);
                            db.AddInParameter(cmd, "@WLocationId", DbType.Guid, this.parm2Guid);
                            db.AddInParameter(cmd, "@ECategoryId", DbType.Guid, this.parm3Guid);
                            db.AddInParameter(cmd, "@ETypeId", DbType.Guid, this.parm4Guid);
                            db.AddInParameter(cmd, "@ExpenseDate", DbType.DateTime, this.parm1Date);
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            {
                                // When the procedure returns no row, nothing is set: EnableTax
                                // stays false, Percentage stays 0 and TaxDescription stays null.
                                if (dr.Read())
                                {
                                    this.RecoverableTaxId = dr.GetGuid("Id");
                                    this.EnableTax = dr.GetBoolean("EnableTax");
                                    this.AutoCal = dr.GetBoolean("AutoCalculate");
                                    this.Percentage = dr.GetDecimal("Percentage");
                                    this.TaxDescription = dr.GetString("Name");
                                }
                                break;
                            }
                        }
                    }
                    break;
                case ExpenseCommandType.GetBillingOffice:
                    sql = SQL_GetBillingOffice;

                    Found = false;

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql))
                    {
                        db.AddInParameter(cmd, "@EngagementId", DbType.Guid, this.parm1Guid);
                        // ExecuteScalar returns null when no engagement row matches, and that null
                        // is what Found tests.
                        object o = db.ExecuteScalar(cmd);
                        this.Found = o != null;
                        if (this.Found)
                        {
                            this.BillingOfficeId = (Guid)o;
                        }
                    }

                    break;
                case ExpenseCommandType.GetFedAudit:
                    sql = SQL_GetFedAudit;

                    Found = false;

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql))
                    {
                        db.AddInParameter(cmd, "@EngagementId", DbType.Guid, this.parm1Guid);
                        object o = db.ExecuteScalar(cmd);
                        this.Found = o != null;
                        if (this.Found)
                        {
                            // The bit column arrives as a boxed bool, which is unboxed directly.
                            this.FedAudit = (Boolean)o;
                        }
                    }

                    break;
                case ExpenseCommandType.GetCaption:
                    // parm1String selects the query. C# string switches are case-sensitive, so
                    // "customer" matches no case and falls through to the empty-Caption branch.
                    switch (this.parm1String)
                    {
                        case "Customer":
                            sql = SQL_GetCaption;
                            break;
                        case "Engagement":
                            sql = SQL_GetCaptionEngagement;
                            break;
                        case "Project":
                            sql = SQL_GetCaptionProject;
                            break;
                        case "ExpenseCategory":
                            sql = SQL_GetCaptionCategory;
                            break;
                        case "ExpenseType":
                            sql = SQL_GetCaptionType;
                            break;
                        case "Currency":
                            sql = SQL_GetCaptionCurrency;
                            break;
                    }
                    if (!string.IsNullOrEmpty(sql))
                    {
                        using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql))
                        {
                            // Currency captions are keyed by a code string; all other entities are
                            // keyed by Guid.
                            if (this.parm1String == "Currency")
                            {
                                db.AddInParameter(cmd, "@Code", DbType.String, this.parm2String);
                            }
                            else
                            {
                                db.AddInParameter(cmd, "@Id", DbType.Guid, this.parm1Guid);
                            }
                            object o = db.ExecuteScalar(cmd);
                            // A missing row gives an empty Caption rather than null.
                            if (o != null)
                                this.Caption = o.ToString();
                            else
                                this.Caption = string.Empty;
                        }
                    }
                    else
                    {
                        this.Caption = string.Empty;
                        // Returns before the final break, so no query runs for an unknown entity.
                        return;
                    }
                    break;
                case ExpenseCommandType.ValidateWorkLocAndCodeExist:
                    {
                        sql = SQL_ValidateWorkLocAndCodeExist;

                        using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql))
                        {
                            db.AddInParameter(cmd, "@WorkLocationId", DbType.Guid, this.parm1Guid);
                            db.AddInParameter(cmd, "@WorkLocationGroupId", DbType.Guid, this.parm2Guid);
                            db.AddInParameter(cmd, "@WorkCodeId", DbType.Guid, this.parm3Guid);
                            db.AddInParameter(cmd, "@WorkCodeCategoryId", DbType.Guid, this.parm4Guid);


                            // A Sum without GROUP BY always produces one row. Its value is NULL
                            // when no branch matched, and that NULL arrives here as DBNull.Value.
                            object o = db.ExecuteScalar(cmd);

                            this.Found = o != null;

                            // The boxed int unboxes straight to WorkOptions because the enum's
                            // underlying type is int; DBNull maps to 0. For example, a valid,
                            // linked location and group with an unknown, non-empty code and
                            // category gives 1+2+16 = 19.
                            this.OutputWorkOptions = (o != null && o != DBNull.Value) ? (WorkOptions)o : 0;
                        }
                    }
                    break;
            case ExpenseCommandType.ValidateCanCreateExpenseAgainstProject:
                    {
                        sql = SQL_ValidateCanCreateExpenseAgainstProject;

                        using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql))
                        {
                            // These are added in the reverse of the factory's argument order. SQL
                            // Server binds text-command parameters by name, so the order does not
                            // matter.
                            db.AddInParameter(cmd, "@ResourceId",DbType.Guid,this.parm2Guid);
                            db.AddInParameter(cmd,"@ProjectId",DbType.Guid,this.parm1Guid);
                            object o = db.ExecuteScalar(cmd);
                            this.Found = o != null;
                        }
                    }
                    break;
            case ExpenseCommandType.ValidateIsExpenseEditable:
                    {
                        sql = SQL_ValidateIsExpenseEditable;
                        Found = false;
                        using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql))
                        {
                            db.AddInParameter(cmd, "@ExpenseId", DbType.Guid, parm1Guid);
                            db.AddInParameter(cmd, "@ProjectId", DbType.Guid, parm2Guid);
                            // Any returned value, the constant 1, marks the expense as editable.
                            Found= db.ExecuteScalar(cmd) != null;
                        }
                    }
                    break;
            case ExpenseCommandType.ValidateIsCurrencySystemEnabled:
                    {
                        sql = SQL_ValidateCurrencySystemEnabled;
                        Found = false;
                        using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql))
                        {
                            // DbType.String sends the code as Unicode text to be compared with
                            // Currency.Code.
                            db.AddInParameter(cmd, "@CurrencyCode", DbType.String, parm1String);

                            Found = db.ExecuteScalar(cmd) != null;
                        }
                    }
                    break;
                case ExpenseCommandType.HasRejectedExpense:
                    {
                        sql = SQL_HasRejectedExpense;
                        Found = false;
                        using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql))
                        {
                            db.AddInParameter(cmd, "@ResourceId", DbType.Guid, parm1Guid);

                            // Stops at the first matching rejected expense, so the query does not
                            // count them.
                            Found = db.ExecuteScalar(cmd) != null;
                        }
                    }
                    break;
                case ExpenseCommandType.HasUnsubmittedExpense:
                    {
                        sql = SQL_HasUnsubmittedExpense;
                        Found = false;
                        using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql))
                        {
                            db.AddInParameter(cmd, "@ResourceId", DbType.Guid, parm1Guid);

                            // Found is true when at least one unsubmitted, editable expense exists
                            // for the resource.
                            Found = db.ExecuteScalar(cmd) != null;
                        }
                    }
                    break;
            }
		}
	}
}
