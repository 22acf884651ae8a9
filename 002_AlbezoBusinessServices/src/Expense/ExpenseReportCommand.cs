/*
 * Runs one of several expense-related database operations as a CSLA command object. A static
 * factory fills in the inputs and a CommandType, then hands a new instance to DataPortal.Execute.
 * DataPortal_Execute switches on that CommandType, runs a stored procedure or inline SQL, and
 * writes the results back into the instance's properties, where the caller reads them. The
 * credit-card path parses an XML feed and checks and normalises each ccexpense element with
 * ValidateForCreditCard, recording failures through GenerateErrorXml. It then strips the failed
 * items, saves the rest, and merges save-time errors with MergeErrorXml.
 */
using System;
using System.Text;
using System.Security.Principal;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using System.Xml.XPath;
using System.Globalization;

using System.Data;
using System.Data.SqlClient;
using System.Data.Common;

using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

using Csla;
using Csla.Data;

namespace Albezo.BusinessServices.Expense
{
	/// <summary>
	/// Serializable so CSLA's data portal can carry the command, with its inputs and its results,
	/// between the calling side and the side that runs DataPortal_Execute.
	/// </summary>
	[Serializable]
	public class ExpenseReportCommand : CPCommandBase<ExpenseReportCommand>
	{
		#region Enums
		/// <summary>
		/// Chooses the branch DataPortal_Execute runs. Each value has a static factory of the same
		/// name that sets it, and the switch has one case for each value.
		/// </summary>
		public enum ExpenseCommandType
		{
			DeleteExpAttachment,
			GetExpenseAttachmentById,
			GetExpenseDefaultAttachmentStatus,
			ValidateExpenseLimit,
			PopulateCreditCardTable,
			HasUsubmittedExpenseReport,
			HasRejectedExpenseReport,
			HasApprovedExpenseReport
		}
		#endregion

		#region Business Methods
		#region PropertyInfos
		/// <summary>
		/// Each PropertyInfo registers a managed property with CSLA. The property bodies go through
		/// ReadProperty and LoadProperty, which skip CSLA's per-property authorization checks, so
		/// reading or setting a value here never consults permissions.
		/// </summary>
		public static readonly PropertyInfo<string> actionProperty = RegisterProperty<string>(p => p.action);
		public static readonly PropertyInfo<Guid> ExpenseReportIdProperty = RegisterProperty<Guid>(c => c.ExpenseReportId);
		public static readonly PropertyInfo<Guid> ExpenseAttachmentIdProperty = RegisterProperty<Guid>(c => c.ExpenseAttachmentId);
		public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
		public static readonly PropertyInfo<ExpenseCommandType> CommandTypeProperty = RegisterProperty<ExpenseCommandType>(c => c.CommandType);
		public static readonly PropertyInfo<string> AttachmentDeleteListProperty = RegisterProperty<string>(c => c.AttachmentDeleteList);
        public static readonly PropertyInfo<string> CreditCardTransactionsProperty = RegisterProperty<string>(c => c.CreditCardTransactions);
        public static readonly PropertyInfo<string> userIdProperty = RegisterProperty<string>(c => c.userId);
        public static readonly PropertyInfo<string> TypeProperty = RegisterProperty<string>(c => c.Type);
        public static readonly PropertyInfo<string> OutputProperty = RegisterProperty<string>(c => c.Output);
		public static readonly PropertyInfo<bool> bReturnProperty = RegisterProperty<bool>(c => c.bReturn);
		public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(c => c.Description);
		public static readonly PropertyInfo<string> FileNameProperty = RegisterProperty<string>(c => c.FileName);
		public static readonly PropertyInfo<DateTime> CreatedOnProperty = RegisterProperty<DateTime>(c => c.CreatedOn);
		public static readonly PropertyInfo<Guid> CreatedByProperty = RegisterProperty<Guid>(c => c.CreatedBy);
		public static readonly PropertyInfo<string> CreatedByNameProperty = RegisterProperty<string>(c => c.CreatedByName);
		public static readonly PropertyInfo<string> CreatedByAlternateNameProperty = RegisterProperty<string>(c => c.CreatedByAlternateName);
		public static readonly PropertyInfo<string> AttachStatusProperty = RegisterProperty<string>(c => c.AttachStatus);
		public static readonly PropertyInfo<string> ExpensestatusJsArrayProperty = RegisterProperty<string>(c => c.ExpensestatusJsArray);
        public static readonly PropertyInfo<string> ExpenseLimitListArrayProperty = RegisterProperty<string>(c => c.ExpenseLimitList);
		public static readonly PropertyInfo<string> sReturnProperty = RegisterProperty<string>(c => c.sReturn);
		#endregion

		#region Constructor
		/// <summary>
		/// The factories create instances with this constructor through object initialisers,
		/// setting only the properties their case reads.
		/// </summary>
		public ExpenseReportCommand() { }
		#endregion

		#region Validation Rules
		/// <summary>
		/// Returns true without checking anything, so the guard at the top of each factory always
		/// lets the call through.
		/// </summary>
		public static bool CanExecuteCommand()
		{
            return true;
		}
		#endregion

        #region Business Properties
        private string action
        {
            get { return ReadProperty<string>(actionProperty); }
            set { LoadProperty<string>(actionProperty, value); }
        }

		/// <summary>
		/// The Expense Report ID to which to link the attachment.
		/// </summary>
		public Guid ExpenseReportId
		{
			// Read only by the GetExpenseDefaultAttachmentStatus and ValidateExpenseLimit cases.
			// Other commands leave it unset.
			get { return ReadProperty<Guid>(ExpenseReportIdProperty); }
			set { LoadProperty<Guid>(ExpenseReportIdProperty, value); }
		}

		/// <summary>
		/// The ID of the expense attachment to retrieve.
		/// </summary>
		public Guid ExpenseAttachmentId
		{
			// Only the GetExpenseAttachmentById case reads this; it becomes the
			// @ExpenseAttachmentId filter of the attachment query.
			get { return ReadProperty<Guid>(ExpenseAttachmentIdProperty); }
			set { LoadProperty<Guid>(ExpenseAttachmentIdProperty, value); }
		}

		/// <summary>
		/// The resource ID of the resource to whom the expenses belong.
		/// </summary>
		public Guid ResourceId
		{
			// Used as @ResourceId by the attachment lookups and the three Has... report checks.
			// PopulateCreditCardTable ignores it and takes the resource from each ccexpense
			// element instead.
			get { return ReadProperty<Guid>(ResourceIdProperty); }
			set { LoadProperty<Guid>(ResourceIdProperty, value); }
		}

		/// <summary>
		/// Determines which behavior to execute when the command runs.
		/// </summary>
		private ExpenseCommandType CommandType
		{
			// Private, so only the factories in this class choose the branch, through their object
			// initialisers.
			get { return ReadProperty<ExpenseCommandType>(CommandTypeProperty); }
			set { LoadProperty<ExpenseCommandType>(CommandTypeProperty, value); }
		}

		/// <summary>
		/// Delimited list of expenseids to remove.
		/// </summary>
		public string AttachmentDeleteList
		{
			// Passed whole as one string to the DeleteExpenseAttachment procedure; any splitting
			// of the list happens there, not in this class.
			get { return ReadProperty<string>(AttachmentDeleteListProperty); }
			set { LoadProperty<string>(AttachmentDeleteListProperty, value); }
		}

        /// <summary>
        /// Credit Card Transaction Xml
        /// </summary>
        public string CreditCardTransactions
        {
            // Must hold well-formed XML whose root has ccexpense children. XElement.Parse throws
            // on anything else, null included, and DataPortal_Execute does not catch that
            // exception.
            get { return ReadProperty<string>(CreditCardTransactionsProperty); }
            set { LoadProperty<string>(CreditCardTransactionsProperty, value); }
        }

        public string userId
        {
            // Sent as @userId to PopulateExpenseCreditCardFeed. It must be non-null whenever
            // validated items remain to be saved, since the case calls ToString on it.
            get { return ReadProperty<string>(userIdProperty); }
            set { LoadProperty<string>(userIdProperty, value); }
        }

        public string Type
        {
            // Only the exact value "EXP" changes the attachment query: it adds the
            // validation-function join and the @Type parameter. Any other value, null included,
            // yields a constant attachstatus of 1.
            get { return ReadProperty<string>(TypeProperty); }
            set { LoadProperty<string>(TypeProperty, value); }
        }

        public string Output
        {
            get { return ReadProperty<string>(OutputProperty); }
            set { LoadProperty<string>(OutputProperty, value); }
        }

		/// <summary>
		/// Contains any returned data.
		/// </summary>
		public bool bReturn
		{
			// Only DeleteExpAttachment and the three Has... checks set this, and only ever to
			// true. A new command starts at false, so false after those commands means the
			// statement threw or no row was found.
			get { return ReadProperty<bool>(bReturnProperty); }
			set { LoadProperty<bool>(bReturnProperty, value); }
		}

		/// <summary>
		/// Expense Attachment description.
		/// </summary>
		public string Description
		{
			// This and the following attachment fields are filled only when
			// GetExpenseAttachmentById finds a row; otherwise they keep their defaults.
			get { return ReadProperty<string>(DescriptionProperty); }
			set { LoadProperty<string>(DescriptionProperty, value); }
		}

		/// <summary>
		/// Expense Attachment filename.
		/// </summary>
		public string FileName
		{
			get { return ReadProperty<string>(FileNameProperty); }
			set { LoadProperty<string>(FileNameProperty, value); }
		}

		/// <summary>
		/// Date the expense attachment was created.
		/// </summary>
		public DateTime CreatedOn
		{
			get { return ReadProperty<DateTime>(CreatedOnProperty); }
			set { LoadProperty<DateTime>(CreatedOnProperty, value); }
		}

		/// <summary>
		/// ID of the resource that created the expense attachment.
		/// </summary>
		public Guid CreatedBy
		{
			get { return ReadProperty<Guid>(CreatedByProperty); }
			// The setter is private, so only DataPortal_Execute fills it, from the createdby
			// column.
			private set { LoadProperty<Guid>(CreatedByProperty, value); }
		}

		/// <summary>
		/// Name of the resource that created the expense attachment.
		/// </summary>
		public string CreatedByName
		{
			get { return ReadProperty<string>(CreatedByNameProperty); }
			set { LoadProperty<string>(CreatedByNameProperty, value); }
		}

		/// <summary>
		/// Alternate Name of the resource that created the expense attachment.
		/// </summary>
		public string CreatedByAlternateName
		{
			get { return ReadProperty<string>(CreatedByAlternateNameProperty); }
			set { LoadProperty<string>(CreatedByAlternateNameProperty, value); }
		}

        public string AttachStatus
        {
            // Holds the attachstatus column converted with ToString: the validation function's
            // value when Type is "EXP", otherwise "1".
            get { return ReadProperty<string>(AttachStatusProperty); }
            set { LoadProperty<string>(AttachStatusProperty, value); }
        }

		public string ExpensestatusJsArray
		{
			// Holds the JavaScript-style array literal built by GetExpenseDefaultAttachmentStatus,
			// such as [{id:'...',status:'...'}]. It is "[]" when the procedure returns no rows.
			get { return ReadProperty<string>(ExpensestatusJsArrayProperty); }
			set { LoadProperty<string>(ExpensestatusJsArrayProperty, value); }
		}

        public string ExpenseLimitList
        {
            // Holds the rows from COM_ValidateExpenseTypes as one string, with records separated
            // by |1|| and fields by |2||. It is empty when no rows come back.
            get { return ReadProperty<string>(ExpenseLimitListArrayProperty); }
            set { LoadProperty<string>(ExpenseLimitListArrayProperty, value); }
        }

        public string sReturn
        {
            // Holds the error report from PopulateCreditCardTable. An empty string means the feed
            // had no items, or every remaining item was saved and the procedure reported "0" with
            // no validation errors.
            get { return ReadProperty<string>(sReturnProperty); }
            set { LoadProperty<string>(sReturnProperty, value); }
        }
		#endregion

		#region Factory Methods

		/// <summary>
		/// Each factory follows one pattern: check CanExecuteCommand, build a command with the
		/// CommandType and the inputs its case reads, and run it through DataPortal.Execute. That
		/// call returns the executed instance, whose properties carry the results.
		/// </summary>
		public static ExpenseReportCommand DeleteExpAttachment(string AttachmentDeleteList)
		{
			if (!CanExecuteCommand())
				throw new System.Security.SecurityException("Not authorized to execute command");

			return DataPortal.Execute<ExpenseReportCommand>(new ExpenseReportCommand
			                                                	{
			                                                		CommandType = ExpenseCommandType.DeleteExpAttachment,
			                                                		AttachmentDeleteList = AttachmentDeleteList
			                                                	});
		}

		/// <summary>
		/// type defaults to "EXP", which routes the query through the attachment-validation
		/// function. Passing another value reads the attachment without that join and reports a
		/// status of 1.
		/// </summary>
		public static ExpenseReportCommand GetExpenseAttachmentById(Guid expenseAttachmentId, Guid resourceId ,string type="EXP")
		{
			if (!CanExecuteCommand())
				throw new System.Security.SecurityException("Not authorized to execute command");

		    return DataPortal.Execute<ExpenseReportCommand>(new ExpenseReportCommand
		                                                        {
		                                                            CommandType = ExpenseCommandType.GetExpenseAttachmentById,
		                                                            ExpenseAttachmentId = expenseAttachmentId,
		                                                            ResourceId = resourceId,
                                                                    Type = type
		                                                        });
		}

		/// <summary>
		/// The caller reads the result from ExpensestatusJsArray on the returned command.
		/// </summary>
		public static ExpenseReportCommand GetExpenseDefaultAttachmentStatus(Guid expenseReportId, Guid resourceId)
		{
			if (!CanExecuteCommand())
				throw new System.Security.SecurityException("Not authorized to execute command");

		    return DataPortal.Execute<ExpenseReportCommand>(new ExpenseReportCommand
		                                                        {
		                                                            CommandType = ExpenseCommandType.GetExpenseDefaultAttachmentStatus,
		                                                            ExpenseReportId = expenseReportId,
		                                                            ResourceId = resourceId
		                                                        });
		}

        /// <summary>
        /// The result comes back only as the ExpenseLimitList string. No exception or flag marks an
        /// exceeded limit, so callers must read the ExceedCode and action fields inside it.
        /// </summary>
        public static ExpenseReportCommand ValidateExpenseLimit(Guid expenseReportId)
        {
			if (!CanExecuteCommand())
				throw new System.Security.SecurityException("Not authorized to execute command");

		    return DataPortal.Execute<ExpenseReportCommand>(new ExpenseReportCommand
		                                                        {
		                                                            CommandType = ExpenseCommandType.ValidateExpenseLimit,
		                                                            ExpenseReportId = expenseReportId
		                                                        });
        }

        /// <summary>
        /// The parameter names match properties of the same name. Inside the initialiser, the left
        /// side of each assignment binds to the property and the right side to the argument.
        /// </summary>
        public static ExpenseReportCommand PopulateCreditCardTable(string CreditCardTransactions, string userId)
        {
			if (!CanExecuteCommand())
				throw new System.Security.SecurityException("Not authorized to execute command");

		    return DataPortal.Execute<ExpenseReportCommand>(new ExpenseReportCommand
		                                                        {
		                                                            CommandType = ExpenseCommandType.PopulateCreditCardTable,
		                                                            CreditCardTransactions = CreditCardTransactions,
		                                                            userId = userId
		                                                        });
        }

        /// <summary>
        /// This and the next two factories take only a resource ID and report their answer through
        /// bReturn.
        /// </summary>
        public static ExpenseReportCommand HasUsubmittedExpenseReport(Guid resourceId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            return DataPortal.Execute<ExpenseReportCommand>(new ExpenseReportCommand
                                                                {
                                                                    CommandType = ExpenseCommandType.HasUsubmittedExpenseReport,
                                                                    ResourceId = resourceId
                                                                });
        }
        
        public static ExpenseReportCommand HasRejectedExpenseReport(Guid resourceId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            return DataPortal.Execute<ExpenseReportCommand>(new ExpenseReportCommand
                                                                {
                                                                    CommandType = ExpenseCommandType.HasRejectedExpenseReport,
                                                                    ResourceId = resourceId
                                                                });
        }

        public static ExpenseReportCommand HasApprovedExpenseReport(Guid resourceId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            return DataPortal.Execute<ExpenseReportCommand>(new ExpenseReportCommand
                                                                {
                                                                    CommandType = ExpenseCommandType.HasApprovedExpenseReport,
                                                                    ResourceId = resourceId
                                                                });
        }
		#endregion

		#region Data Access
		/// <summary>
		/// Runs on the data portal side and writes its results into properties rather than
		/// returning them. The global context must carry a LoggedInUser value that parses as a
		/// Guid: the lookup runs before the switch, so a missing or malformed value makes every
		/// command throw.
		/// </summary>
		protected override void DataPortal_Execute()
		{
			// Command will create its own database, so the caller doesn't have to worry about
			//  having already opened a DB.
			var db = CPUtilities.CreateDatabase();
			// Only the attachment-by-id case builds its SQL in this builder; the other cases use
			// stored procedures or fixed strings.
			var sb = new StringBuilder();

			// Retrieve the currently logged in user identifier.
			var loggedInUserId = new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString());

			// Each enum value has a case below, and each case sets only the output properties
			// belonging to its command.
			switch (CommandType)
			{
				case ExpenseCommandType.DeleteExpAttachment:
					#region DeleteExpAttachment

					// The procedure receives the list as a single string. bReturn turns true only
					// after ExecuteNonQuery returns, so an exception from the procedure leaves it
					// false and propagates to the caller.
					using (var cmd = CPUtilities.GetStoredProcCommand(db, "DeleteExpenseAttachment")) 
                    {
						db.AddInParameter(cmd, "@AttachmentDeleteList", DbType.String, AttachmentDeleteList);

						db.ExecuteNonQuery(cmd);

						bReturn = true;
					}

					#endregion

                    break;

				case ExpenseCommandType.GetExpenseAttachmentById:
					#region GetExpenseAttachmentById

				    // DISTINCT collapses rows that are identical in every selected column, as when
				    // one attachment is mapped to more than one expense.
				    sb.Append(@"SELECT DISTINCT eam.expenseattachmentid, ");
                    sb.Append(@"                ea.DESCRIPTION, ");
				    sb.Append("                ea.filename, ");
                    sb.Append("                ea.createdon, ");
                    sb.Append("                ea.createdby, ");
                    sb.Append("                rescb.name AS createdbyname, ");
                    sb.Append("                rescb.alternatename AS createdbyalternatename ");
                    // For "EXP" the attachstatus column comes from the validation function. Other
                    // types get a literal 1, so the reader below finds the column either way.
                    if(Type =="EXP")
                    {
				        sb.Append("                , tt.attachstatus attachstatus ");
                    }
                    else
                    {
                        sb.Append("                , 1 attachstatus ");
                    }
				    sb.Append("FROM   expenseattachmentmapping eam ");
                    // NOLOCK hints read without taking shared locks, so the lookup can see data
                    // that is not yet committed.
                    sb.Append(@"       INNER JOIN expenseattachment ea WITH (NOLOCK) ");
                    sb.Append(@"         ON eam.expenseattachmentid = ea.expenseattachmentid ");
                    sb.Append(@"       LEFT JOIN resources rescb WITH (NOLOCK) ");
                    sb.Append(@"         ON ea.createdby = rescb.resourceid ");
				    // The validation function is joined with an INNER JOIN on expenseid. For
				    // "EXP", an attachment whose expense the function does not return for this
				    // resource and type yields no row at all.
				    if(Type =="EXP")
				    {
				        sb.Append("       INNER JOIN dbo.Ft_validateexpenseattachment(@ResourceId, @Type) tt ");
				        sb.Append("         ON tt.expenseid = eam.expenseid ");
				    }

				    sb.Append("WHERE  eam.expenseattachmentid = @ExpenseAttachmentId ");
                    // Requiring a creator name makes the LEFT JOIN to resources act like an inner
                    // join. Attachments whose creator has no resources row, or has a null name,
                    // are not returned.
                    sb.Append(@"       AND (rescb.name IS NOT NULL)");

                    using (var cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
						// @ResourceId is added in both branches, though only the "EXP" SQL refers
						// to it. @Type is added only when the SQL contains it.
						db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                        if(Type =="EXP")
                        {
				            db.AddInParameter(cmd, "@Type", DbType.String, Type);
                        }
						db.AddInParameter(cmd, "@ExpenseAttachmentId", DbType.Guid, ExpenseAttachmentId);
                        using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
							// Only the first row is read. If nothing matches, every attachment
							// property keeps its prior value and the caller gets no error.
							if (dr.Read())
							{
								Description = dr.GetString("DESCRIPTION");
								FileName = dr.GetString("filename");
								CreatedOn = dr.GetDateTime("createdon");
								CreatedBy = dr.GetGuid("createdby");
								CreatedByName = dr.GetString("createdbyname");
								CreatedByAlternateName = dr.GetString("createdbyalternatename");
								// attachstatus is read with GetValue and ToString, so both the
								// function's column and the literal 1 become text.
								AttachStatus = dr.GetValue("attachstatus").ToString();
							}
						}
					}

					#endregion

					break;

				case ExpenseCommandType.GetExpenseDefaultAttachmentStatus:
					#region GetExpenseDefaultAttachmentStatus

					// The array is built by hand: a comma goes before every element except the
					// first, which is detected by the string still being just "[". Two rows give
					// [{id:'a',status:'x'},{id:'b',status:'y'}]; zero rows give [].
					var expStatusJsArray = "[";

					using (var cmd = CPUtilities.GetStoredProcCommand(db, "GetExpenseAttachmentStatus"))
					{
						db.AddInParameter(cmd, "@ExpenseReportID", DbType.Guid, ExpenseReportId);
						db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);

						using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd))) {
							while (dr.Read()) {
								if (expStatusJsArray != "[") {
									expStatusJsArray += ",";
								}

								// The doubled braces are escaped literal braces, so each row
								// becomes {id:'<guid>',status:'<status>'}, with the guid passed
								// through Utility.FormatGuid.
								expStatusJsArray += string.Format(
									"{{id:'{0}',status:'{1}'}}",
									Utility.FormatGuid(dr.GetGuid("ExpenseId"), false),
									dr.GetValue("Status").ToString()
									);
							}	
						}
					}

					expStatusJsArray += "]";

					ExpensestatusJsArray = expStatusJsArray;

					#endregion

					break;
				case ExpenseCommandType.ValidateExpenseLimit:
					#region ValidateExpenseLimit
					// Records are joined with |1||, and the eight fields of each record with |2||,
					// in the order of the format arguments. With two expense types the string
					// reads
					// id|2||desc|2||max|2||total|2||code|2||warn|2||reject|2||currency|1||id|2||...
					// for the second record.
					var commandReturn = "";

					using (var cmd = CPUtilities.GetStoredProcCommand(db, "COM_ValidateExpenseTypes")) {
						db.AddInParameter(cmd, "@ExpenseReportId", DbType.Guid, ExpenseReportId);
                        db.AddOutParameter(cmd, "@ExceedLimit", DbType.Int32, 1);

						using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd))) {
							while (dr.Read()) {
								if (commandReturn != "") {
                                    commandReturn += "|1||";
								}

								// ActionWarn and ActionReject become the characters '1' or '0'.
								// The other fields go through ToString, so numeric columns such as
								// MaxLimit and ExpenseTotal are written with the current culture's
								// separators.
								commandReturn += string.Format(
									"{0}|2||{1}|2||{2}|2||{3}|2||{4}|2||{5}|2||{6}|2||{7}",
                                    Utility.FormatGuid(dr.GetGuid("ExpenseTypeId"), false).ToString(),
                                    dr.GetValue("ExpenseTypeDescription").ToString(),
                                    dr.GetValue("MaxLimit").ToString(),
                                    dr.GetValue("ExpenseTotal").ToString(),
                                    dr.GetValue("ExceedCode").ToString(),
                                    dr.GetBoolean("ActionWarn") ? '1' : '0',
                                    dr.GetBoolean("ActionReject") ? '1' : '0',
                                    dr.GetValue("DefaultCurrencyCode").ToString()
								);
							}
						}
					}

                    ExpenseLimitList = commandReturn;

					#endregion
					break;

                case ExpenseCommandType.PopulateCreditCardTable:
                    #region PopulateCreditCardTable
                    // These locals collect the outcome. sErrorXmlString ends up in sReturn on
                    // every path, and stays empty if no case sets it.
                    string sReturnValue = string.Empty;
                    int iResult = 0;
                    string sErrorXmlString = string.Empty;
                    XElement oErrorXml = null;

                    // Parse throws on malformed input, and that exception is not caught here. A
                    // root with no child elements skips validation entirely and leaves sReturn
                    // empty.
                    XElement oExpCreditCardTransactions = XElement.Parse(CreditCardTransactions);
                    if (oExpCreditCardTransactions != null && oExpCreditCardTransactions.HasElements)
                    {
                        // Both arguments go by ref. The transactions element loses every item
                        // marked for removal, and oErrorXml is created on the first validation
                        // error and stays null if there is none. The result is 1 when some item
                        // passed, 0 when none did, and -1 when validation threw.
                        iResult = ValidateForCreditCard(ref oExpCreditCardTransactions, ref oErrorXml);
                        switch (iResult)
                        {
                            // iResult = 0 , THERE ARE ERROR(S) IN THE XMLS AND NO XML IS LEFT TO BE SAVED
                            case 0:
                                // No item passed, so only the validation errors are returned and
                                // nothing is sent to the database.
                                if (oErrorXml != null)
                                    sErrorXmlString = oErrorXml.ToString();
                                break;

                            case 1:
                                // Checked again because failed and duplicate items have been
                                // removed. If none remain, only the validation errors are
                                // returned.
                                if (oExpCreditCardTransactions.HasElements)
                                {
                                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "PopulateExpenseCreditCardFeed")) 
                                    {
                                        // The cleaned XML is sent as one string. Dates are now
                                        // yyyy-MM-dd and amounts are in invariant form, so the
                                        // procedure sees one format whatever culture each item
                                        // arrived in.
                                        db.AddInParameter(cmd, "@XMLString", DbType.String, oExpCreditCardTransactions.ToString());
                                        db.AddInParameter(cmd, "@userId", DbType.String, userId.ToString());

                                        using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                                        { 
                                            while (dr.Read()) 
                                            {	
                                                // Each row's first column is taken as text. "0"
                                                // keeps only the validation errors; any other value
                                                // is treated as error elements from the save and
                                                // merged into oErrorXml. When several rows come
                                                // back, the last row's result is what reaches
                                                // sErrorXmlString.
                                                sReturnValue = dr.GetValue(0).ToString();
                                                if (sReturnValue == "0")
                                                {
                                                    if (oErrorXml != null)
                                                        sErrorXmlString = oErrorXml.ToString();
                                                }
                                                else
                                                    sErrorXmlString = MergeErrorXml(oErrorXml, sReturnValue);
                                            }
                                        }
                                    }
                                }
                                else if (oErrorXml != null)
                                    sErrorXmlString = oErrorXml.ToString();
                                break;

                            // iResult = -1 , ERROR IN PROGRAM
                            case -1:
                                // Validation threw. Any errors it had recorded before the
                                // exception are returned; otherwise a fixed plain-text message,
                                // not XML, is returned.
                                if (oErrorXml == null)
                                    sErrorXmlString = "Error in GetInternalIdsForCreditCard function."; // Error in program
                                else
                                {
                                    sErrorXmlString = oErrorXml.ToString();
                                }
                                break;
                        }
                    }
                    // The error text replaces sReturn whichever path ran, so callers must check
                    // for an empty string rather than for null.
                    sReturn = sErrorXmlString;
                    #endregion
                    break;

                case ExpenseCommandType.HasUsubmittedExpenseReport:
                    #region HasUsubmittedExpenseReport
                    // TOP 1 1 returns at most one row, so the reader only reports whether a match
                    // exists. The join to Expense means a matching report with no expenses does
                    // not count.
                    var hasUsubmittedExpenseReportQuery = @"
SELECT TOP 1 1
FROM Expense e  WITH (NOLOCK)
INNER JOIN ExpenseReport er  WITH (NOLOCK) ON e.ExpenseReportId = er.ExpenseReportId 
WHERE er.ResourceId = @ResourceId 
    AND er.Deleted = 0x00 
    AND er.ExpenseReportStatusId = 'D';
";
                    using (var cmd = CPUtilities.GetSqlStringCommand(db, hasUsubmittedExpenseReportQuery)) {
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                        using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd))) 
                        {
                            if (dr.Read())
                            {
                                // Set only on a hit. The new command starts with bReturn false, so
                                // no row leaves it false.
                                bReturn = true;
                            }
                        }
                    }
                    #endregion
                    break;

                case ExpenseCommandType.HasRejectedExpenseReport:
                    #region HasRejectedExpenseReport
                    // Matches a non-deleted report of this resource with any of the three listed
                    // status codes. Unlike the unsubmitted check, it does not require the report
                    // to contain expenses.
                    var hasRejectedExpenseReportQuery = @"
SELECT TOP 1 1
FROM ExpenseReport WITH (NOLOCK) 
WHERE ResourceId = @ResourceId 
    AND Deleted = 0x00 
    AND (ExpenseReportStatusId = 'RM' OR ExpenseReportStatusId = 'RF' OR ExpenseReportStatusId = 'RMT');
";
                    using (var cmd = CPUtilities.GetSqlStringCommand(db, hasRejectedExpenseReportQuery))
                    {
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                        using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                bReturn = true;
                            }
                        }
                    }
	                #endregion
                    break;

                case ExpenseCommandType.HasApprovedExpenseReport:
                    #region HasApprovedExpenseReport
                    // Has the same shape as the rejected-report check, with the single status code
                    // A.
                    var hasApprovedExpenseReportQuery = @"
SELECT TOP 1 1
FROM ExpenseReport WITH (NOLOCK) 
WHERE ResourceId = @ResourceId 
    AND Deleted = 0x00 
    AND ExpenseReportStatusId = 'A';
";
                    using (var cmd = CPUtilities.GetSqlStringCommand(db, hasApprovedExpenseReportQuery))
                    {
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                        using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                bReturn = true;
                            }
                        }
                    }
                    #endregion
                    break;
            }
		}

        /// <summary>
        /// Walks every ccexpense child, normalises the date and amounts of each item in place, and
        /// collects error numbers for invalid items, then deletes all marked items. It returns 1 if
        /// any item passed and 0 if none did, including when every item was already marked remove.
        /// It returns -1 if anything threw, in which case nothing has been removed.
        /// </summary>
        internal int ValidateForCreditCard(ref XElement oExpCCTransactions, ref XElement oValidateErrorXml)
        {
            int iResult = 0;
            string sDescription = string.Empty;
            string sResourceId = string.Empty;
            string sTransactionId = string.Empty;
            string sTransDate = string.Empty;
            string sAmount = string.Empty;
            string sTaxAmount = string.Empty;
            string sCurrencyCode = string.Empty;
            string sReferenceNum = string.Empty;
            string sErrorNumbers = string.Empty;
            XElement oTaxElement;
            string PID = string.Empty;
            try
            {
                if (oExpCCTransactions != null)
                {
                    // Items is a lazy query enumerated while the loop edits each element. The
                    // edits change children and attributes, never the list of siblings being
                    // walked.
                    var Items = from item in oExpCCTransactions.Elements("ccexpense") where item != null select item;
                    if (Items != null)
                    {
                        foreach (var expense in Items)
                        {
                            // Every per-item variable is reset, so values from the previous item
                            // cannot leak into this item's checks or error entry.
                            sErrorNumbers = string.Empty;
                            sDescription = string.Empty;
                            sResourceId = string.Empty;
                            sTransactionId = string.Empty;
                            sTransDate = string.Empty;
                            sAmount = string.Empty;
                            sTaxAmount = string.Empty;
                            sCurrencyCode = string.Empty;
                            PID = string.Empty;
                            // Items that already carry remove="1", from the input or from an
                            // earlier duplicate check, are skipped without an error entry. Any
                            // other remove value is still validated.
                            if (expense.Attribute("remove") == null || !(expense.Attribute("remove").Value == "1")) // Skip if it is removed
                            {
                                // CULTURE ==> START
                                CultureInfo ciCulture;
                                // The optional culture element controls how this item's date and
                                // amounts are parsed. An unknown culture name throws
                                // CultureNotFoundException, which reaches the outer catch and
                                // makes the whole call return -1.
                                if (expense.Element("culture") != null)
                                    ciCulture = new CultureInfo(expense.Element("culture").Value);
                                else
                                    ciCulture = CultureInfo.CurrentCulture;

                                // pid is optional. It is the key GenerateErrorXml uses to group
                                // error numbers, so every item without one shares the empty key.
                                if (expense.Element("pid") != null)
                                    PID = expense.Element("pid").Value;

                                #region TransactionId Validation 
                                // TRANSACTION ID
                                if (expense.Element("transactionid") != null)
                                    sTransactionId = expense.Element("transactionid").Value;
                                // Error codes accumulate as semicolon-terminated tokens. This
                                // first check assigns instead of appending because sErrorNumbers
                                // was just reset.
                                if ((expense.Element("transactionid") == null) || (sTransactionId == ""))
                                {
                                    sErrorNumbers = "-1543;"; // Transction Id is Missing
                                }

                                #endregion

                                #region Resource ID Validation

                                // A missing resource, a missing id and a non-Guid id all add the
                                // same code. sResourceId keeps the invalid text in the last case,
                                // so it still takes part in the duplicate check and the error
                                // entry.
                                if (expense.Element("resource") != null)
                                {
                                    if (expense.Element("resource").Element("id") != null)
                                    {
                                        sResourceId = expense.Element("resource").Element("id").Value;
                                        if (!CPUtilities.ValidateGuid(sResourceId)) // Resource Id is not a guid value
                                            sErrorNumbers += "-1546;";
                                    }
                                    else
                                        sErrorNumbers += "-1546;"; // Resource Id is missing
                                }
                                else
                                    sErrorNumbers += "-1546;"; // Resource Id is missing
                                #endregion

                                #region Expense Date Validation

                                if (expense.Element("expensedate") != null)
                                    sTransDate = expense.Element("expensedate").Value;
                                if (sTransDate == "")
                                {
                                    sErrorNumbers += "-1544;"; // TransDate is Missing
                                }
                                else
                                {
                                    try
                                    {
                                        DateTime dtTransDate;
                                        // The date is parsed with the item's culture.
                                        // AdjustToUniversal converts only strings that carry an
                                        // offset or zone to UTC; a plain date is kept as written.
                                        // The date part is then rewritten as yyyy-MM-dd, so a
                                        // day-first string under a day-first culture and the same
                                        // date written month-first under en-US produce identical
                                        // text.
                                        if (DateTime.TryParse(sTransDate, ciCulture, DateTimeStyles.AdjustToUniversal, out dtTransDate)) // Conversion Successful
                                        {
                                            string sNewTransDate = dtTransDate.Date.ToString("yyyy-MM-dd");
                                            expense.SetElementValue("expensedate", sNewTransDate);
                                        }
                                        else
                                        {
                                            sTransDate = "";
                                            sErrorNumbers += "-1544;"; // TransDate not valid
                                        }
                                    }
                                    catch
                                    {
                                        sTransDate = "";
                                        sErrorNumbers += "-1544;"; // TransDate not valid
                                    }
                                }

                                #endregion

                                #region Amount Validation

                                if (expense.Element("amount") != null) // Element Exists
                                {
                                    sAmount = expense.Element("amount").Value;
                                }

                                if (sAmount == "")
                                {
                                    sErrorNumbers += "-1545;"; // Amount is Missing
                                }
                                else
                                {
                                    try
                                    {
                                        double dAmount;
                                        // NumberStyles.Number accepts the culture's group and
                                        // decimal separators, a sign and surrounding spaces, but
                                        // not a currency symbol. The value is written back in
                                        // invariant form, so "1.234,50" under de-DE becomes
                                        // 1234.5.
                                        if (double.TryParse(sAmount, NumberStyles.Number, ciCulture, out dAmount))
                                        {
                                            expense.SetElementValue("amount", dAmount.ToString("G", CultureInfo.InvariantCulture));
                                        }
                                        else
                                        {
                                            sAmount = "";
                                            sErrorNumbers += "-1545;"; // Amount is not valid
                                        }
                                    }
                                    catch
                                    {
                                        sAmount = "";
                                        sErrorNumbers += "-1545;"; // Amount is not valid
                                    }
                                }

                                #endregion

                                #region Tax Amount Validation

                                // A missing or empty tax amount is not an error. It is written as
                                // 0, so every saved item carries a taxamount element.
                                if (expense.Element("taxamount") == null) // Element Does Not Exist
                                {
                                    oTaxElement = new XElement("taxamount");
                                    oTaxElement.Value = "0";
                                    expense.Add(oTaxElement);
                                }
                                else
                                {
                                    sTaxAmount = expense.Element("taxamount").Value;
                                    if (sTaxAmount == "")
                                    {
                                        expense.SetElementValue("taxamount", "0");
                                    }
                                    else
                                    {
                                        try
                                        {
                                            double dTaxAmount;
                                            // The tax amount is parsed and rewritten the same way
                                            // as amount, with its own code, -1550, on failure.
                                            if (double.TryParse(sTaxAmount, NumberStyles.Number, ciCulture, out dTaxAmount))
                                            {
                                                expense.SetElementValue("taxamount", dTaxAmount.ToString("G", CultureInfo.InvariantCulture));
                                            }
                                            else
                                            {
                                                sTaxAmount = "";
                                                sErrorNumbers += "-1550;"; // Tax Amount not valid
                                            }
                                        }
                                        catch
                                        {
                                            sTaxAmount = "";
                                            sErrorNumbers += "-1550;"; // Tax Amount not valid
                                        }
                                    }
                                }
                                #endregion

                                #region Currency Code Validation

                                // Currency is optional: a missing or empty element passes. Only a
                                // non-empty code is looked up with ValidateCurrency, which costs
                                // one database query per item.
                                if (expense.Element("currency") != null) // Element Exists
                                {
                                    sCurrencyCode = expense.Element("currency").Value;
                                    if (sCurrencyCode != "")
                                        if (!ValidateCurrency(sCurrencyCode))
                                            sErrorNumbers += "-1549;"; // Invalid Currency
                                }

                                #endregion

                                // The duplicate check runs only when both IDs are present. It
                                // compares, ignoring case, against every sibling, including ones
                                // already marked remove. Two items sharing transaction T1 and
                                // resource R1 give a count of 2: both are marked remove and this
                                // first one gets -1552. The second is then skipped by the remove
                                // check, so one error entry reports the pair.
                                if (sTransactionId != string.Empty && sResourceId != string.Empty)
                                {
                                    var lItems = from item1 in oExpCCTransactions.Elements("ccexpense") where item1.Element("resource") != null && string.Equals((string)item1.Element("transactionid"), sTransactionId, StringComparison.OrdinalIgnoreCase) && string.Equals((string)item1.Element("resource").Element("id"), sResourceId, StringComparison.OrdinalIgnoreCase) select item1;
                                    var bRemoveFlag = false;
                                    if (lItems.Count() > 1)
                                    {
                                        foreach (var item in lItems)
                                        {
                                            item.SetAttributeValue("remove", "1");
                                            bRemoveFlag = true;
                                        }
                                    }
                                    if (bRemoveFlag)
                                    {
                                        sErrorNumbers += "-1552;"; // Duplicate xml entry for TransactionId and ResourceId
                                    }
                                }

                                //Error related code starts
                                if (sErrorNumbers != string.Empty)
                                {
                                    // Any error marks the item for removal. The description is
                                    // read only here because the error entry is its only use.
                                    expense.SetAttributeValue("remove", "1");
                                    if (expense.Element("description") != null)
                                        sDescription = expense.Element("description").Value;

                                    GenerateErrorXml(sTransactionId, sResourceId, sDescription, sErrorNumbers, ref oValidateErrorXml, PID);
                                } //Error related code ends
                                else
                                {
                                    // One passing item is enough to set 1, and nothing resets it
                                    // to 0, so later failures do not change the result.
                                    iResult = 1;
                                }
                            }
                        }
                    }
                    // Remove the error XMLs from the main XML
                    var lInvalidItems = from invalid in oExpCCTransactions.Elements("ccexpense") where invalid.Attribute("remove") != null select invalid;
                    // Removes every ccexpense that has a remove attribute of any value, whether
                    // set during this call or present in the input, so only items that passed
                    // remain for the save.
                    lInvalidItems.Remove();
                }
            }
                catch (Exception)
                {
                    // An exception from a culture, a currency lookup or error building ends the
                    // whole validation with -1. oValidateErrorXml keeps the entries added before
                    // the failure.
                    iResult = -1;                    
                }

                return iResult;
        }

        /// <summary>
        /// Adds or extends an entry in oValidateErrorXml, creating a &lt;root&gt; element on first
        /// use. Entries are keyed by pid: a new pid gets a full error element, while a repeated pid
        /// only has its error numbers appended.
        /// </summary>
        internal void GenerateErrorXml(string sTransactionId, string sResourceId, string sDescription, string sErrnum, ref XElement oValidateErrorXml, string sPId)
        {
            try
            {
                if (oValidateErrorXml == null)
                    oValidateErrorXml = XElement.Parse("<root></root>");
                // The first error element whose pid matches is reused. Two items sharing a pid, or
                // both lacking one, therefore end up in one entry that keeps the first item's
                // transaction, resource and description.
                XElement TempElement = oValidateErrorXml.Descendants("error").FirstOrDefault(err => err.Elements("pid").Any(pid => pid.Value == sPId));
                if (TempElement == null)
                {
                    // The last character is dropped when a semicolon occurs after position 0, so
                    // "-1543;-1546;" is stored as -1543;-1546. A string that is just ";" stays as
                    // it is.
                    oValidateErrorXml.Add(new XElement("error",
                        new XElement("pid", sPId),
                        new XElement("transactionid", sTransactionId),
                        new XElement("resourceid", sResourceId),
                        new XElement("description", sDescription),
                        new XElement("errmsg", "Validation error"),
                        new XElement("errnums", sErrnum.LastIndexOf(";") > 0 ? sErrnum.Substring(0, sErrnum.Length - 1) : sErrnum)));
                }
                else
                {
                    
                    var oErrNumElement = TempElement.Element("errnums");
                    // The stored numbers and the new ones are joined with a semicolon, then the
                    // trailing semicolon is dropped: a stored -1546 plus -1552; gives -1546;-1552.
                    sErrnum = oErrNumElement.Value.ToString() + ";" + sErrnum;
                    oErrNumElement.Value = sErrnum.LastIndexOf(";") > 0 ? sErrnum.Substring(0, sErrnum.Length - 1) : sErrnum;

                }
            }
            catch (Exception)
            {
                // Rethrows unchanged, so the failure reaches ValidateForCreditCard's catch and
                // turns its result into -1.
                throw;
            }

        }

        /// <summary>
        /// Treats the save procedure's output as a sequence of error elements without a root, and
        /// wraps it in &lt;root&gt; so XElement.Parse accepts several top-level elements. It
        /// returns the combined XML as a string and leaves the save errors appended to
        /// oValidateErrorXml as well.
        /// </summary>
        internal string MergeErrorXml(XElement oValidateErrorXml, string sSaveErrorXml)
        {
            var sFinalReturnXml = string.Empty;
            if (oValidateErrorXml == null)
            {
                // With no validation errors, the wrapped save output is returned whole, including
                // any non-error content. Text that does not parse as XML throws from here, outside
                // any catch in DataPortal_Execute.
                sFinalReturnXml = XElement.Parse("<root>" + sSaveErrorXml + "</root>").ToString();
            }
            else
            {
                // An empty save result returns the validation errors unchanged.
                if (sSaveErrorXml == "")
                    sFinalReturnXml = oValidateErrorXml.ToString();
                else
                {
                    // Only the error elements are taken from the save output here. Each one is
                    // added under the validation root, so the result has a single root holding
                    // both sets.
                    var saveXmlItems = from item in XElement.Parse("<root>" + sSaveErrorXml + "</root>").Elements("error") where item != null select item;
                    foreach (var item in saveXmlItems)
                    {
                        oValidateErrorXml.Add(item);
                    }
                    if (oValidateErrorXml != null)
                        sFinalReturnXml = oValidateErrorXml.ToString();

                }
            }
            return sFinalReturnXml;
        }

        /// <summary>
        /// Returns true when a non-deleted currency row has this code. Each call creates its own
        /// database object, separate from the one in DataPortal_Execute.
        /// </summary>
        internal bool ValidateCurrency(string sCode)
        {
            var bIsValid = false;
            var sqlstr = new StringBuilder(200);
            sqlstr.Append(@"SELECT TOP 1 1 ");
            sqlstr.Append(@"FROM   currency ");
            sqlstr.Append(@"WHERE  deleted = 0 ");
            sqlstr.Append(@"       AND code = @Code");

            var db = CPUtilities.CreateDatabase();
            using (var cmd = CPUtilities.GetSqlStringCommand(db, sqlstr.ToString()))
            {
                db.AddInParameter(cmd, "@Code", DbType.String, sCode);
                using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // TOP 1 limits the result to one row, so the loop body runs at most once and
                    // simply records that a row exists.
                    while (dr.Read())
                    {
                        bIsValid = true;
                    }
                }
            }
            return bIsValid;
        }
		#endregion

		#endregion
	}
}
