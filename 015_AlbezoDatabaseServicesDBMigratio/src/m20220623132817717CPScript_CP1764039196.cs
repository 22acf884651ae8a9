/*
 * Creates the Tokens table, grants two database roles read and write rights on it, and adds one
 * menu item under the MSM_ADMINISTRATION section that routes to Tokens.
 */
using System;
using FluentMigrator;
using System.Data.SqlClient;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// Executes SQL Script as a Migration
    /// </summary>	
    [Tags("CPScript")]
    [Migration(20220623132817717)]
    public class m20220623132817717CPScript_CP1764039196 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// The insert reads this section's system-manager rows from SectionItem. MAX without GROUP
        /// BY yields exactly one row, so exactly one item is inserted. With existing orders 1 to 12
        /// the new item gets 13; with no matching rows MAX is NULL, and so is the order. NOLOCK
        /// reads without shared locks and can see uncommitted rows. NEWID gives the item a fresh
        /// id.
        /// </summary>
        public override void Up()
        {
            // TokenId is the clustered primary key, so each token row is unique by id. Description
            // and LastAccessedOn are the only nullable columns.
            Execute.Sql(@"
CREATE TABLE dbo.Tokens
(TokenId        UNIQUEIDENTIFIER NOT NULL, 
 Scheme         TINYINT NOT NULL, 
 Description    NVARCHAR(255) NULL,
 ExpiresOn      DATETIME NOT NULL, 
 LastAccessedOn DATETIME NULL, 
 CreatedOn      DATETIME NOT NULL, 
 CreatedBy      UNIQUEIDENTIFIER NOT NULL, 
 CONSTRAINT PK_Tokens PRIMARY KEY CLUSTERED(TokenId)
);

GRANT SELECT, INSERT, UPDATE, DELETE, REFERENCES ON dbo.Tokens TO [CPACCESS];

GRANT SELECT, INSERT, UPDATE, DELETE, REFERENCES ON dbo.Tokens TO [Albezo];

DECLARE @SectionKey NVARCHAR(255)= 'MSM_ADMINISTRATION';

INSERT INTO SectionItem
(SectionKey, 
 SectionItemKey, 
 SectionItemName, 
 SectionItemOrder, 
 RequiredFeatures, 
 [URL], 
 SystemDefined, 
 CustomOLAPCube, 
 CubeFile, 
 CreatedOn, 
 CreatedBy, 
 UpdatedOn, 
 UpdatedBy, 
 PageContentId, 
 SectionItemId, 
 SystemManager, 
 LaunchInNewWindow, 
 IsTabletEnabled, 
 TabletRenderTarget, 
 CloseNavDrawer, 
 RenderTarget, 
 RequiresCognos,
 Route
)
       SELECT @SectionKey, 
              'MSM_WEB_API_TOKEN' AS SectionItemKey, 
              47645 AS SectionItemName, 
              MAX(SectionItemOrder) + 1 AS SectionItemOrder, 
              'SMA' AS RequiredFeatures, 
              NULL AS [URL], 
              0x1 AS SystemDefined, 
              0x0 AS CustomOLAPCube, 
              0x0 AS CubeFile, 
              GETDATE() AS CreatedOn, 
              'B4059754-D32C-11D2-9AE7-006008A4D883' AS CreatedBy, 
              GETDATE() AS UpdatedOn, 
              'B4059754-D32C-11D2-9AE7-006008A4D883' AS UpdatedBy, 
              47645 AS PageContentId, 
              NEWID() AS SectionItemId, 
              0x1 AS SystemManager, 
              0x0 AS LaunchInNewWindow, 
              0x0 AS IsTabletEnabled, 
              0 AS TabletRenderTarget, 
              0x0 AS CloseNavDrawer, 
              1 AS RenderTarget, 
              0x0 AS RequiresCognos,
              'Tokens' as [Route]
       FROM SectionItem WITH(NOLOCK)
       WHERE SystemManager = 0x1
             AND SectionKey = @SectionKey;
");
        }
    }
}
