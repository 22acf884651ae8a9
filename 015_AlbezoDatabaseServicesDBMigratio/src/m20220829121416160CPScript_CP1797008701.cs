/*
 * Creates three link tables that tie an RMVFilter id to cost centers, customers or projects. It
 * also adds availability limit and type columns to RMVFilter.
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
    [Migration(20220829121416160)]
    public class m20220829121416160CPScript_CP1797008701 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            // Each link table's primary key is the pair of FilterId and the other id, so a filter
            // can list a given cost center, customer or project only once. The new RMVFilter
            // columns are nullable, so existing rows get NULL. NUMERIC(12, 5) holds seven digits
            // before the point and five after, up to 9999999.99999. AvailabilityType holds up to
            // three characters.
            Execute.Sql(@"
CREATE TABLE [dbo].[RMVFilterCostCenter]
([FilterId]     [UNIQUEIDENTIFIER] NOT NULL, 
 [CostCenterId] [UNIQUEIDENTIFIER] NOT NULL, 
 [Createdby]    [UNIQUEIDENTIFIER] NOT NULL, 
 [CreatedOn]    [DATETIME] NOT NULL, 
 CONSTRAINT [PK_RMVFilterCostCenter] PRIMARY KEY CLUSTERED([FilterId] ASC, [CostCenterId] ASC)
)
ON [PRIMARY];
GO
CREATE TABLE [dbo].[RMVFilterCustomer]
([FilterId]   [UNIQUEIDENTIFIER] NOT NULL, 
 [CustomerId] [UNIQUEIDENTIFIER] NOT NULL, 
 [Createdby]  [UNIQUEIDENTIFIER] NOT NULL, 
 [CreatedOn]  [DATETIME] NOT NULL, 
 CONSTRAINT [PK_RMVFilterCustomer] PRIMARY KEY CLUSTERED([FilterId] ASC, [CustomerId] ASC)
)
ON [PRIMARY];
GO
CREATE TABLE [dbo].[RMVFilterProject]
([FilterId]  [UNIQUEIDENTIFIER] NOT NULL, 
 [ProjectId] [UNIQUEIDENTIFIER] NOT NULL, 
 [Createdby] [UNIQUEIDENTIFIER] NOT NULL, 
 [CreatedOn] [DATETIME] NOT NULL, 
 CONSTRAINT [PK_RMVFilterProject] PRIMARY KEY CLUSTERED([FilterId] ASC, [ProjectId] ASC)
)
ON [PRIMARY];
GO
ALTER TABLE RMVFilter
ADD AvailabilityLowerLimit NUMERIC(12, 5);
ALTER TABLE RMVFilter
ADD AvailabilityUpperLimit NUMERIC(12, 5);
ALTER TABLE RMVFilter
ADD AvailabilityType VARCHAR(3);
GO
");
        }
    }
}
