/*
 * Holds the category-competitor links as a CSLA child collection and loads them in one of two
 * ways: from a reader the caller already opened, or by running its own query for one category id.
 * Both paths suspend list-changed events while adding, and each row becomes an item through
 * CompetitorCategoryLinkEntity.GetItem. New items are created against the parent CompetitorEntity,
 * so NewItem works only while the list sits under one. FindItem looks up a loaded link by category
 * id.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.BusinessServices;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Competitor
{
    /// <summary>
    /// Business List object.
    /// </summary>
    [Serializable]
    public class CompetitorCategoryLinkEntityList : CPBusinessListBase<CompetitorCategoryLinkEntityList, CompetitorCategoryLinkEntity>
    {
        #region Attributes

        /// <summary>
        /// Carries the category id that GetListByCategory passes to FetchChild. The type of this
        /// argument is what selects the criteria overload of Child_Fetch.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetListByCategory : CPCriteriaBase<CriteriaGetListByCategory>
        {
            public static readonly PropertyInfo<Guid> CategoryIdProperty = RegisterProperty<Guid>(c => c.CategoryId);
            internal Guid CategoryId
            {
                get { return ReadProperty(CategoryIdProperty); }
                set { LoadProperty(CategoryIdProperty, value); }
            }

            internal CriteriaGetListByCategory()
            { /* Require use of factory methods */ }

            internal CriteriaGetListByCategory(Guid categoryId)
            {
                CategoryId = categoryId;
            }
        }

        #endregion

        #region - Overrides -
        public CompetitorCategoryLinkEntity NewItem()
        {
            // Parent is cast to CompetitorEntity, and under any other parent the cast throws. With
            // no parent, the null reaches Child_Create and fails there when its CompetitorId is
            // read. The new item is added to the list right away.
            CompetitorCategoryLinkEntity item = DataPortal.CreateChild<CompetitorCategoryLinkEntity>(new Csla.SingleCriteria<CompetitorCategoryLinkEntity, CompetitorEntity>((CompetitorEntity)Parent));
            Add(item);
            return item;
        }
        #endregion

        #region Constructors

        internal static CompetitorCategoryLinkEntityList NewList()
        {
            return new CompetitorCategoryLinkEntityList();
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public CompetitorCategoryLinkEntityList()
        {

        }

        #endregion

        #region Factory Methods

        /// <summary>
        /// Factory method. Loads a CompetitorCategoryLinkEntityList object based on reader provided.
        /// </summary>
        /// <param name="reader">initial reader (i.e. reference to the datareader returned from the getlist</param>
        internal static CompetitorCategoryLinkEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<CompetitorCategoryLinkEntityList>(reader);
        }

        public static CompetitorCategoryLinkEntityList GetListByCategory(Guid categoryId)
        {
            // Runs outside any caller transaction, because the criteria overload of Child_Fetch
            // opens its own reader through the database object.
            return DataPortal.FetchChild<CompetitorCategoryLinkEntityList>(new CompetitorCategoryLinkEntityList.CriteriaGetListByCategory(categoryId));
        }



        /// <summary>
        /// Scans the list in order, comparing the Id of each item's CategoryId. Returns the first
        /// match, or null when none matches or the list is empty.
        /// </summary>
        public CompetitorCategoryLinkEntity FindItem(Guid categoryId)
        {
            foreach (CompetitorCategoryLinkEntity item in this)
            {
                if (item.CategoryId.Id == categoryId)
                {
                    return item;
                }
            }
            return null;
        }

        /// <summary>
        /// Loads a CompetitorCategoryLinkEntityList collection from the database based on some criteria.
        /// </summary>
        /// <param name="reader">datareader on the open transaction-connection.</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // The reader is consumed to its end from its current position. Events are silenced so
            // bound controls get no notification for each added row.
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                Add(CompetitorCategoryLinkEntity.GetItem(reader));
            }
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// code to fetch child collection.
        /// </summary>
        /// <param name="criteria">criteria that used to retrieve data.</param>
        protected void Child_Fetch(CriteriaGetListByCategory criteria)
        {
            var db = CPUtilities.CreateDatabase();
            var cmdTxt = new StringBuilder();
            cmdTxt.Append("SELECT ccl.CompetitorId, ");
            cmdTxt.Append("       ccl.CategoryId, ");
            // Aliases such as CategoryName and CompetitorCreatedById are the exact names that
            // CompetitorCategoryLinkEntity.Fetch reads.
            cmdTxt.Append("       cc.Name CategoryName, ");
            cmdTxt.Append("       cc.Description CategoryDescription, ");
            cmdTxt.Append("       c.Name  CompetitorName, ");
            cmdTxt.Append("       c.Description CompetitorDescription, ");
            // ISNULL replaces a missing date with the empty-string literal, so the date columns
            // come back non-null.
            cmdTxt.Append("       ISNULL(c.CreatedOn, '') CompetitorCreatedOn, ");
            cmdTxt.Append("       c.CreatedBy CompetitorCreatedById, ");
            cmdTxt.Append("       c.UpdatedBy CompetitorUpdatedById, ");
            cmdTxt.Append("       ISNULL(c.UpdatedOn, '') CompetitorUpdatedOn, ");
            cmdTxt.Append("       r.Name CompetitorCreatedByName, ");
            cmdTxt.Append("       r.AlternateName CompetitorCreatedByAltName, ");
            cmdTxt.Append("       re.Name CompetitorUpdatedByName, ");
            cmdTxt.Append("       re.AlternateName CompetitorUpdatedByAltName ");
            cmdTxt.Append("FROM   CompetitorCategoryLink ccl ");
            cmdTxt.Append("       INNER JOIN CompetitorCategory cc ");
            cmdTxt.Append("         ON cc.CategoryId = ccl.CategoryId ");
            // Links whose category row is missing are dropped by the inner join above. This inner
            // join, with Deleted = 0x0, also drops links to competitors flagged as deleted.
            cmdTxt.Append("       INNER JOIN Competitors c ");
            cmdTxt.Append("         ON c.CompetitorId = ccl.CompetitorId AND c.Deleted = 0x0 ");
            // Left joins keep a competitor whose creator or updater has no Resources row, and the
            // name columns are then null.
            cmdTxt.Append("       LEFT OUTER JOIN Resources r ");
            cmdTxt.Append("         ON c.CreatedBy = r.ResourceId ");
            cmdTxt.Append("       LEFT OUTER JOIN Resources re ");
            cmdTxt.Append("         ON c.UpdatedBy = re.ResourceId ");
            cmdTxt.Append("WHERE  ccl.CategoryId = @CategoryId ");
            // Rows come back sorted by competitor name, which sets the order of the list.
            cmdTxt.Append("ORDER  BY c.Name ");

            using (var command = CPUtilities.GetSqlStringCommand(db, cmdTxt.ToString()))
            {

                db.AddInParameter(command, "@CategoryId", System.Data.DbType.Guid, criteria.CategoryId);
                // The using block disposes the wrapped reader once every row has been added.
                using (var reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        Add(CompetitorCategoryLinkEntity.GetItem(reader));
                    }
                    RaiseListChangedEvents = true;
                }
            }
        }

        #endregion
    }
}
