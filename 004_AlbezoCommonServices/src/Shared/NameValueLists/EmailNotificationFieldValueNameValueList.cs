/*
 * Loads a read-only list of lookup values for an email-notification condition field by running the
 * GetEmailConditionValues stored procedure. GetFieldValueList packs its arguments into a
 * CriteriaGetFieldValueList and passes it to the CSLA data portal, which calls DataPortal_Fetch
 * with that criteria. The fetch takes the logged-in user, language and company profile from the
 * global context and binds them with the criteria fields as parameters. It then adds one pair per
 * result row, keyed by a Guid, holding a FieldValueResult with that Guid, a description and a
 * field value.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Linq.Expressions;

using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

using Csla;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class EmailNotificationFieldValueNameValueList : CPNameValueListBase<Guid, EmailNotificationFieldValueNameValueList.FieldValueResult>
    {
        /// <summary>
        /// Callers get a filled, read-only list; they never call DataPortal_Fetch themselves.
        /// </summary>
        public static EmailNotificationFieldValueNameValueList GetFieldValueList(string searchCriteria, string searchValue, string entity, string fieldName, Int16 format, string operand, bool bUDF, Guid selectedId, string selectedCode)
        {
            return DataPortal.Fetch<EmailNotificationFieldValueNameValueList>( new CriteriaGetFieldValueList(searchCriteria, searchValue, entity, fieldName, format, operand, bUDF, selectedId, selectedCode));
        }

        protected void DataPortal_Fetch(CriteriaGetFieldValueList criteria)
        {
            // List-changed events stay off while rows are added in bulk and are turned back on
            // only after the list is locked again.
            this.RaiseListChangedEvents = false;

            // The list must be writable for Add to work; it is made read-only again once every row
            // is loaded.
            this.IsReadOnly = false;

            Guid lookupValueId;
            // Stays false unless the check inside the reader block finds a usable selected code.
            bool useSelectedCode = false;
            // determine whether to use the provided selected id or code
            SqlDatabase DBO = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(DBO, "GetEmailConditionValues"))
            {
                // The LoggedInUser context value must be a Guid string, or the Guid constructor
                // throws before the procedure runs.
                DBO.AddInParameter(cmd, "@resourceid", System.Data.DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                DBO.AddInParameter(cmd, "@entity", System.Data.DbType.String, criteria.Entity);
                DBO.AddInParameter(cmd, "@field", System.Data.DbType.String, criteria.FieldName);
                DBO.AddInParameter(cmd, "@format", System.Data.DbType.Int16, criteria.FieldFormat);
                DBO.AddInParameter(cmd, "@operand", System.Data.DbType.String, criteria.Operand);
                DBO.AddInParameter(cmd, "@criteria", System.Data.DbType.String, criteria.SearchCriteria);
                DBO.AddInParameter(cmd, "@bUDF", System.Data.DbType.Boolean, criteria.IsUDF);
                DBO.AddInParameter(cmd, "@value", System.Data.DbType.String, criteria.SearchValue);
                //LanguageSupport
                DBO.AddInParameter(cmd, "@Lang", System.Data.DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
                // Sends 1 only when the company profile, upper-cased, is exactly "ITD". For
                // example, "itd" gives 1, and "ITDX" or "ABC" give 0.
                DBO.AddInParameter(cmd, "@ITDFlag", System.Data.DbType.Byte, (ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper() == "ITD" ? 1 : 0));
                using (var reader = new CPSafeDataReader(DBO.ExecuteReader(cmd)))
                {
                    // selectedCode must not be null, since its Length is read. It is used only
                    // when it is non-empty and differs, ignoring case, from SelectedId's text. For
                    // example, SelectedCode "A1" with any Guid gives true, and a SelectedCode
                    // equal to the Guid string gives false.
                    if (criteria.SelectedCode.Length > 0 && String.Compare(criteria.SelectedId.ToString(), criteria.SelectedCode, StringComparison.OrdinalIgnoreCase) != 0)
                        useSelectedCode = true;

                    while(reader.Read())
                    {
                        // UDF rows take their key from column 1, so that column must hold a Guid
                        // for UDF fields. Other rows take it from column 0.
                        lookupValueId = criteria.IsUDF 
                            ? reader.GetGuid(1) 
                            : reader.GetGuid(0);
                        
                        // A row whose column-1 text matches SelectedCode, ignoring case, is
                        // re-keyed with SelectedId, so a lookup by the caller's selected id finds
                        // that row. Every matching row gets the same key.
                        if (useSelectedCode && String.Compare(reader.GetValue(1).ToString(), criteria.SelectedCode, StringComparison.OrdinalIgnoreCase) == 0)
                            lookupValueId = criteria.SelectedId;

                        // The pair key and FieldValueResult.Id are the same Guid. Column 2 becomes
                        // the description and column 1 the field value.
                        this.Add(new NameValuePair(
                            lookupValueId,
                            new FieldValueResult(
                            lookupValueId,                                
                            reader.GetValue(2).ToString(),
                            reader.GetValue(1).ToString()
                            )));

                    }
                }
            }

            // Locks the list so callers cannot add or remove items.
            this.IsReadOnly = true;

            this.RaiseListChangedEvents = true;
        }


        /// <summary>
        /// Carries the factory arguments through the data portal to DataPortal_Fetch. It is
        /// serializable so it can be sent with the portal call.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetFieldValueList : CPCriteriaBase<CriteriaGetFieldValueList>
        {
            /// <summary>
            /// The criteria properties use ReadProperty and LoadProperty, so reading and setting
            /// them skips CSLA authorization rules.
            /// </summary>
            internal string SearchCriteria
            {
                get { return ReadProperty(SearchCriteriaProperty); }
                set { LoadProperty(SearchCriteriaProperty, value); }
            }

            internal string SearchValue
            {
                get { return ReadProperty(SearchValueProperty); }
                set { LoadProperty(SearchValueProperty, value); }
            }

            internal string Entity
            {
                get { return ReadProperty(EntityProperty); }
                set { LoadProperty(EntityProperty, value); }
            }

            internal string FieldName
            {
                get { return ReadProperty(FieldNameProperty); }
                set { LoadProperty(FieldNameProperty, value); }
            }

            internal Int16 FieldFormat
            {
                get { return ReadProperty(FieldFormatProperty); }
                set { LoadProperty(FieldFormatProperty, value); }
            }

            internal string Operand
            {
                get { return ReadProperty(OperandProperty); }
                set { LoadProperty(OperandProperty, value); }
            }

            internal bool IsUDF
            {
                get { return ReadProperty(IsUDFProperty); }
                set { LoadProperty(IsUDFProperty, value); }
            }            

            internal Guid SelectedId
            {
                get { return ReadProperty(SelectedIdProperty); }
                set { LoadProperty(SelectedIdProperty, value); }
            }

            internal string SelectedCode
            {
                get { return ReadProperty(SelectedCodeProperty); }
                set { LoadProperty(SelectedCodeProperty, value); }
            }

            /// <summary>
            /// Leaves every property at its default; only the parameterised constructor fills the
            /// criteria.
            /// </summary>
            internal CriteriaGetFieldValueList() { /* Require use of factory method */ }

            /// <summary>
            /// Stores each argument unchanged, with no null or range checks. The fetch later
            /// depends on SelectedCode not being null.
            /// </summary>
            internal CriteriaGetFieldValueList(string searchCriteria, string searchValue, string entity, string fieldName, Int16 format, string operand, bool isUDF, Guid selectedId, string selectedCode)
            {
                SearchCriteria = searchCriteria;
                SearchValue = searchValue;
                Entity = entity;
                FieldName = fieldName;
                FieldFormat = format;
                Operand = operand;
                IsUDF = isUDF;
                SelectedId = selectedId;
                SelectedCode = selectedCode;
            }
            /// <summary>
            /// Static registrations tie each criteria property to CSLA's managed field storage;
            /// each lambda must name the matching property.
            /// </summary>
            public static readonly PropertyInfo<string> SearchCriteriaProperty = RegisterProperty<string>(c => c.SearchCriteria);
            public static readonly PropertyInfo<string> SearchValueProperty = RegisterProperty<string>(c => c.SearchValue);
            public static readonly PropertyInfo<string> EntityProperty = RegisterProperty<string>(c => c.Entity);
            public static readonly PropertyInfo<string> FieldNameProperty = RegisterProperty<string>(c => c.FieldName);
            /// <summary>
            /// short and Int16 are the same type, so this registration matches the Int16
            /// FieldFormat property.
            /// </summary>
            public static readonly PropertyInfo<Int16> FieldFormatProperty = RegisterProperty<short>(c => c.FieldFormat);
            public static readonly PropertyInfo<string> OperandProperty = RegisterProperty<string>(c => c.Operand);
            public static readonly PropertyInfo<bool> IsUDFProperty = RegisterProperty<bool>(c => c.IsUDF);

            public static readonly PropertyInfo<Guid> SelectedIdProperty = RegisterProperty<Guid>(c => c.SelectedId);
            public static readonly PropertyInfo<string> SelectedCodeProperty = RegisterProperty<string>(c => c.SelectedCode);
        }

        /// <summary>
        /// An individual row in the EmailNotificationFieldValueNameValueList
        /// </summary>
        [Serializable()]
        public class FieldValueResult : CPReadOnlyBase<FieldValueResult>
        {

            #region Properties

            /// <summary>
            /// Gets the Id.
            /// </summary>
            /// <value>The Id.</value>
            public Guid Id
            {
                // GetProperty goes through CSLA's read authorization, unlike the ReadProperty
                // calls in the criteria class.
                get { return GetProperty(IdProperty); }
                // The setter is private, so values are set only through the three-argument
                // constructor.
                private set { LoadProperty(IdProperty, value); }
            }

            /// <summary>
            /// Gets the description.
            /// </summary>
            /// <value>The description.</value>
            public string Description
            {
                get { return GetProperty(DescriptionProperty); }
                private set { LoadProperty(DescriptionProperty, value); }
            }

            /// <summary>
            /// Gets the field value.
            /// </summary>
            /// <value>The field value.</value>
            public string FieldValue
            {
                get { return GetProperty(FieldValueProperty); }
                private set { LoadProperty(FieldValueProperty, value); }
            }

            #endregion

            #region Constructors

            /// <summary>
            /// Initializes a new instance of the FieldValueResult class.
            /// </summary>
            public FieldValueResult() { }


            /// <summary>
            /// Used by DataPortal_Fetch for each row. The id is the same Guid as the list key,
            /// which may be the caller's SelectedId rather than the database value.
            /// </summary>
            public FieldValueResult(Guid id, string description, string fieldValue)
            {
                Id = id;
                Description = description;
                FieldValue = fieldValue;
            }

            #endregion


            /// <summary>
            /// Registers the three managed properties that back Id, Description and FieldValue.
            /// </summary>
            public static readonly PropertyInfo<Guid> IdProperty = RegisterProperty<Guid>(c => c.Id);
            public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(c => c.Description);
            public static readonly PropertyInfo<string> FieldValueProperty = RegisterProperty<string>(c => c.FieldValue);
        }
    }
}
