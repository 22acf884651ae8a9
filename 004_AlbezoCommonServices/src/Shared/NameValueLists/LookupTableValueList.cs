/*
 * Builds a read-only list of key and description string pairs from any table whose name and two
 * column names the caller supplies. Both factory methods pack those names and an optional key
 * value into a CriteriaGetLookupRecords object. They pass it to the CSLA data portal, which calls
 * DataPortal_Fetch. The fetch bracket-quotes each name with QuoteName and builds a SELECT ordered
 * by the description column. It adds a WHERE on the key column only when a key value was given,
 * then adds one pair per row while the list is briefly unlocked.
 */
using System;
using System.Data;
using System.Linq;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Load a NameValueList of key and description pairs from a lookup table.
    /// </summary>
    [Serializable]
    public class LookupTableValueList : CPNameValueListBase<string, string>
    {
        #region Factory Methods

        /// <summary>
        /// Load the description of the lookup record with the given key.
        /// </summary>
        /// <param name="sTable"></param>
        /// <param name="sTableId"></param>
        /// <param name="sTableDesc"></param>
        /// <param name="sValue"></param>
        /// <returns></returns>
        public static LookupTableValueList GetLookupDesc(string sTable, string sTableId, string sTableDesc, string sValue)
        {
            // sValue becomes the key to match, so the result holds only rows whose key column
            // equals it: usually zero or one pair, but several if the key column is not unique.
            return Csla.DataPortal.Fetch<LookupTableValueList>(new CriteriaGetLookupRecords(sTable, sTableId, sTableDesc, sValue));
        }
        /// <summary>
        /// Load all records of the lookup table.
        /// </summary>
        /// <param name="sTable"></param>
        /// <param name="sTableId"></param>
        /// <param name="sTableDesc"></param>
        /// <returns></returns>
        public static LookupTableValueList GetLookupRecords(string sTable, string sTableId, string sTableDesc)
        {
            // The empty string is the value DataPortal_Fetch tests for to leave out the WHERE
            // clause, so every row of the table is returned.
            return Csla.DataPortal.Fetch<LookupTableValueList>(new CriteriaGetLookupRecords(sTable, sTableId, sTableDesc, ""));
        }

        #endregion

        #region Constructor

        public LookupTableValueList() { }

        #endregion

        #region Data Access

        #region Criteria

        /// <summary>
        /// Identifies the lookup table, its key and description columns and an optional key value.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetLookupRecords : CPCriteriaBase<CriteriaGetLookupRecords>
        {

            #region Properties

            /// <summary>
            /// The four values live in CSLA managed fields registered at the end of the class, so
            /// they travel with the criteria object when the data portal serializes it.
            /// </summary>
            internal string Table
            {
                get { return this.ReadProperty<string>(TableProperty); }
                set { this.LoadProperty<string>(TableProperty, value); }
            }

            internal string TableId
            {
                get { return this.ReadProperty<string>(TableIdProperty); }
                set { this.LoadProperty<string>(TableIdProperty, value); }
            }

            internal string TableDesc
            {
                get { return this.ReadProperty<string>(TableDescProperty); }
                set { this.LoadProperty<string>(TableDescProperty, value); }
            }

            /// <summary>
            /// This is the key value to match, and an empty string means no filter. It must not be
            /// null, because DataPortal_Fetch reads its Length.
            /// </summary>
            internal string sValue
            {
                get { return this.ReadProperty<string>(sValueProperty); }
                set { this.LoadProperty<string>(sValueProperty, value); }
            }

            #endregion

            #region Constructors

            internal CriteriaGetLookupRecords()
            {
                // force use of factory methods
            }

            internal CriteriaGetLookupRecords(string sTable, string sTableId, string sTableDesc,string strValue)
            {
                this.Table = sTable;
                this.TableId = sTableId;
                this.TableDesc = sTableDesc;
                this.sValue = strValue;
            }

            #endregion

            #region Property Defs

            /// <summary>
            /// RegisterProperty takes the property name from the lambda, tying each PropertyInfo to
            /// the matching accessor above.
            /// </summary>
            internal static PropertyInfo<String> TableProperty = RegisterProperty<String>(c => c.Table);
            internal static PropertyInfo<String> TableIdProperty = RegisterProperty<String>(c => c.TableId);
            internal static PropertyInfo<String> TableDescProperty = RegisterProperty<String>(c => c.TableDesc);
            internal static PropertyInfo<String> sValueProperty = RegisterProperty<String>(c => c.sValue);

            #endregion
        }

        #endregion

        #region Data Access

        /// <summary>
        /// Load the NameValueListBase object with the key and description
        /// pairs of the lookup table.
        /// </summary>
        /// <param name="criteria"></param>
        protected void DataPortal_Fetch(CriteriaGetLookupRecords criteria)
        {
            ServerSettingsInfo settings = (ServerSettingsInfo)ApplicationContext.GlobalContext["ServerSettingsInfo"];
            // Change notifications stay off while the list is filled, and IsReadOnly must be false
            // for Add to be accepted. Both are restored in reverse order at the end of the method.
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder cmdText = new StringBuilder();

            // Table and column names cannot be passed as SQL parameters, so they are
            // bracket-quoted and written into the text; only the key value goes in as a parameter.
            string tableId = QuoteName(criteria.TableId);
            string tableDesc = QuoteName(criteria.TableDesc);
            string table = QuoteName(criteria.Table);

            // An empty key selects the whole table, and any other key filters on the key column;
            // both branches sort by description. For example, table 'dbo.Status' with columns 'Id'
            // and 'Name' gives SELECT [Id], [Name] FROM [dbo].[Status] ORDER BY [Name].
            if (criteria.sValue.Length == 0)
            {
                cmdText.AppendFormat("SELECT {0}, {1} FROM {2} ORDER BY {1}", tableId, tableDesc, table);

            }
            else
            {
                cmdText.AppendFormat("SELECT {0}, {1} FROM {2} WHERE {0}=@Value ORDER BY {1}", tableId, tableDesc, table);

            }

            using (DbCommand myCommand = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
            {
                // The @Value parameter is added under the same test that chose the WHERE clause,
                // so the parameter list always matches the command text.
                if (criteria.sValue.Length != 0)
                {
                    db.AddInParameter(myCommand, "@Value", DbType.String, criteria.sValue);
                }

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(myCommand)))
                {
                    while (reader.Read())
                    {
                        // Column 0 is the key and column 1 the description, following the SELECT
                        // order. ToString turns non-string column types, such as integers or
                        // GUIDs, into strings.
                        Add(new NameValuePair
                             (reader.GetValue(0).ToString(),
                                 reader.GetValue(1).ToString()));
                    }
                }

            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Quote each part of a (possibly schema-qualified) object name as a SQL Server identifier.
        /// </summary>
        private static string QuoteName(string name)
        {
            // Splits on dots, wraps each part in brackets and doubles any closing bracket inside a
            // part. So 'dbo.Status' becomes '[dbo].[Status]' and 'a]b' becomes '[a]]b]'. A null
            // name throws.
            return string.Join(".", name.Split('.').Select(p => "[" + p.Replace("]", "]]") + "]"));
        }
        #endregion
        #endregion

    }





}
