/*
 * Loads a read-only list of UDF section references for one entity and UI format, where each pair's
 * key and value are the same section name. GetList packs its arguments into a criteria object and
 * hands it to the CSLA data portal, which runs DataPortal_Fetch with it. The fetch runs one SQL
 * query with two selects. The first takes sections from the entity layout function, joined to
 * visible metadata and in-use definitions. The second takes default UI sections for visible Code
 * or Text fields that have no layout row. Change events are suppressed and the list is unlocked
 * while rows are added, then both are restored.
 */
using System;
using System.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Common.Utility;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class ActiveUDFNameValueList : CPNameValueListBase<string, string>
    {
        #region Class - CriteriaGetList

        /// <summary>
        /// Carries the fetch inputs through the data portal; the values sit in CSLA managed
        /// properties so the whole object can be serialized with the call.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetList : CPCriteriaBase<CriteriaGetList>
        {
            public static readonly PropertyInfo<string> EntityProperty = RegisterProperty<string>(c => c.Entity);
            public static readonly PropertyInfo<string> UiFormatProperty = RegisterProperty<string>(c => c.UiFormat);
            public static readonly PropertyInfo<Guid?> BillingOfficeIdProperty = RegisterProperty<Guid?>(c => c.BillingOfficeId);
            public static readonly PropertyInfo<string> LanguageProperty = RegisterProperty<string>(c => c.Language);
            public static readonly PropertyInfo<bool> ItdFlagProperty = RegisterProperty<bool>(c => c.ItdFlag);

            internal string Entity {
                get { return ReadProperty(EntityProperty); }
                set { LoadProperty(EntityProperty, value); }
            }

            internal string UiFormat {
                get { return ReadProperty(UiFormatProperty); }
                set { LoadProperty(UiFormatProperty, value); }
            }

            internal Guid? BillingOfficeId {
                get { return ReadProperty(BillingOfficeIdProperty); }
                set { LoadProperty(BillingOfficeIdProperty, value); }
            }

            internal string Language {
                get { return ReadProperty(LanguageProperty); }
                set { LoadProperty(LanguageProperty, value); }
            }

            internal bool ItdFlag {
                get { return ReadProperty(ItdFlagProperty); }
                set { LoadProperty(ItdFlagProperty, value); }
            }

            internal CriteriaGetList()
            { }

            /// <summary>
            /// The argument order differs from GetList, which takes the billing office last so it
            /// can be optional, and reorders the arguments when it calls here.
            /// </summary>
            internal CriteriaGetList(string entity, string uiFormat, Guid? billingOfficeId, string language, bool itdFlag)
            {
                this.Entity = entity;
                this.UiFormat = uiFormat;
                this.BillingOfficeId = billingOfficeId;
                this.Language = language;
                this.ItdFlag = itdFlag;
            }
        }

        #endregion

        public ActiveUDFNameValueList() { }

        #region Factory Methods

        public static ActiveUDFNameValueList GetList(
            string entity,
            string uiFormat,
            string language,
            bool itdFlag,
            Guid? billingOfficeId = null)
        {
            return DataPortal.Fetch<ActiveUDFNameValueList>(
                new CriteriaGetList(entity, uiFormat, billingOfficeId, language, itdFlag));
        }

        #endregion

        #region Data Access - Create, Fetch, Insert, Update and Delete

        /// <summary>
        /// The data portal calls this with the criteria built in GetList. Read-only is lifted first
        /// so Add can run, and it is set again at the end.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetList criteria)
        {
            //suppress list changed events
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var Database = CPUtilities.CreateDatabase();
            var strCmd = new System.Text.StringBuilder();

            strCmd.Append("SELECT DISTINCT uel.InternalSectRef ");
            strCmd.Append("    FROM   [dbo].[CP2009UDF_FT_GetUDFEntityLayout] (@Entity, @UIFormatName, @Language, @ITDFlag, '') uel ");
            strCmd.Append("       INNER JOIN dbo.CPMetadata md WITH (NOLOCK) ");
            // A row matches when the metadata entity and field names, concatenated, equal the
            // layout item.
            strCmd.Append("               ON md.Entity + md.Field = uel.Item ");
            // The table and join column depend on the entity name. The exact, case-sensitive value
            // "Engagement" uses EngagementCodes.EngagementCodeId; any other value, null included,
            // uses TitleDefinition.Item. The second select repeats the same choice.
            strCmd.AppendFormat("       INNER JOIN dbo.{0} td WITH (NOLOCK) ", criteria.Entity != "Engagement" ? "TitleDefinition" : "EngagementCodes");
            strCmd.AppendFormat("               ON md.Entity + md.Field = td.{0} ", criteria.Entity != "Engagement" ? "Item" : "EngagementCodeId");
            strCmd.Append("WHERE  md.Hidden = 0 AND td.Unused = 0 ");
            // UNION ALL keeps rows found by both selects, so a section returned by each is added
            // twice; DISTINCT removes repeats only within one select.
            strCmd.Append("UNION ALL ");
            strCmd.Append("SELECT DISTINCT dui.InternalSectRef ");
            strCmd.Append("    FROM   [dbo].[FT_GetUDFDefaultUISection] (@Entity, @UIFormatName, @Language, @ITDFlag, '') dui ");
            strCmd.Append("       CROSS JOIN [dbo].[CPMetadata] md WITH (NOLOCK) ");
            // Together with ul.Field IS NULL below, this keeps only metadata fields that have no
            // matching UDFLayout row. A layout row can match only when the default section name
            // equals the requested format.
            strCmd.Append("       LEFT JOIN UDFLayout ul ON md.Entity + md.Field = ul.Entity + ul.Field AND dui.UISectionName = @UIFormatName ");
            strCmd.AppendFormat("       INNER JOIN dbo.{0} td WITH (NOLOCK) ", criteria.Entity != "Engagement" ? "TitleDefinition" : "EngagementCodes");
            strCmd.AppendFormat("               ON md.entity + md.field = td.{0} ", criteria.Entity != "Engagement" ? "Item" : "EngagementCodeId");
            strCmd.Append("WHERE  ul.Field IS NULL ");
            strCmd.Append("       AND md.Entity = @Entity ");
            strCmd.Append("       AND md.Hidden = 0 ");
            strCmd.Append("       AND td.Unused = 0 ");
            // Only field names that start with Code or Text count, for example Code1 or Text3.
            strCmd.Append("       AND (md.Field LIKE 'Code%' OR md.Field LIKE 'Text%') ");
            
            using (var cmd = CPUtilities.GetSqlStringCommand(Database, strCmd.ToString()))
            {
                // The criteria values are passed as parameters; the only text taken from the
                // criteria is the table choice, and that is always one of two fixed names.
                Database.AddInParameter(cmd, "@Entity", DbType.String, criteria.Entity);
                Database.AddInParameter(cmd, "@UIFormatName", DbType.String, criteria.UiFormat);
                Database.AddInParameter(cmd, "@Language", DbType.String, criteria.Language);
                Database.AddInParameter(cmd, "@ITDFlag", DbType.Boolean, criteria.ItdFlag);

                // This parameter is added only when a billing office was given.
                if (criteria.BillingOfficeId != null)
                {
                    Database.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId.Value);
                }

                using (var dr = new CPSafeDataReader(Database.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // The column is read by name, and the same section name fills both the key
                        // and the value.
                        Add(new NameValuePair(dr.GetString("internalsectref"), dr.GetString("internalsectref")));
                    }
                    
                }
            }

            // If the query or the reader throws, the method exits before these two lines run.
            this.IsReadOnly = true;

            RaiseListChangedEvents = true;
        }

        #endregion

    }
}
