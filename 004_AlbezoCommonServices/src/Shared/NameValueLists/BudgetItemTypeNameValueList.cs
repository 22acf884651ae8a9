/*
 * Loads budget item types into read-only lists keyed by each type's Guid code, with a Result
 * object as each value. Both static factories go through the CSLA DataPortal, which passes their
 * argument to the DataPortal_Fetch overload whose parameter type matches it. A string argument
 * loads every non-deleted type and marks whether each is a default for that type string. A
 * criteria object runs a prefix search on Description that returns codes and descriptions only.
 * The Criteria class carries the search arguments, and the Result class holds one row's values.
 */
using System;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System.Linq.Expressions;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable]
    public class BudgetItemTypeNameValueList : CPNameValueListBase<Guid, BudgetItemTypeNameValueList.Result>
    {
        /// <summary>
        /// get List by Type
        /// </summary>
        /// <param name="sType"></param>
        /// <returns></returns>
        public static BudgetItemTypeNameValueList GetList(string sType)
        {
            // The string argument selects the DataPortal_Fetch(string) overload below.
            return DataPortal.Fetch<BudgetItemTypeNameValueList>(sType);
        }

        /// <summary>
        /// Get Budget Item Type by input letter
        /// </summary>
        /// <param name="searchString"></param>
        /// <param name="maxRecords"></param>
        /// <returns></returns>
        public static BudgetItemTypeNameValueList GetBudgetItemTypByInputLetter(string searchString, int maxRecords)
        {
            // The criteria object selects the
            // DataPortal_Fetch(CriteriaGetBudgetItemTypeByInputLetter) overload; maxRecords is
            // passed on unchanged and increased by one only at query time.
            return DataPortal.Fetch<BudgetItemTypeNameValueList>(new CriteriaGetBudgetItemTypeByInputLetter(searchString, maxRecords));
        }

        protected void DataPortal_Fetch(string sType)
        {
            // List-changed events are off and the list is made writable while it fills, then both
            // are restored after the reader is done.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            Database db = CPUtilities.CreateDatabase();
            StringBuilder strSQL = new StringBuilder();

            strSQL.Append(" SELECT BI.Code, BI.Description ,BI.ExcludedFromBudget,ISNULL(D.AllowOverride, 0) as AllowOverride,  ");
            // When the left join finds no DefaultBudgetItemType row, D.BudgetItemType is NULL and
            // ISNULL maps it to the compared value, so IsDefault is 0; a joined row gives 1.
            // AllowOverride likewise falls back to 0.
            strSQL.Append(" CASE WHEN ISNULL(D.BudgetItemType, '00000000-0000-0000-0000-000000000000') = '00000000-0000-0000-0000-000000000000'  THEN 0 ELSE 1 END as IsDefault  ");
            strSQL.Append(" FROM BudgetItemType BI  WITH (NOLOCK) LEFT OUTER JOIN DefaultBudgetItemType D  WITH (NOLOCK) ");
            // The @Type filter sits in the ON clause rather than WHERE, so every non-deleted item
            // type is returned even when it has no default row for that type.
            strSQL.Append(" ON BI.Code =D.BudgetItemType  and D.Type = @Type  ");
            strSQL.Append(" WHERE BI.Deleted=0 ORDER BY Description");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, strSQL.ToString()))
            {
                db.AddInParameter(cmd, "@Type", DbType.String, sType);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // Code is used both as the pair's key and inside the Result. IsDefault
                        // comes from a CASE expression, which yields an integer, so it is read
                        // with GetValue and turned into a bool with Convert.ToBoolean.
                        this.Add(new NameValuePair(dr.GetGuid("Code"), new Result(dr.GetGuid("Code"), dr.GetString("Description"), dr.GetBoolean("ExcludedFromBudget"), dr.GetBoolean("AllowOverride"), Convert.ToBoolean(dr.GetValue("IsDefault")))));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Get Budget Item Type by search String
        /// </summary>
        /// <param name="criteria"></param>
        protected void DataPortal_Fetch(CriteriaGetBudgetItemTypeByInputLetter criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            Database db = CPUtilities.CreateDatabase();
            StringBuilder strSQL = new StringBuilder();

            strSQL.Append("SELECT DISTINCT top (@MaxRecords) BI.Code, BI.Description ");
            strSQL.Append("FROM BudgetItemType BI  WITH (NOLOCK) ");
            // The pattern is the search string followed by %, so "Tra" matches any description
            // that starts with "Tra". Wildcard characters typed into the search string keep their
            // meaning unless they are prefixed with the | escape character.
            strSQL.Append("WHERE BI.Deleted=0 AND BI.Description like @Name + '%' ESCAPE '|' ");
            strSQL.Append("ORDER BY BI.Description");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, strSQL.ToString()))
            {
                db.AddInParameter(cmd, "@Name", DbType.String, criteria.SearchString);
                // One row more than requested is fetched, so with maxRecords 10 the list can hold
                // up to 11 entries.
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords + 1);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // Search results set ExcludedFromBudget, AllowOverride and IsDefault to
                        // false whatever the database holds, because this query reads only Code
                        // and Description.
                        this.Add(new NameValuePair(dr.GetGuid("Code"), new Result(dr.GetGuid("Code"), dr.GetString("Description"), false, false, false)));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        #region Criteria

        /// <summary>
        /// Criteria for the prefix search. Its two values are CSLA-registered properties, so they
        /// travel with the object through the data portal.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetBudgetItemTypeByInputLetter : CPCriteriaBase<CriteriaGetBudgetItemTypeByInputLetter>
        {
            internal CriteriaGetBudgetItemTypeByInputLetter()
            { }

            internal CriteriaGetBudgetItemTypeByInputLetter(string strSearchString, int intMaxRecords)
            {
                this.SearchString = strSearchString;
                this.MaxRecords = intMaxRecords;
            }

            /// <summary>
            /// Prefix that the query matches against the start of Description.
            /// </summary>
            internal static PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get
                {
                    return ReadProperty(SearchStringProperty);
                }
                set
                {
                    LoadProperty(SearchStringProperty, value);
                }
            }

            /// <summary>
            /// Requested row count; the query adds one to it before using it as TOP.
            /// </summary>
            internal static PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get
                {
                    return ReadProperty(MaxRecordsProperty);
                }
                set
                {
                    LoadProperty(MaxRecordsProperty, value);
                }
            }

        }

        #endregion

        #region Result Class

        /// <summary>
        /// Name-value list for Budget Item Type.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {
            /// <summary>
            /// Code and Description have private setters and can only be set by the constructor,
            /// while the three flag properties keep public setters.
            /// </summary>
            public static readonly PropertyInfo<Guid> CodeProperty = RegisterProperty<Guid>(c => c.Code);
            public Guid Code
            {
                get
                {
                    return GetProperty(CodeProperty);
                }
                private set
                {
                    LoadProperty(CodeProperty, value);
                }
            }

            public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(c => c.Description);
            public string Description
            {
                get
                {
                    return GetProperty(DescriptionProperty);
                }
                private set
                {
                    LoadProperty(DescriptionProperty, value);
                }
            }
            public static readonly PropertyInfo<bool> ExcludedFromBudgetProperty = RegisterProperty<bool>(c => c.ExcludedFromBudget);
            public bool ExcludedFromBudget
            {
                get
                {
                    return GetProperty(ExcludedFromBudgetProperty);
                }
                set
                {
                    LoadProperty(ExcludedFromBudgetProperty, value);
                }
            }

            public static readonly PropertyInfo<bool> AllowOverrideProperty = RegisterProperty<bool>(c => c.AllowOverride);
            public bool AllowOverride
            {
                get
                {
                    return GetProperty(AllowOverrideProperty);
                }
                set
                {
                    LoadProperty(AllowOverrideProperty, value);
                }
            }

            public static readonly PropertyInfo<bool> IsDefaultProperty = RegisterProperty<bool>(c => c.IsDefault);
            public bool IsDefault
            {
                get
                {
                    return GetProperty(IsDefaultProperty);
                }
                set
                {
                    LoadProperty(IsDefaultProperty, value);
                }
            }
            public Result()
            { }

            /// <summary>
            /// Every value goes through the property setters, which use LoadProperty to store them.
            /// </summary>
            public Result(Guid code, string description, bool ExcludedFromBudget, bool allowOverride, bool isDefault)
            {
                this.Code = code;
                this.Description = description;
                this.ExcludedFromBudget = ExcludedFromBudget;
                this.AllowOverride = allowOverride;
                this.IsDefault = isDefault;
            }
        }

        #endregion
    }
}
