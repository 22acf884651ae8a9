/*
 * Fetches the captions for one TitleDefinitionType as a read-only list of Item-to-caption pairs,
 * caching the rows in memory per language, company profile and type. On a cache miss it queries
 * TitleDefinitionDescription, where the database function F_GetCaption resolves each caption from
 * the language and an ITD flag. The rows are stored in the cache, and then the pairs are copied
 * into the list.
 */
using System;
using Csla;
using System.Data;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.Collections.Generic;
using Albezo.CommonServices.CPCache;
using Microsoft.Practices.EnterpriseLibrary.Data;
namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class CaptionsNameValueList : CPNameValueListBase<String, String>
    {
        public static CaptionsNameValueList GetCaptionsValues(string titleDefinitionType)
        {
            return DataPortal.Fetch<CaptionsNameValueList>(new SingleCriteria<CaptionsNameValueList, string>(titleDefinitionType));
        }
        protected void DataPortal_Fetch(SingleCriteria<CaptionsNameValueList, string> criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            // The key joins the three values with no separator; for example, language "en",
            // profile "ITD" and type "Status" give "enITDStatus". Both GlobalContext entries must
            // be set, since calling ToString on a missing one throws.
            string itemKey = string.Concat(ApplicationContext.GlobalContext["Language"].ToString(), ApplicationContext.GlobalContext["CompanyProfile"].ToString(), criteria.Value);
            var captionValues = CPCache.MemCache<List<NameValuePair>>.CacheGet(itemKey);
            // A cached empty list is not null, so a type with no rows is queried only once per
            // key.
            if (captionValues == null)
            {
                captionValues = new List<NameValuePair>();
                var database = CPUtilities.CreateDatabase();
                var sqlStatement = new StringBuilder();
                sqlStatement.Append("SELECT dbo.F_GetCaption(@Language,TitleDefinitionType,Item,@ITD) Caption, Item ");
                sqlStatement.Append("FROM TitleDefinitionDescription WITH (NOLOCK) ");
                sqlStatement.Append("WHERE TitleDefinitionType = @Type ");
                sqlStatement.Append("ORDER BY Item ");
                using (var cmd = CPUtilities.GetSqlStringCommand(database, sqlStatement.ToString()))
                {
                    database.AddInParameter(cmd, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
                    // The flag is true only when the company profile equals "ITD" ignoring case,
                    // for example "itd".
                    database.AddInParameter(cmd, "@ITD", DbType.Boolean, ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpperInvariant() == "ITD" ? true : false);

                    database.AddInParameter(cmd, "@Type", DbType.String, criteria.Value);
                    using (CPSafeDataReader dataReader = new CPSafeDataReader(database.ExecuteReader(cmd)))
                    {
                        while (dataReader.Read())
                        {
                            captionValues.Add(new NameValuePair(
                                dataReader.GetString("Item"),
                                dataReader.GetString("Caption")));                          
                        }
                    }                    
                    // The list is cached inside the using block, so a failed read stores nothing
                    // and the next call queries again.
                    CPCache.MemCacheExtension.CachePut(captionValues, itemKey);
                }
            }
            // The list instance stays in the cache; AddRange copies its pair references into this
            // list.
            AddRange(captionValues);
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
    }
}
