/*
 * Describes one user-defined field (UDF) on an entity and builds the SQL subquery that reads its
 * values for a report. GetUDFSubQuerySql picks one template by Entity, UDFType and UDFProperties
 * and fills it with String.Format. In each template, {0} is the item name with single quotes
 * doubled, and {1} is a parameter name placed inside a #sq($...)# macro, which turns it into a
 * quoted value. {2} is the billing office id, used only by the Engagement templates. Equality and
 * hashing key on Entity and ItemName, and equality also compares BillingOfficeId, so instances can
 * be deduplicated in sets and dictionaries.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Albezo.CommonServices.Cognos
{
    public class UDFEntity : IEquatable<UDFEntity>
    {
        /// <summary>
        /// Created on first access to StaticUDFFields and shared by all instances.
        /// </summary>
        private static List<string> _staticUDFFields;

        /// <summary>
        /// Header date values; the TitleDefinition row for the item supplies the type passed to
        /// FT_IsUDFAvail, and rows with access 0 are filtered out.
        /// </summary>
        private string UDFDATESQL = @"SELECT u.EntityId, u.udfdate AS UDFDate FROM   udfdate u WITH (NOLOCK) 
            INNER JOIN TitleDefinition t WITH (NOLOCK) ON t.Item	= '{0}' 
            CROSS APPLY dbo.FT_IsUDFAvail(#sq(${1})#, t.TitleDefinitionType, '{0}', '') as x 
            WHERE  u.itemname = '{0}' AND x.access <> 0 
            ";

        /// <summary>
        /// Engagement date values; both the code definition and the engagement rows are restricted
        /// to billing office {2}, which is also the second FT_IsUDFAvail argument.
        /// </summary>
        private string UDFENGDATESQL = @"SELECT u.EntityId, u.udfdate AS UDFDate FROM   udfdate u WITH (NOLOCK) 
            INNER JOIN EngagementCodes t WITH (NOLOCK) ON t.EngagementCodeId	= '{0}' AND t.billingofficeid = '{2}'
            INNER JOIN engagement e WITH (NOLOCK)  ON e.engagementid = u.EntityId AND e.billingofficeid = '{2}'
            CROSS APPLY dbo.FT_IsUDFAvail(#sq(${1})#, '{2}', '{0}', '') as x 
            WHERE  u.itemname = '{0}' AND x.access <> 0 
            ";

        /// <summary>
        /// Engagement code with UDFProperties 4; descriptions come from a function that takes the
        /// billing office of each engagement row.
        /// </summary>
        private string UDFENGENTITYMULTIPLECODESQL = @"SELECT u.EntityId,
                   u.UDFCode,
                   dbo.F_rpt_eng_getmultientityudfvalues(u.UDFCode, '{0}', e.billingofficeid) Description
            FROM   reportudfcodeview u WITH (NOLOCK) 
            INNER JOIN EngagementCodes t WITH (NOLOCK) ON t.EngagementCodeId	= '{0}' AND t.billingofficeid = '{2}'
            INNER JOIN engagement e  WITH (NOLOCK) ON e.engagementid = u.EntityId AND e.billingofficeid = '{2}'
            CROSS APPLY dbo.FT_IsUDFAvail(#sq(${1})#, '{2}', '{0}', '') as x 
            WHERE  u.itemname = '{0}' AND x.access <> 0 
            ";

        /// <summary>
        /// Engagement code with UDFProperties 3, read from udfcode rather than the report view.
        /// </summary>
        private string UDFENGENTITYSINGLECODESQL = @"SELECT u.EntityId,
                   u.UDFCode,
                   dbo.F_rpt_eng_get_single_entity_value(u.UDFCode, '{0}', e.billingofficeid) Description
            FROM   udfcode u WITH (NOLOCK) 
            INNER JOIN EngagementCodes t WITH (NOLOCK) ON t.EngagementCodeId	= '{0}' AND t.billingofficeid = '{2}'
            INNER JOIN engagement e  WITH (NOLOCK) ON e.engagementid = u.EntityId AND e.billingofficeid = '{2}'
            CROSS APPLY dbo.FT_IsUDFAvail(#sq(${1})#, '{2}', '{0}', '') as x 
            WHERE  u.itemname = '{0}' AND x.access <> 0 
            ";

        /// <summary>
        /// Engagement code with UDFProperties 2; rows come from reportudfcodeview.
        /// </summary>
        private string UDFENGMULTIPLECODESQL = @"SELECT u.EntityId,
                u.UDFCode,
                dbo.F_rpt_get_multi_udf_values(u.UDFCode, '{0}') Description
            FROM   reportudfcodeview u WITH (NOLOCK) 
            INNER JOIN EngagementCodes t WITH (NOLOCK) ON t.EngagementCodeId	= '{0}' AND t.billingofficeid = '{2}'
            INNER JOIN engagement e  WITH (NOLOCK) ON e.engagementid = u.EntityId AND e.billingofficeid = '{2}'
            CROSS APPLY dbo.FT_IsUDFAvail(#sq(${1})#, '{2}', '{0}', '') as x 
            WHERE  u.itemname = '{0}' AND x.access <> 0 
            ";

        /// <summary>
        /// Engagement code with UDFProperties 1; the description is joined from
        /// engagementcodedetail by code id.
        /// </summary>
        private string UDFENGSINGLECODESQL = @"SELECT u.EntityId, u.UDFCode, ct.Description as Description 
            FROM   udfcode u WITH (NOLOCK) 
            INNER JOIN EngagementCodes t WITH (NOLOCK) ON t.EngagementCodeId	= '{0}' AND t.billingofficeid = '{2}'
            INNER JOIN engagement e  WITH (NOLOCK) ON e.engagementid = u.EntityId AND e.billingofficeid = '{2}'
            INNER JOIN engagementcodedetail ct WITH (NOLOCK) 
                ON ct.engagementcodedetailid = u.UDFCode
            CROSS APPLY dbo.FT_IsUDFAvail(#sq(${1})#, '{2}', '{0}', '') as x 
            WHERE  u.itemname = '{0}' AND x.access <> 0 
            ";

        /// <summary>
        /// Header code with UDFProperties 4.
        /// </summary>
        private string UDFENTITYMULTIPLECODESQL = @"SELECT u.EntityId,
               u.UDFCode,
               dbo.F_rpt_getmultientityudfvalues(u.UDFCode, '{0}') Description
            FROM   reportudfcodeview u WITH (NOLOCK) 
            INNER JOIN TitleDefinition t WITH (NOLOCK) ON t.Item	= '{0}' 
            CROSS APPLY dbo.FT_IsUDFAvail(#sq(${1})#, t.TitleDefinitionType, '{0}', '') as x 
            WHERE  u.itemname = '{0}' AND x.access <> 0 
            ";

        /// <summary>
        /// Header code with UDFProperties 3.
        /// </summary>
        private string UDFENTITYSINGLECODESQL = @"SELECT u.EntityId,
               u.UDFCode,
               dbo.F_rpt_get_single_entity_value(u.UDFCode, '{0}') Description
            FROM   udfcode u WITH (NOLOCK) 
            INNER JOIN TitleDefinition t WITH (NOLOCK) ON t.Item	= '{0}' 
            CROSS APPLY dbo.FT_IsUDFAvail(#sq(${1})#, t.TitleDefinitionType, '{0}', '') as x 
            WHERE  u.itemname = '{0}' AND x.access <> 0 
            ";

        /// <summary>
        /// Header code with UDFProperties 2.
        /// </summary>
        private string UDFMULTIPLECODESQL = @"SELECT u.EntityId,
               u.UDFCode,
               dbo.F_rpt_get_multi_udf_values(u.UDFCode, '{0}') Description
           FROM   reportudfcodeview u WITH (NOLOCK) 
            INNER JOIN TitleDefinition t WITH (NOLOCK) ON t.Item	= '{0}' 
            CROSS APPLY dbo.FT_IsUDFAvail(#sq(${1})#, t.TitleDefinitionType, '{0}', '') as x
           WHERE  u.itemname = '{0}' AND x.access <> 0 
            ";

        /// <summary>
        /// Header number values.
        /// </summary>
        private string UDFNUMBERSQL = @"SELECT u.EntityId, u.udfnumber AS UDFNumber FROM   udfnumber u WITH (NOLOCK) 
            INNER JOIN TitleDefinition t WITH (NOLOCK) ON t.Item	= '{0}' 
            CROSS APPLY dbo.FT_IsUDFAvail(#sq(${1})#, t.TitleDefinitionType, '{0}', '') as x 
            WHERE  u.itemname = '{0}' AND x.access <> 0 
            ";
        /// <summary>
        /// Engagement number values, restricted to billing office {2}.
        /// </summary>
        private string UDFENGNUMBERSQL = @"SELECT u.EntityId, u.udfnumber AS UDFNumber FROM   udfnumber u WITH (NOLOCK) 
            INNER JOIN EngagementCodes t WITH (NOLOCK) ON t.EngagementCodeId	= '{0}' AND t.billingofficeid = '{2}'
            INNER JOIN engagement e  WITH (NOLOCK) ON e.engagementid = u.EntityId AND e.billingofficeid = '{2}'
            CROSS APPLY dbo.FT_IsUDFAvail(#sq(${1})#, '{2}', '{0}', '') as x 
            WHERE  u.itemname = '{0}'  AND x.access <> 0 
            ";

        /// <summary>
        /// Header code with UDFProperties 1; the description comes from codedetail, matched on code
        /// type equal to the item name and on the code.
        /// </summary>
        private string UDFSINGLECODESQL = @"SELECT u.EntityId, u.UDFCode, ct.Description as Description FROM   udfcode u WITH (NOLOCK) 
            INNER JOIN TitleDefinition t WITH (NOLOCK) ON t.Item	= '{0}' 
            INNER JOIN codedetail ct WITH (NOLOCK) 
                ON ct.codetype = u.itemname AND ct.codedetail = u.UDFCode
            CROSS APPLY dbo.FT_IsUDFAvail(#sq(${1})#, t.TitleDefinitionType, '{0}', '') as x 
            WHERE u.itemname = '{0}' AND x.access <> 0 
            ";

        /// <summary>
        /// Header text values; the cast gives a bounded string type, so text longer than 4000
        /// characters is cut.
        /// </summary>
        private string UDFTEXTSQL = @"SELECT u.EntityId, CAST(u.udftext AS NVARCHAR(4000)) AS UDFText  FROM   udftext u WITH (NOLOCK) 
            INNER JOIN TitleDefinition t WITH (NOLOCK) ON t.Item	= '{0}' 
            CROSS APPLY dbo.FT_IsUDFAvail(#sq(${1})#, t.TitleDefinitionType, '{0}', '') as x 
            WHERE  u.itemname = '{0}' AND x.access <> 0 
            ";

        /// <summary>
        /// Engagement text values, restricted to billing office {2}.
        /// </summary>
        private string UDFENGTEXTSQL = @"SELECT u.EntityId, CAST(u.udftext AS NVARCHAR(4000)) AS UDFText  FROM   udftext u WITH (NOLOCK) 
            INNER JOIN EngagementCodes t WITH (NOLOCK) ON t.EngagementCodeId	= '{0}' AND t.billingofficeid = '{2}'
            INNER JOIN engagement e  WITH (NOLOCK) ON e.engagementid = u.EntityId AND e.billingofficeid = '{2}'
            CROSS APPLY dbo.FT_IsUDFAvail(#sq(${1})#, '{2}', '{0}', '') as x 
            WHERE  u.itemname = '{0}' AND x.access <> 0 
            ";

        /// <summary>
        /// Field names that IsStaticUDF treats as static; matching is exact and case-sensitive.
        /// </summary>
        public static List<string> StaticUDFFields
        {
            get
            {
                if (_staticUDFFields == null)
                {
                    _staticUDFFields = new List<string>() {"ContactCode1Id", "ContactCode1", "ContactCode2Id", "ContactCode2", "ContactCode3Id", "ContactCode3", "ContactText1", "ContactText2", "ContactText3", "TimeCode1", "TimeCode1Id", "TimeCode2", "TimeCode2Id", "TimeCode3", "TimeCode3Id", "PortfolioCode1", "PortfolioCode1Id", "PortfolioCode2", "PortfolioCode2Id", "PortfolioCode3", "PortfolioCode3Id", "PortfolioText1", "PortfolioText2", "PortfolioText3" };
                }
                return _staticUDFFields;
            }
        }
        
        public Int32 AddedInRevision { get; set; }

        public bool bCustomCaption { get; set; }

        public String BillingOffice { get; set; }

        public Guid BillingOfficeId { get; set; }

        public String Caption { get; set; }

        public DateTime CreatedOn { get; set; }

        public String Entity { get; set; }

        public bool EntityBased { get; set; }

        public bool Hidden { get; set; }

        public String ItemName { get; set; }

        public Int32 ModifiedInRevision { get; set; }

        public Boolean Multiple { get; set; }

        public String PCID { get; set; }

        /// <summary>
        /// For UDFType 1, values 1 to 4 select the single code, multiple code, entity single code
        /// and entity multiple code templates; any other value selects no template.
        /// </summary>
        public Int32 UDFProperties { get; set; }

        /// <summary>
        /// GetUDFSubQuerySql maps 1 to the code templates, 2 to text, 3 to number and 4 to date.
        /// </summary>
        public Int32 UDFType { get; set; }

        public DateTime UpdatedOn { get; set; }

        /// <summary>
        /// Every pipe is removed before the lookup, so "|TimeCode1|" matches "TimeCode1". An empty
        /// name gives false, and a null name throws.
        /// </summary>
        public static bool IsStaticUDF(String name)
        {
        
            return (!name.Equals(String.Empty) && StaticUDFFields.Contains(name.Replace("|", "")));

        }

        /// <summary>
        /// Type 1 requires ItemName to start with the entity name plus "Code", and types 2 to 4
        /// require the entity name plus "Text", with TaskAssignment mapped to Task. For example,
        /// Entity "TaskAssignment" with ItemName "TaskCode2" is valid. Any other type gives false.
        /// </summary>
        public bool IsValid()
        {
            bool isValid = false;

            switch (UDFType)
            {
                case 1: isValid =  ItemName.StartsWith(string.Format("{0}Code", Entity.Replace("TaskAssignment", "Task"))); break;
                case 2:
                case 3:
                case 4: isValid = ItemName.StartsWith(string.Format("{0}Text", Entity.Replace("TaskAssignment", "Task"))); break;
            }

            return isValid;
        }

        /// <summary>
        /// Entity and ItemName are compared ordinally and case-sensitively; a null Entity on this
        /// instance throws.
        /// </summary>
        public bool Equals(UDFEntity other)
        {
            if (other == null)
                return false;

            if (Object.ReferenceEquals(this, other))
                return true;

            return ((BillingOfficeId.Equals(other.BillingOfficeId))
                    && (Entity.Equals(other.Entity))
                    && (ItemName.Equals(other.ItemName)));
        }

        /// <summary>
        /// BillingOfficeId is left out, so equal objects still hash alike; entities that differ
        /// only by office share a bucket and are then told apart by Equals.
        /// </summary>
        public override int GetHashCode()
        {
            int hashEntityName = Entity == null ? 0 : Entity.GetHashCode();

            int hashUDFItemName = ItemName.GetHashCode();

            return hashEntityName ^ hashUDFItemName;

        }

        public string GetUDFSubQuerySql()
        {
            string sql = String.Empty;
            string segment_sql = String.Empty;
            // Doubling quotes keeps the name inside the '{0}' literals, so Owner's becomes
            // Owner''s; a null name becomes an empty string.
            string itemName = (this.ItemName ?? String.Empty).Replace("'", "''");
            
            // The compare ignores case; a null Entity goes to the header branch.
            if (String.Compare(this.Entity, "Engagement", true) == 0) // Engagements have BOID restrictions
            {
                switch (this.UDFType)
                {
                    case 1:
                        switch (this.UDFProperties)
                        {
                            case 1:
                                segment_sql = UDFENGSINGLECODESQL;
                                break;
                            case 2:
                                segment_sql = UDFENGMULTIPLECODESQL;
                                break;
                            case 3:
                                segment_sql = UDFENGENTITYSINGLECODESQL;
                                break;
                            case 4:
                                segment_sql = UDFENGENTITYMULTIPLECODESQL;
                                break;
                        }
                        break;
                    case 2:
                        segment_sql = UDFENGTEXTSQL;
                        break;
                    case 3:
                        segment_sql = UDFENGNUMBERSQL;
                        break;
                    case 4:
                        segment_sql = UDFENGDATESQL;
                        break;
                }

                // The Guid is formatted in its default hyphenated form into every {2}, and the
                // parameter name fills #sq(${1})# as #sq($account.parameters.ResourceId)#.
                sql = String.Format(segment_sql, itemName, "account.parameters.ResourceId", this.BillingOfficeId);
            }
            else  // headers do not have BOID Restrictions, use the premade sql for filtering
            {
                switch (this.UDFType)
                {
                    case 1:
                        switch (this.UDFProperties)
                        {
                            case 1:
                                segment_sql = UDFSINGLECODESQL;
                                break;
                            case 2:
                                segment_sql = UDFMULTIPLECODESQL;
                                break;
                            case 3:
                                segment_sql = UDFENTITYSINGLECODESQL;
                                break;
                            case 4:
                                segment_sql = UDFENTITYMULTIPLECODESQL;
                                break;
                        }
                        break;
                    case 2:
                        segment_sql = UDFTEXTSQL;
                        break;
                    case 3:
                        segment_sql = UDFNUMBERSQL;
                        break;
                    case 4:
                        segment_sql = UDFDATESQL;
                        break;
                }

                // Header templates use only {0} and {1}, so two arguments suffice. An unmatched
                // UDFType or UDFProperties leaves segment_sql empty, and the method then returns
                // an empty string.
                sql = String.Format(segment_sql, itemName, "account.parameters.ResourceId");
            }
            return sql;
        }
    }
}
