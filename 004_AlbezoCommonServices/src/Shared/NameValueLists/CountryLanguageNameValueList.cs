/*
 * Builds a read-only list of active languages keyed by language code, each with its description
 * and a flag showing whether it is selected. GetList goes through the CSLA data portal to
 * DataPortal_Fetch, which builds an inline SQL query and adds one Result per returned row while
 * the list is temporarily writable.
 */
using System;
using System.Data.Common;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class CountryLanguageNameValueList : CPNameValueListBase<string, CountryLanguageNameValueList.Result>
    {
        #region Construction and Initialization

        public static CountryLanguageNameValueList GetList()
        {
            return DataPortal.Fetch<CountryLanguageNameValueList>();
        }

        protected void DataPortal_Fetch()
        {
            // Events are suppressed and the read-only flag is lifted so that Add works during
            // loading; both are restored after the loop.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase database = CPUtilities.CreateDatabase();
            // The query is built line by line, and AppendLine ends each fragment with a newline so
            // the keywords stay separated.
            StringBuilder builder = new StringBuilder(512);
            // ISNULL turns a null language or description into a single space, so neither the key
            // nor the text is null.
            builder.AppendLine("SELECT   Isnull(cl.[Language],' ') AS LANGUAGE, ");
            builder.AppendLine("         Isnull(cl.[LanguageDescription],' ') AS DESCRIPTION, ");
            builder.AppendLine("         CASE  ");
            // Selected is 1 when the left join found a Version row with a non-null CurrentVersion,
            // and 0 otherwise. A null Unilingual is compared as an empty string.
            builder.AppendLine("           WHEN v.[CurrentVersion] IS NULL ");
            builder.AppendLine("           THEN Cast(0 AS BIT) ");
            builder.AppendLine("           ELSE Cast(1 AS BIT) ");
            builder.AppendLine("         END Selected ");
            // NOLOCK reads without taking shared locks, so uncommitted rows can appear. If several
            // Version rows match one language, that language is returned once per matching row.
            builder.AppendLine("FROM     CountryLanguage cl WITH (NOLOCK) ");
            builder.AppendLine("         LEFT OUTER JOIN Version v WITH (NOLOCK) ");
            builder.AppendLine("           ON cl.[Language] = Isnull(v.[Unilingual],'') ");
            // Only languages with Active set are listed, sorted by the DESCRIPTION alias.
            builder.AppendLine("WHERE    cl.[Active] = 0x1 ");
            builder.AppendLine("ORDER BY DESCRIPTION");
            using (DbCommand objCommand = CPUtilities.GetSqlStringCommand(database, builder.ToString()))
            {
                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(objCommand)))
                {
                    while (reader.Read())
                    {
                        // The language code serves as both the pair's key and Result.Language.
                        Add(new NameValuePair(reader.GetString("Language"), new Result(reader.GetString("Language"), reader.GetString("Description"), reader.GetBoolean("Selected"))));
                    }
                }
            }
            // The list becomes read-only after loading, and change events are restored only once
            // every row has been added.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #endregion

        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Business Methods
        
            public static readonly PropertyInfo<string> LanguageProperty = RegisterProperty<string>(c => c.Language);
            public string Language
            {
                get { return GetProperty(LanguageProperty); }
                private set { LoadProperty(LanguageProperty, value); }
            }
        
            public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(c => c.Description);
            public string Description
            {
                get { return GetProperty(DescriptionProperty); }
                private set { LoadProperty(DescriptionProperty, value); }
            }
        
            public static readonly PropertyInfo<bool> SelectedProperty = RegisterProperty<bool>(c => c.Selected);
            public bool Selected
            {
                get { return GetProperty(SelectedProperty); }
                private set { LoadProperty(SelectedProperty, value); }
            }

            /// <summary>
            /// Leaves all three properties at their registered defaults.
            /// </summary>
            public Result()
            {
            }

            /// <summary>
            /// The private setters call LoadProperty, so the values are stored without running
            /// rules.
            /// </summary>
            public Result(string language, string description, bool selected)
            {
                Language = language;
                Description = description;
                Selected = selected;
            }
        
            #endregion
        }
    }
}
