/*
 * Reorganizes navigation menu data in one SQL Server script. It adds a Route column to
 * SectionItem, inserts new top-level Section rows and moves existing SectionItem rows into them
 * with new order and page content. It then deletes some items and removes system-defined sections
 * left with no items. The static tuple arrays hold the data, and Up turns each array into
 * generated INSERT, UPDATE or DELETE statements and joins them, in a fixed order, into a single
 * Execute.Sql call. Order matters: sections must exist before items point at them, and the
 * empty-section cleanup must come after every move and delete. Rollback is not supported.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// FluentMigrator applies migrations in ascending version order and records this version once
    /// it has run; the CPScript tag lets a runner include or exclude it by tag.
    /// </summary>
    [Migration(20210917110357160, TransactionBehavior.Default), Tags("CPScript")]
    public class m20210917110357160CPScript_CP1624118465 : Migration
    {
        private static Guid ADMIN_USER = new Guid("b4059754-d32c-11d2-9ae7-006008a4d883");
        /// <summary>
        /// Renamed items carrying this flag get CloseNavDrawer = 0x01 in their generated UPDATE.
        /// </summary>
        private const bool CLOSE_NAV_DRAWER = true;
        /// <summary>
        /// Emits 0x00 for CloseNavDrawer; in the data below only MINVOICES and MOPENCALLS carry it.
        /// </summary>
        private const bool KEEP_NAV_DRAWER_OPEN = false;
        /// <summary>
        /// Each tuple becomes one INSERT into Section with an empty SectionName, SystemDefined 1,
        /// SystemManager 0 and the tuple's Id as SectionId. A PageContentId of 0 is written as
        /// NULL, and so is an empty Icon; any other icon is single-quoted into ImagePath. Example:
        /// EROOT is inserted with order -1, PageContentId NULL and ImagePath NULL, while TROOT gets
        /// PageContentId 48000 and ImagePath 'mdi-view-grid-outline'. TMARKETING and TMORE both get
        /// order 5.
        /// </summary>
        private static (string Key, int Order, Guid Id, int PageContentId, string Icon)[] NewSections =
        {
            (
                "EROOT",
                -1,
                new Guid("35ba0b33-b086-4820-b062-7b8551316d00"),
                0,
                ""
            ),
            (
                "TROOT",
                -1,
                new Guid("802f7dd4-926e-49f3-974d-764ce6fa5b8a"),
                48000,
                "mdi-view-grid-outline"
            ),
            (
                "TPROJECT",
                1,
                new Guid("9b060201-c112-4e78-afe1-b55c00818a7d"),
                48001,
                "mdi-file-table-outline"
            ),
            (
                "TRESOURCE",
                2,
                new Guid("83d652bf-c2f9-45be-ba7d-d9ec85b22960"),
                48002,
                "mdi-account-outline"
            ),
            (
                "TFINANCE",
                3,
                new Guid("28456232-0803-4f8e-9c66-93c937706e96"),
                48003,
                "mdi-cash-multiple"
            ),
            (
                "TANALYTICS",
                4,
                new Guid("6dd3898d-751c-4ad5-9c97-26321e288805"),
                48004,
                "mdi-finance"
            ),
            (
                "TMARKETING",
                5,
                new Guid("9067472f-bc5c-49d7-8c74-f0a78d330c67"),
                48005,
                "mdi-bullhorn-outline"
            ),
            (
                "TMORE",
                5,
                new Guid("2e5de556-e44e-4d60-83dd-1254c9797769"),
                48006,
                "mdi-dots-vertical-circle-outline"
            ),
        };

        /// <summary>
        /// Pairs of SectionKey and SectionItemKey whose SectionItem rows are deleted; a row is
        /// removed only when both columns match, so an item that sits under another section is
        /// untouched.
        /// </summary>
        private static (string Key, string SectionItemKey)[] NewSectionItems =
        {
            ("MREPORT", "MCOGNOS_DASHBOARD"),
            ("MREPORT", "MCOGNOS_REPORT_STUDIO"),
            ("MCUSTOMER", "MLEADS"),
            ("MCUSTOMER", "MPROSPECTS"),
            ("MMYTOOLS", "MACTIVITIES"),
            ("MREQUEST", "MASSETS"),
            ("MMARKETING", "MCAMPAIGNCAL")
        };

        /// <summary>
        /// Items moved into EROOT. The generated UPDATE matches on SectionItemKey alone, so the row
        /// moves whatever section it is in now. It also stamps UpdatedOn/UpdatedBy and sets
        /// CloseNavDrawer. Example: MCUSTOMERS becomes SectionKey 'EROOT' with SectionItemOrder 1
        /// and CloseNavDrawer 0x01.
        /// </summary>
        private static (
            string NewSectionKey,
            string OldSectionKey,
            string SectionItemKey,
            int Order,
            bool CloseNavDrawer
            ) [] RenamedSectionItems =
        {
            (
                "EROOT",
                "MCUSTOMER",
                "MCUSTOMERS",
                1,
                CLOSE_NAV_DRAWER
            ),
            (
                "EROOT",
                "MCUSTOMER",
                "MOPPORTUNITY",
                2,
                CLOSE_NAV_DRAWER
            ),
            (
                "EROOT",
                "MPROJECT",
                "MPROJECTS",
                3,
                CLOSE_NAV_DRAWER
            ),
            (
                "EROOT",
                "MFINANCE",
                "MENGAGEMENTS",
                4,
                CLOSE_NAV_DRAWER
            ),
            (
                "EROOT",
                "MFINANCE",
                "MINVOICES",
                5,
                KEEP_NAV_DRAWER_OPEN
            ),
            (
                "EROOT",
                "MREQUEST",
                "MOPENCALLS",
                6,
                KEEP_NAV_DRAWER_OPEN
            )
        };

        /// <summary>
        /// Items moved into TROOT. Unlike the renames, each move matches on both the old SectionKey
        /// and the SectionItemKey, so a row no longer under the old section stays where it is. A
        /// move sets a new PageContentId but leaves UpdatedOn, UpdatedBy and CloseNavDrawer alone.
        /// Example: the MTIMESHEET row under MMYTOOLS becomes TROOT, order 1, PageContentId 98926.
        /// The numbered MovedSectionItems arrays below have the same shape and are concatenated
        /// with this one in Up.
        /// </summary>
        private static (
            string NewSectionKey,
            string OldSectionKey,
            string SectionItemKey,
            int PageContentId,
            int Order
            ) [] MovedSectionItems =
        {
            (
                "TROOT",
                "MMYTOOLS",
                "MTIMESHEET",
                98926,
                1
            ),
            (
                "TROOT",
                "MMYTOOLS",
                "MEXPENSES",
                98923,
                2
            ),
            (
                "TROOT",
                "MMYTOOLS",
                "MCALENDAR",
                98921,
                3
            ),
            (
                "TROOT",
                "MRESOURCE",
                "MCOLLABORATION",
                98922,
                4
            ),
            (
                "TROOT",
                "MMYTOOLS",
                "MRECENTACCESS",
                61222,
                5
            ),
            (
                "TROOT",
                "MMYTOOLS",
                "MNEWENTITY",
                95654,
                6
            )
        };

        /// <summary>
        /// Moves into TPROJECT from MPROJECT, orders 1 and 2.
        /// </summary>
        private static (
            string NewSectionKey,
            string OldSectionKey,
            string SectionItemKey,
            int PageContentId,
            int Order
            ) [] MovedSectionItems2 =
        {
            (
                "TPROJECT",
                "MPROJECT",
                "MPROJECTWORKSHEET",
                66032,
                1
            ),
            (
                "TPROJECT",
                "MPROJECT",
                "MPORTFOLIO",
                98947 ,
                2
            )
        };

        /// <summary>
        /// Moves into TRESOURCE; MEMPLOYEES gets PageContentId 201481 here and again in a separate
        /// UPDATE later in the script.
        /// </summary>
        private static (
            string NewSectionKey,
            string OldSectionKey,
            string SectionItemKey,
            int PageContentId,
            int Order
            ) [] MovedSectionItems3 =
        {
            (
                "TRESOURCE",
                "MRESOURCE",
                "MRESOURCESEARCH",
                66034,
                1
            ),
            (
                "TRESOURCE",
                "MRESOURCE",
                "MPLANNING",
                98931,
                2
            ),
            (
                "TRESOURCE",
                "MRESOURCE",
                "MRESOURCEDEMAND",
                98861,
                3
            ),
            (
                "TRESOURCE",
                "MRESOURCE",
                "MRESOURCESCHEDULINGWORKSHEET",
                66033,
                4
            ),
            (
                "TRESOURCE",
                "MRESOURCE",
                "MSERVICESCHEDULER",
                53305,
                5
            ),
            (
                "TRESOURCE",
                "MRESOURCE",
                "MEMPLOYEES",
                201481,
                6
            )
        };

        /// <summary>
        /// Moves into TFINANCE from MFINANCE, orders 1 to 4.
        /// </summary>
        private static (
            string NewSectionKey,
            string OldSectionKey,
            string SectionItemKey,
            int PageContentId,
            int Order
            ) [] MovedSectionItems4 =
        {
            (
                "TFINANCE",
                "MFINANCE",
                "MINVESTMENTPLANNING",
                96753,
                1
            ),
            (
                "TFINANCE",
                "MFINANCE",
                "MTIMEANDEXPENSE",
                98916,
                2
            ),
            (
                "TFINANCE",
                "MFINANCE",
                "MREVREC",
                98937,
                3
            ),
            (
                "TFINANCE",
                "MFINANCE",
                "MPRODUCTS",
                98910,
                4
            )
        };

        /// <summary>
        /// Moves into TANALYTICS from two old sections; MREPORT is both an old section key and an
        /// item key, so the row keyed ('MREPORT', 'MREPORT') is the one moved.
        /// </summary>
        private static (
            string NewSectionKey,
            string OldSectionKey,
            string SectionItemKey,
            int PageContentId,
            int Order
            ) [] MovedSectionItems5 =
        {
            (
                "TANALYTICS",
                "MMYTOOLS",
                "MDASHBOARDS",
                66028,
                1
            ),
            (
                "TANALYTICS",
                "MREPORT",
                "MREPORT",
                66035,
                2
            ),
            (
                "TANALYTICS",
                "MREPORT",
                "MCOGNOS_ANALYTICS",
                204654,
                3
            )
        };

        /// <summary>
        /// Moves into TMARKETING from MMARKETING, orders 1 and 2.
        /// </summary>
        private static (
            string NewSectionKey,
            string OldSectionKey,
            string SectionItemKey,
            int PageContentId,
            int Order
            ) [] MovedSectionItems6 =
        {
            (
                "TMARKETING",
                "MMARKETING",
                "MCAMPAIGNS",
                98918,
                1
            ),
            (
                "TMARKETING",
                "MMARKETING",
                "MCOMPETITION",
                98919,
                2
            )
        };

        /// <summary>
        /// Moves into TMORE from four different old sections. The cleanup that runs after the moves
        /// deletes any system-defined section with no items, so if none of these rows match, TMORE
        /// itself is removed again.
        /// </summary>
        private static (
            string NewSectionKey,
            string OldSectionKey,
            string SectionItemKey,
            int PageContentId,
            int Order
            ) [] MovedSectionItems7 =
        {
            (
                "TMORE",
                "MCUSTOM",
                "MRSCREENING",
                99032,
                1
            ),
            (
                "TMORE",
                "MCUSTOMER",
                "MCSCREENING",
                98948,
                2
            ),
            (
                "TMORE",
                "MREPORT",
                "MMARKETING-MSCENARIOCOMPARISON",
                70848,
                3
            ),
            (
                "TMORE",
                "MREQUEST",
                "MSUPPORTCUSTOMERS",
                98936,
                4
            )
        };

        /// <summary>
        /// Down throws NotImplementedException, so migrating down past this version fails.
        /// </summary>
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // Concat is lazy; the seven arrays are read once, in order, when string.Join
            // enumerates the sequence while the script text is built.
            IEnumerable<(string NewSectionKey, string OldSectionKey, string SectionItemKey, int PageContentId, int Order)> movedSectionItems =
                MovedSectionItems.Concat(MovedSectionItems2)
                .Concat(MovedSectionItems3)
                .Concat(MovedSectionItems4)
                .Concat(MovedSectionItems5)
                .Concat(MovedSectionItems6)
                .Concat(MovedSectionItems7);

            // The GO ends the first batch, so the Route column exists before the later UPDATEs
            // that set it are compiled; FluentMigrator's SQL Server processor splits scripts on
            // GO. Because @Now and @Admin are declared after it, every generated statement sits in
            // the second batch and shares one timestamp. The empty-section delete comes after all
            // moves and deletes, so an old section such as MMYTOOLS goes only if every item has
            // left it. MCUSTOM is marked not system-defined only afterwards, so it too is deleted
            // if it ended up empty.
            Execute.Sql($@"ALTER TABLE dbo.SectionItem ADD Route varchar(255) NULL;
GO

DECLARE @Now DATETIME = GETDATE();
DECLARE @Admin UNIQUEIDENTIFIER = '{ADMIN_USER.ToString()}';

{string.Join(Environment.NewLine, NewSections.Select(x => {

    return string.Format(@"INSERT INTO [dbo].[Section]
            ([SectionKey], 
            [SectionName], 
            [SectionOrder], 
            [SystemDefined], 
            [CreatedOn], 
            [CreatedBy], 
            [UpdatedOn], 
            [UpdatedBy], 
            [PageContentId], 
            [SectionId], 
            [SystemManager], 
            [ImagePath]
            )
            VALUES
            (N'{0}', 
                N'', 
                {1}, 
                1, 
                @Now, 
                @Admin, 
                NULL, 
                NULL, 
                {2}, 
                N'{3}', 
                0, 
                {4}
            );",
            x.Key,
            x.Order,
            x.PageContentId == 0 ? "NULL" : x.PageContentId.ToString(),
            x.Id,
            string.IsNullOrEmpty(x.Icon) ? "NULL" : "'" + x.Icon + "'");
            }))}
{string.Join(Environment.NewLine, RenamedSectionItems.Select(x => {

    return string.Format(@"UPDATE SectionItem
  SET 
      SectionItemOrder = {0}, 
      SectionKey = '{1}',
      UpdatedOn = @Now,
      UpdatedBy = @Admin,
      CloseNavDrawer = {2}
WHERE SectionItemKey = '{3}';",
            x.Order,
            x.NewSectionKey,
            x.CloseNavDrawer ? "0x01" : "0x00",
            x.SectionItemKey);
            }))}
{string.Join(Environment.NewLine, movedSectionItems.Select(x => {

    return string.Format(@"UPDATE SectionItem
  SET 
      SectionItemOrder = {0}, 
      SectionKey = '{1}',
      PageContentId = {2}
WHERE SectionKey = '{3}'
      AND SectionItemKey = '{4}';",
            x.Order,
            x.NewSectionKey,
            x.PageContentId,
            x.OldSectionKey,
            x.SectionItemKey);
            }))};

{string.Join(Environment.NewLine, NewSectionItems.Select(x => {

    return "DELETE SectionItem WHERE SectionKey = '" + x.Key + "' AND SectionItemKey = '" + x.SectionItemKey + "';";
            }))}


UPDATE SectionItem
  SET 
      SectionItemName = 'Requests', 
      PageContentId = 98906
WHERE SectionItemKey = 'MOPENCALLS';

UPDATE SectionItem
  SET 
      PageContentId = 201481
WHERE SectionKey = 'TRESOURCE'
      AND SectionItemKey = 'MEMPLOYEES';

--Remove all system defined sections that no longer have section items beneath them
DELETE Section
WHERE SystemDefined = 0x01
      AND SectionKey NOT IN
(
    SELECT SectionKey
    FROM SectionItem WITH(NOLOCK)
);

UPDATE Section
  SET 
      SystemDefined = 0x00
WHERE SectionKey = 'MCUSTOM';

--Prototype section items upgrades to expose list views
UPDATE SectionItem
  SET 
      SectionItemOrder = 1, 
      PageContentId = 98908,
      TabletRenderTarget = 1,
      RenderTarget = 1,
      Route = 'Customers',
      URL = null,
      UpdatedOn = @Now,
      UpdatedBy = @Admin
WHERE SectionKey = 'EROOT'
      AND SectionItemKey = 'MCUSTOMERS';

UPDATE SectionItem
  SET 
      TabletRenderTarget = 1,
      RenderTarget = 1,
      Route = 'Contracts',
      URL = null,
      UpdatedOn = @Now,
      UpdatedBy = @Admin
WHERE SectionKey = 'EROOT'
      AND SectionItemKey = 'MENGAGEMENTS';

UPDATE SectionItem
  SET 
      TabletRenderTarget = 1,
      RenderTarget = 1,
      Route = 'Opportunities',
      URL = null,
      UpdatedOn = @Now,
      UpdatedBy = @Admin
WHERE SectionKey = 'EROOT'
      AND SectionItemKey = 'MOPPORTUNITY';

UPDATE SectionItem
  SET 
      SectionItemOrder = 3, 
      PageContentId = 201330,
      TabletRenderTarget = 1,
      RenderTarget = 1,
      Route = 'Projects',
      URL = null,
      UpdatedOn = @Now,
      UpdatedBy = @Admin
WHERE SectionKey = 'EROOT'
      AND SectionItemKey = 'MPROJECTS';
");
        }
    }
}
