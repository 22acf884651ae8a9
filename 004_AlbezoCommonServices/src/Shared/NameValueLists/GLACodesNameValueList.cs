/*
 * Loads read-only lists of general-ledger account codes keyed by code id, and the CSLA data portal
 * picks the query from the criteria type each static factory passes. GetGLACodes sends no criteria
 * and gets revenue-account codes. GetInvoiceGLACodes sends a bool and gets invoice tax or
 * distribution codes. GetList sends a string and gets every non-deleted code with a localized type
 * caption, creator and updater names, audit dates and a flag telling whether anything still
 * references it. The first two loaders fill only the id and description of each Result and put
 * placeholder values in the rest.
 */
using System;
using System.Data.SqlTypes;
using System.Data;
using System.Data.Common;
using Csla;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using System.Data.SqlClient;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.Shared.CommandObjects;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Name-value list for available GL Acount Codes
    /// </summary>
    [Serializable()]
    public class GLACodesNameValueList : CPNameValueListBase<Guid, GLACodesNameValueList.Result>
    {
        /// <summary>
        /// Retrieves the revenue account GLA codes.
        /// </summary>
        public static GLACodesNameValueList GetGLACodes()
        {
            // With no criteria the portal calls the parameterless DataPortal_Fetch; nothing is
            // cached, so each call queries the database.
            return DataPortal.Fetch<GLACodesNameValueList>();

        }

        /// <summary>
        /// Retrieves the invoice tax or distribution GLA codes.
        /// </summary>
        /// <param name="taxDistribution">True for getting the tax GL accounts, False for getting the Distribution Accounts.</param>
        /// <returns></returns>
        public static GLACodesNameValueList GetInvoiceGLACodes(bool taxDistribution)
        {
            // Wrapping the flag in a SingleCriteria of bool is what routes the call to the bool
            // overload of DataPortal_Fetch.
            return DataPortal.Fetch<GLACodesNameValueList>(new SingleCriteria<GLACodesNameValueList, bool>(taxDistribution));
        }

        /// <summary>
        /// Retrieves all GLA codes with their type captions, audit details and deletability.
        /// </summary>
        public static GLACodesNameValueList GetList(string orintall)
        {
            // A SingleCriteria of string routes the call to the third DataPortal_Fetch overload,
            // the one that returns captions, audit details and deletability.
            return DataPortal.Fetch<GLACodesNameValueList>(new SingleCriteria<GLACodesNameValueList, string>(orintall));
        }

        #region Data Access
        /// <summary>
        /// Loads a GLACodesNameValueList collection of revenue account codes.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            // Change events are off and the list is writable only while rows are added; every
            // loader in this class uses the same bracket.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var cmdProvider = CPUtilities.CreateDatabase();

            StringBuilder dynamicSQL = new StringBuilder();

            dynamicSQL.Append("SELECT ID, Description ");
            dynamicSQL.Append("FROM  GLACodes WITH (NOLOCK) ");
            // Upper makes the match independent of stored case, so a type stored as 'RevAc'
            // matches; rows whose type is null fail the comparison and are left out.
            dynamicSQL.Append("WHERE Deleted = 0x0 AND Upper(GLACodestype)='REVAC' ");
            dynamicSQL.Append("ORDER BY Description ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(cmdProvider, dynamicSQL.ToString()))
            using (CPSafeDataReader dr = new CPSafeDataReader(cmdProvider.ExecuteReader(dbCommand)))
            {
                while (dr.Read())
                {
                    // Only the id and description come from the query; the other Result fields get
                    // empty strings, an IdentityField of two empty strings, SmartDate values built
                    // from DateTime.MinValue and Deletable false, so only GLACodeID and
                    // GLACodeName carry data.
                    this.Add(new NameValuePair(dr.GetGuid("ID"), new Result(dr.GetGuid("ID"), dr.GetString("Description"), string.Empty, string.Empty, new IdentityField<string>(string.Empty, string.Empty), string.Empty, new SmartDate(DateTime.MinValue), string.Empty, new SmartDate(DateTime.MinValue), false)));
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Loads a GLACodesNameValueList collection by invoice GL Account Type.
        /// </summary>
        /// <param name="criteria">True for the tax GL accounts, False for the distribution accounts.</param>
        protected void DataPortal_Fetch(SingleCriteria<GLACodesNameValueList, bool> criteria)
        {

            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var database = CPUtilities.CreateDatabase();

            StringBuilder dynamicSQL = new StringBuilder();

            dynamicSQL.Append("SELECT  ID, Description ");
            dynamicSQL.Append("FROM    GLACodes WITH (NOLOCK) ");
            dynamicSQL.Append("WHERE   Deleted = 0x0 ");
            // ISNULL turns a missing type into an empty string and UPPER removes case, so the
            // uppercase parameter matches stored values such as 'TaxIn' or 'DisIn', and untyped
            // rows never match.
            dynamicSQL.Append("        AND UPPER(ISNULL(GLACodesType, '')) = @GLACodesType ");
            dynamicSQL.Append("ORDER BY Description ");

            using (DbCommand cmdProvider = CPUtilities.GetSqlStringCommand(database, dynamicSQL.ToString()))
            {
                // The parameter is bound after the command is built and before it runs; for
                // example, criteria.Value true sends "TAXIN" and returns tax accounts, while false
                // sends "DISIN" and returns distribution accounts.
                database.AddInParameter(cmdProvider, "@GLACodesType", System.Data.DbType.String, criteria.Value ? "TAXIN" : "DISIN");

                using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(cmdProvider)))
                {
                    while (dr.Read())
                    {
                        // Rows are filled the same way as in the parameterless loader, with only
                        // id and description read.
                        this.Add(new NameValuePair(dr.GetGuid("ID"), new Result(dr.GetGuid("ID"), dr.GetString("Description"), string.Empty, string.Empty, new IdentityField<string>(string.Empty, string.Empty), string.Empty, new SmartDate(DateTime.MinValue), string.Empty, new SmartDate(DateTime.MinValue), false)));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Loads all GL account codes with their type captions, audit details and whether they can be deleted.
        /// </summary>
        /// <param name="criteria">The criteria filter.</param>
        protected void DataPortal_Fetch(SingleCriteria<GLACodesNameValueList, string> criteria)
        {

            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var database = CPUtilities.CreateDatabase();

            // Variables
            const string invoiceCaption = "Invoice";
            // The description looked up here is passed as the extra argument of the three invoice
            // captions bound below.
            string invoiceCaptionPlural = CommandObjects.GetDescriptionCommand.GetCaptionDescription("SingularTitle", invoiceCaption).Description;

            // Initialize the container object needed for globalization.
            PageContentNameValueList captions = PageContentNameValueList.GetStrings(
                new string[]{ 
                // Balance Title
                "41642", 
                // Distribution Title
                "41643", 
                // Tax Title
                "41644",                                 
                // ExpBalance Title
                "41639", 
                // ExpDistribution Title
                "41640", 
                // ExpTax Title
                "41641",
                // RevenueAccount Title
                "41645", 
                // Not Available
                "41648"
            });

            // Build the comprehensive SQL statement.
            StringBuilder dynamicSQL = new StringBuilder(2667);

            // Each ISNULL in the select list turns a missing text column into an empty string, so
            // the reader gets no null for these fields.
            dynamicSQL.Append(" SELECT\tg.ID 'GLAccountsId' ");
            dynamicSQL.Append("\t\t, ISNULL(g.GLACode, '') 'GLACode' ");
            dynamicSQL.Append("\t\t, ISNULL(g.[Description], '') 'Description' ");
            dynamicSQL.Append("\t    , ISNULL(g.GLACodesType, '') 'GLACodesType' ");
            dynamicSQL.Append("\t    , ISNULL(g.GLAIndex, '') 'GLAIndex' ");
            // The CASE maps each stored type code to a caption sent in as a parameter, so the
            // database returns the localized text directly; for example, a row typed 'DisEx' gets
            // the value bound to @ExpDistributionCaption, and an unrecognized code gets an empty
            // caption.
            dynamicSQL.Append("\t    , CASE  ");
            dynamicSQL.Append("\t    \t\tWHEN g.GLACodesType = 'BalEx' THEN @ExpBalanceCaption ");
            dynamicSQL.Append("\t    \t\tWHEN g.GLACodesType = 'DisEx' THEN @ExpDistributionCaption ");
            dynamicSQL.Append("\t    \t\tWHEN g.GLACodesType = 'TaxEx' THEN @ExpTaxCaption ");
            dynamicSQL.Append("\t    \t\tWHEN g.GLACodesType = 'BalIn' THEN @InvBalanceCaption ");
            dynamicSQL.Append("\t    \t\tWHEN g.GLACodesType = 'DisIn' THEN @InvDistributionCaption ");
            dynamicSQL.Append("\t    \t\tWHEN g.GLACodesType = 'TaxIn' THEN @InvTaxCaption ");
            dynamicSQL.Append("\t    \t\tWHEN g.GLACodesType = 'RevAc' THEN @RevenueAccountCaption ");
            dynamicSQL.Append("\t    \t\tELSE '' ");
            dynamicSQL.Append("\t    \tEND 'GLACodesTypeCaption' ");
            // Creator and updater names come from outer joins to Resources, and a missing resource
            // falls back to the not-available caption instead of null.
            dynamicSQL.Append("\t    , ISNULL( ru.FullName, @NotAvailableCaption)  'UpdatedBy' ");
            dynamicSQL.Append("\t    , g.UpdatedOn ");
            dynamicSQL.Append("\t    , ISNULL( rc.FullName, @NotAvailableCaption)  'CreatedBy' ");
            dynamicSQL.Append("\t    , g.CreatedOn ");
            // A code is deletable only when the reference subquery below found no row for its id.
            dynamicSQL.Append("\t\t, CASE WHEN a.Ref IS NULL THEN CAST(1 AS BIT) ELSE CAST(0 AS BIT) END 'Deletable' ");

            dynamicSQL.Append(" FROM\tGLACodes g  WITH (NOLOCK) ");
            dynamicSQL.Append(" \t\tLEFT OUTER JOIN (");
            // The derived table gathers every account id referenced by expense billable and
            // non-billable accounts, by revenue-type debit and credit segments, and by the default
            // invoice account of non-deleted workgroups. Each branch maps null to Guid.Empty and
            // then discards that value, so only set references remain. UNION removes duplicates,
            // so the outer join matches a code at most once and each code still yields a single
            // row.
            dynamicSQL.Append("\t\t\t\t\t\tSELECT\tISNULL(e.BillableGLAId, '" + Guid.Empty + "') 'Ref'");
            dynamicSQL.Append("\t\t\t\t\t\tFROM\tExpenseGLAs e WITH (NOLOCK)");
            dynamicSQL.Append("                     WHERE\tISNULL(e.BillableGLAId, '" + Guid.Empty + "') <> '" + Guid.Empty + "' ");
            dynamicSQL.Append("\t\t\t\t\t\tUNION ");
            dynamicSQL.Append("\t\t\t\t\t\tSELECT\tISNULL(e.NonBillableGLAId, '" + Guid.Empty + "') 'Ref' ");
            dynamicSQL.Append("\t\t\t\t\t\tFROM\tExpenseGLAs e WITH (NOLOCK)");
            dynamicSQL.Append("                     WHERE\tISNULL(e.NonBillableGLAId, '" + Guid.Empty + "') <> '" + Guid.Empty + "' ");
            dynamicSQL.Append("\t\t\t\t\t\tUNION ");
            dynamicSQL.Append("\t\t\t\t\t\tSELECT\tISNULL(rt.DR_RevRec_GLA_Seg_1, '" + Guid.Empty + "') 'Ref' ");
            dynamicSQL.Append("\t\t\t\t\t\tFROM\tRevenueTypeGLA rt  WITH (NOLOCK) ");
            dynamicSQL.Append("                     WHERE\tISNULL(rt.DR_RevRec_GLA_Seg_1, '" + Guid.Empty + "') <> '" + Guid.Empty + "' ");
            dynamicSQL.Append("\t\t\t\t\t\tUNION \t\t\t\t\t\t\t");
            dynamicSQL.Append("\t\t\t\t\t\tSELECT\tISNULL(rt.CR_RevRec_GLA_Seg_1, '" + Guid.Empty + "') 'Ref' ");
            dynamicSQL.Append("\t\t\t\t\t\tFROM\tRevenueTypeGLA rt  WITH (NOLOCK) ");
            dynamicSQL.Append("                     WHERE\tISNULL(rt.CR_RevRec_GLA_Seg_1, '" + Guid.Empty + "') <> '" + Guid.Empty + "' ");
            dynamicSQL.Append("\t\t\t\t\t\tUNION ");
            dynamicSQL.Append("\t\t\t\t\t\tSELECT\tISNULL(W.DefaultInvoiceGLAId, '" + Guid.Empty + "') 'Ref' ");
            dynamicSQL.Append("\t\t\t\t\t\tFROM\tWorkgroup W  WITH (NOLOCK) ");
            dynamicSQL.Append("\t\t\t\t\t\tWHERE\tw.Deleted = 0x0 ");
            dynamicSQL.Append("                             AND ISNULL(W.DefaultInvoiceGLAId, '" + Guid.Empty + "') <> '" + Guid.Empty + "' ");
            dynamicSQL.Append("\t\t\t\t\t) a on a.Ref = g.Id ");
            // These joins only supply names; a code whose creator or updater is not in Resources
            // is still kept.
            dynamicSQL.Append("\t\tLEFT OUTER JOIN Resources ru  WITH (NOLOCK) ON ru.ResourceId = G.UpdatedBy ");
            dynamicSQL.Append("\t\tLEFT OUTER JOIN Resources rc  WITH (NOLOCK) ON rc.ResourceId = G.CreatedBy ");
            // Ordering by GLACode, then Description, sets the order in which rows are added to the
            // list.
            dynamicSQL.Append(" WHERE\tG.Deleted = 0x0 ");
            dynamicSQL.Append(" ORDER BY GLACode, [Description] ");

            using (DbCommand cmdProvider = CPUtilities.GetSqlStringCommand(database, dynamicSQL.ToString()))
            {
                database.AddInParameter(cmdProvider, "@Language", System.Data.DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
                database.AddInParameter(cmdProvider, "@ITDFlag", DbType.Boolean, ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper().Equals("ITD"));
                // Each caption parameter is read from the page-content list fetched above, using
                // the same key that list was requested with.
                database.AddInParameter(cmdProvider, "@ExpBalanceCaption", System.Data.DbType.String, captions.GetPageContentValue("41639"));
                database.AddInParameter(cmdProvider, "@ExpDistributionCaption", System.Data.DbType.String, captions.GetPageContentValue("41640"));
                database.AddInParameter(cmdProvider, "@ExpTaxCaption", System.Data.DbType.String, captions.GetPageContentValue("41641"));
                database.AddInParameter(cmdProvider, "@RevenueAccountCaption", System.Data.DbType.String, captions.GetPageContentValue("41645"));
                // The three invoice captions also receive the looked-up invoice description as an
                // extra argument, so their text can include it.
                database.AddInParameter(cmdProvider, "@InvBalanceCaption", System.Data.DbType.String, captions.GetPageContentValue("41642", new string[] { invoiceCaptionPlural }));
                database.AddInParameter(cmdProvider, "@InvDistributionCaption", System.Data.DbType.String, captions.GetPageContentValue("41643", new string[] { invoiceCaptionPlural }));
                database.AddInParameter(cmdProvider, "@InvTaxCaption", System.Data.DbType.String, captions.GetPageContentValue("41644", new string[] { invoiceCaptionPlural }));
                database.AddInParameter(cmdProvider, "@NotAvailableCaption", DbType.String, captions.GetPageContentValue("41648"));

                using (CPSafeDataReader safeDataReader = new CPSafeDataReader(database.ExecuteReader(cmdProvider)))
                {
                    while (safeDataReader.Read())
                    {
                        // The key and the Result id both come from GLAccountsId; the type code and
                        // its caption column are read together into the IdentityField, and
                        // UpdatedOn and CreatedOn are read as SmartDate values.
                        this.Add(new NameValuePair(
                                 safeDataReader.GetGuid("GLAccountsId"),
                                 new Result(safeDataReader.GetGuid("GLAccountsId"),
                                            safeDataReader.GetString("Description"),//Name
                                            safeDataReader.GetString("GLACode"),
                                            safeDataReader.GetString("GLAIndex"),
                                            safeDataReader.GetCodeField("GLACodesType", "GLACodesTypeCaption"),
                                            safeDataReader.GetString("UpdatedBy"),
                                            safeDataReader.GetSmartDate("UpdatedOn"),
                                            safeDataReader.GetString("CreatedBy"),
                                            safeDataReader.GetSmartDate("CreatedOn"),
                                            safeDataReader.GetBoolean("Deletable"))));
                    }
                }
            }

            // Locks the loaded list again and resumes change events.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        #endregion

        #region Result
        /// <summary>
        /// Defines the columns and data type
        /// of a GL Acount Code.
        /// </summary>
        [Serializable()]
        public class Result
        {
            /// <summary>
            /// Plain auto-properties with public setters and no CSLA property registration, so any
            /// holder can change them after loading.
            /// </summary>
            public Guid GLACodeID { get; set; }
            /// <summary>
            /// Holds the Description column, not the GLACode column.
            /// </summary>
            public string GLACodeName { get; set; }
            public string GLACode { get; set; }
            public string GLAIndex { get; set; }
            public IdentityField<string> GLACodesType { get; set; }
            public string UpdatedBy { get; set; }
            public SmartDate UpdatedOn { get; set; }
            public string CreatedBy { get; set; }
            public SmartDate CreatedOn { get; set; }
            public bool Deletable { get; set; }

            /// <summary>
            /// Arguments map one-to-one onto the properties in declaration order, so adding a
            /// column means extending this signature and all three loader calls.
            /// </summary>
            public Result(Guid id, string name, string glacode, string glaindex, IdentityField<string> codestype, string updatedby, SmartDate updatedon, string createdby, SmartDate createdon, bool deletable)
            {
                this.GLACodeID = id;
                this.GLACodeName = name;
                this.GLACode = glacode;
                this.GLAIndex = glaindex;
                this.GLACodesType = codestype;
                this.UpdatedBy = updatedby;
                this.UpdatedOn = updatedon;
                this.CreatedBy = createdby;
                this.CreatedOn = createdon;
                this.Deletable = deletable;
            }


        }
        #endregion
    }
}
