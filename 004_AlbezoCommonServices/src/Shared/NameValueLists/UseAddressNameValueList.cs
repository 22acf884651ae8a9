/*
 * Loads a read-only list of use-address ids paired with their localized descriptions, filtered by
 * a description pattern. The static factory wraps its arguments in a criteria object and hands it
 * to the CSLA data portal. The data portal then calls the fetch method whose parameter type
 * matches that criteria. The fetch method builds one SQL query, binds the criteria values as
 * parameters and adds one name-value pair per row returned.
 */
using System;
using System.Data;
using System.Data.Common;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Rules;
using Csla.Rules.CommonRules;
using Microsoft.Practices.EnterpriseLibrary.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class UseAddressNameValueList : CPNameValueListBase<Int32, String>
    {
        public static UseAddressNameValueList GetUseAddressByInputLetter(Boolean itd, String language, String searchString, Int32 maxRecords)
        {
            return DataPortal.Fetch<UseAddressNameValueList>(
                new CriteriaGetUseAddressByInputLetter(itd, language, searchString, maxRecords));
        }
        /// <summary>
        /// Reached through the data portal with the criteria from the factory method. List-changed
        /// events are suppressed and the list is unlocked so Add can run, then both are restored
        /// once the reader is drained.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetUseAddressByInputLetter criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            Database db = CPUtilities.CreateDatabase();
            System.Text.StringBuilder stmt = new System.Text.StringBuilder();
            // Returns at most MaxRecords + 1 rows: with MaxRecords 10, up to 11 pairs come back,
            // so a list longer than MaxRecords shows that more matches existed than the limit.
            stmt.Append("SELECT TOP (@MaxRecords + 1) ");
            stmt.Append("       UseAddress, ");
            stmt.Append("       UseAddressDescription ");
            stmt.Append("FROM  (SELECT UseAddress, ");
            // The inner query resolves each row's description for the given language and flag; a
            // missing lookup becomes an empty string, so the outer filter never compares against
            // null.
            stmt.Append("              ISNULL([dbo].[F_GetStringLookUp](@Language, PageContentId, @ITD), '') UseAddressDescription ");
            stmt.Append("        FROM UseAddress WITH (NOLOCK) ");
            stmt.Append("      ) T  ");
            // The search string is used as a LIKE pattern unchanged, so callers add any %
            // wildcards themselves and escape literal %, _ or [ characters with |.
            stmt.Append("WHERE UseAddressDescription LIKE @SearchString ESCAPE '|' ");
            // Rows come back ordered by numeric id, not by description text.
            stmt.Append("ORDER BY UseAddress ");
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, stmt.ToString()))
            {
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                db.AddInParameter(cmd, "@Language", DbType.String, criteria.Language);
                db.AddInParameter(cmd, "@ITD", DbType.Boolean, criteria.ITD);
                db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // Each pair keys on the integer id and shows the resolved description,
                        // which may be an empty string.
                        Add(new NameValuePair(
                            dr.GetInt32("UseAddress"),
                                dr.GetString("UseAddressDescription")));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        /// <summary>
        /// Carries the four fetch arguments to the data portal and is marked serializable so it can
        /// travel with the call.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetUseAddressByInputLetter : CPCriteriaBase<CriteriaGetUseAddressByInputLetter>
        {
            public static readonly PropertyInfo<Boolean> ITDProperty = RegisterProperty<Boolean>(c => c.ITD);
            internal Boolean ITD
            {
                get { return ReadProperty(ITDProperty); }
                set { LoadProperty(ITDProperty, value); }
            }

            public static readonly PropertyInfo<String> LanguageProperty = RegisterProperty<String>(c => c.Language);
            internal String Language
            {
                get { return ReadProperty(LanguageProperty); }
                set { LoadProperty(LanguageProperty, value); }
            }

            public static readonly PropertyInfo<String> SearchStringProperty = RegisterProperty<String>(c => c.SearchString);
            internal String SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            public static readonly PropertyInfo<Int32> MaxRecordsProperty = RegisterProperty<Int32>(c => c.MaxRecords);
            internal Int32 MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            internal CriteriaGetUseAddressByInputLetter() { }

            internal CriteriaGetUseAddressByInputLetter(Boolean itd, String language, String searchString, Int32 maxRecords)
            {
                this.ITD = itd;
                this.Language = language;
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
            }
        }
    }
}
