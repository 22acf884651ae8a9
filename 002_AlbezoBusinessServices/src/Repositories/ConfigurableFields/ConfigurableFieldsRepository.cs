/*
 * Copies the user-defined field values of source entities onto destination entities in a single
 * SQL batch. Clone turns its source-to-destination map into INSERT statements. It places them and
 * the caller's resource id into the CloneQuery template and runs the result on a connection from
 * the injected provider. The batch copies code, text, number and date values, then writes initial
 * history rows for items whose title definition has history tracking turned on. The repository
 * keeps no state between calls other than the provider.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.BusinessServices.Repositories.ConfigurableFields
{
    public class ConfigurableFieldsRepository : IConfigurableFieldsRepository
    {
        private const string CloneQuery =
@"
DECLARE @now DATETIME= GETDATE();
DECLARE @createdBy UNIQUEIDENTIFIER= '{1}';
DECLARE @map TABLE
(SourceId      UNIQUEIDENTIFIER,
 DestinationId UNIQUEIDENTIFIER,
 HistoryId     UNIQUEIDENTIFIER DEFAULT NEWID()
);
--Update the map with argument values
{0}

DECLARE @newUdfCode TABLE
(EntityId  UNIQUEIDENTIFIER,
 ItemName  VARCHAR(30),
 Entity    VARCHAR(3),
 UDFCode   UNIQUEIDENTIFIER,
 UpdatedOn DATETIME,
 UpdatedBy UNIQUEIDENTIFIER
);
DECLARE @newUdfText TABLE
(EntityId     UNIQUEIDENTIFIER,
 ItemName     VARCHAR(30),
 Entity       VARCHAR(3),
 UDFText      NVARCHAR(MAX),
 UpdatedOn    DATETIME,
 UpdatedBy    UNIQUEIDENTIFIER,
 AdditionalId UNIQUEIDENTIFIER
);
DECLARE @newUdfNumber TABLE
(EntityId     UNIQUEIDENTIFIER,
 ItemName     VARCHAR(30),
 Entity       VARCHAR(3),
 UDFNumber    NUMERIC(28, 4),
 UpdatedOn    DATETIME,
 UpdatedBy    UNIQUEIDENTIFIER,
 AdditionalId UNIQUEIDENTIFIER
);
DECLARE @newUdfDate TABLE
(EntityId     UNIQUEIDENTIFIER,
 ItemName     VARCHAR(30),
 Entity       VARCHAR(3),
 UDFDate      DATETIME,
 UpdatedOn    DATETIME,
 UpdatedBy    UNIQUEIDENTIFIER,
 AdditionalId UNIQUEIDENTIFIER
);

--Clone UDFCode records
INSERT INTO @newUdfCode
(EntityId,
 ItemName,
 Entity,
 UDFCode,
 UpdatedOn,
 UpdatedBy
)
       SELECT map.DestinationId,
              code.ItemName,
              code.Entity,
              code.UDFCode,
              code.UpdatedOn,
              code.UpdatedBy
       FROM UDFCode code WITH (nolock)
            INNER JOIN @map map ON map.SourceId = code.EntityId;
INSERT INTO UDFCode
(EntityId,
 ItemName,
 Entity,
 UDFCode,
 UpdatedOn,
 UpdatedBy
)
       SELECT code.EntityId,
              code.ItemName,
              code.Entity,
              code.UDFCode,
              code.UpdatedOn,
              code.UpdatedBy
       FROM @newUdfCode code;

--Clone UDFText records
INSERT INTO @newUdfText
(EntityId,
 ItemName,
 Entity,
 UDFText,
 UpdatedOn,
 UpdatedBy,
 AdditionalId
)
       SELECT map.DestinationId,
              txt.ItemName,
              txt.Entity,
              txt.UDFText,
              txt.UpdatedOn,
              txt.UpdatedBy,
              txt.AdditionalId
       FROM UDFText txt WITH (nolock)
            INNER JOIN @map map ON map.SourceId = txt.EntityId;
INSERT INTO UDFText
(EntityId,
 ItemName,
 Entity,
 UDFText,
 UpdatedOn,
 UpdatedBy,
 AdditionalId
)
       SELECT txt.EntityId,
              txt.ItemName,
              txt.Entity,
              txt.UDFText,
              txt.UpdatedOn,
              txt.UpdatedBy,
              txt.AdditionalId
       FROM @newUdfText txt;

--Clone UDFNumber records
INSERT INTO @newUdfNumber
(EntityId,
 ItemName,
 Entity,
 UDFNumber,
 UpdatedOn,
 UpdatedBy,
 AdditionalId
)
       SELECT map.DestinationId,
              num.ItemName,
              num.Entity,
              num.UDFNumber,
              num.UpdatedOn,
              num.UpdatedBy,
              num.AdditionalId
       FROM UDFNumber num WITH (nolock)
            INNER JOIN @map map ON map.SourceId = num.EntityId;
INSERT INTO UDFNumber
(EntityId,
 ItemName,
 Entity,
 UDFNumber,
 UpdatedOn,
 UpdatedBy,
 AdditionalId
)
       SELECT num.EntityId,
              num.ItemName,
              num.Entity,
              num.UDFNumber,
              num.UpdatedOn,
              num.UpdatedBy,
              num.AdditionalId
       FROM @newUDFNumber num;

--Clone UDFDate records
INSERT INTO @newUdfDate
(EntityId,
 ItemName,
 Entity,
 UDFDate,
 UpdatedOn,
 UpdatedBy,
 AdditionalId
)
       SELECT map.DestinationId,
              dt.ItemName,
              dt.Entity,
              dt.UDFDate,
              dt.UpdatedOn,
              dt.UpdatedBy,
              dt.AdditionalId
       FROM UDFDate dt WITH (nolock)
            INNER JOIN @map map ON map.SourceId = dt.EntityId;
INSERT INTO UDFDate
(EntityId,
 ItemName,
 Entity,
 UDFDate,
 UpdatedOn,
 UpdatedBy,
 AdditionalId
)
       SELECT dt.EntityId,
              dt.ItemName,
              dt.Entity,
              dt.UDFDate,
              dt.UpdatedOn,
              dt.UpdatedBy,
              dt.AdditionalId
       FROM @newUDFDate dt;

--Find items with history tracking enabled
DECLARE @histItems TABLE
(Item   VARCHAR(30),
 Entity VARCHAR(3)
);
--Holds all changes summary from all tables and for all entity ids
DECLARE @allChanges TABLE
(Item     VARCHAR(30),
 Entity   VARCHAR(3),
 EntityId UNIQUEIDENTIFIER
);
INSERT INTO @allChanges
(Item,
 Entity,
 EntityId
)
       SELECT DISTINCT
              ItemName,
              Entity,
              EntityId
       FROM @newUdfCode
       UNION
       SELECT DISTINCT
              ItemName,
              Entity,
              EntityId
       FROM @newUdfText
       UNION
       SELECT DISTINCT
              ItemName,
              Entity,
              EntityId
       FROM @newUdfNumber
       UNION
       SELECT DISTINCT
              ItemName,
              Entity,
              EntityId
       FROM @newUdfDate;

--Find UDFs that are history enabled
DECLARE @histEnabled TABLE(Item VARCHAR(30));
INSERT INTO @histEnabled
       SELECT DISTINCT
              td.Item
       FROM TitleDefinition td WITH (nolock)
            INNER JOIN @allChanges allChanges ON td.Item = allChanges.Item
       WHERE td.UDFHistoryTracking = 0x1;


--Update history only if there are mods that have UDFHistoryTracking enabled
IF EXISTS
(
    SELECT TOP 1 1
    FROM @histEnabled
)
    BEGIN
	   --UDFHistory
        INSERT INTO UDFHistory
(UDFHistoryId,
 EntityId,
 Entity,
 CreatedOn,
 CreatedBy
)
               SELECT DISTINCT
                      map.HistoryId,
                      map.DestinationId,
                      allChanges.Entity,
                      @now,
                      @createdBy
               FROM @map map
                    INNER JOIN @allChanges allChanges ON map.DestinationId = allChanges.EntityId;
	   --UDFItemHistory
        INSERT INTO UDFItemHistory
(UDFHistoryId,
 EntityId,
 ItemName,
 [Status]
)
               SELECT map.HistoryId,
                      allChanges.EntityId,
                      allChanges.Item,
                      'INI'
               FROM @map map
                    INNER JOIN @allChanges allChanges ON map.DestinationId = allChanges.EntityId
                    INNER JOIN @histEnabled hist ON hist.Item = allChanges.Item;
	   --UDFCodeHistory (no UDFCodeHistory changes, since this is the initial change)
        INSERT INTO UDFCodeHistory
(UDFHistoryId,
 EntityId,
 ItemName,
 UDFCode
)
               SELECT map.HistoryId,
                      code.EntityId,
                      code.ItemName,
                      code.UDFCode
               FROM @map map
                    INNER JOIN @newUdfCode code ON map.DestinationId = code.EntityId
                    INNER JOIN @histEnabled hist ON hist.Item = code.ItemName;
	   --UDFTextHistory
        INSERT INTO UDFTextHistory
(UDFHistoryId,
 EntityId,
 ItemName,
 UDFText
)
               SELECT map.HistoryId,
                      txt.EntityId,
                      txt.ItemName,
                      txt.UDFText
               FROM @map map
                    INNER JOIN @newUdfText txt ON map.DestinationId = txt.EntityId
                    INNER JOIN @histEnabled hist ON hist.Item = txt.ItemName;
	   --UDFNumberHistory
        INSERT INTO UDFNumberHistory
(UDFHistoryId,
 EntityId,
 ItemName,
 UDFNumber
)
               SELECT map.HistoryId,
                      num.EntityId,
                      num.ItemName,
                      num.UDFNumber
               FROM @map map
                    INNER JOIN @newUdfNumber num ON map.DestinationId = num.EntityId
                    INNER JOIN @histEnabled hist ON hist.Item = num.ItemName;
	   --UDFDateHistory
        INSERT INTO UDFDateHistory
(UDFHistoryId,
 EntityId,
 ItemName,
 UDFDate
)
               SELECT map.HistoryId,
                      dt.EntityId,
                      dt.ItemName,
                      dt.UDFDate
               FROM @map map
                    INNER JOIN @newUdfDate dt ON map.DestinationId = dt.EntityId
                    INNER JOIN @histEnabled hist ON hist.Item = dt.ItemName;
    END;
";
        /// <summary>
        /// Supplies a new connection for each Clone call, and Clone disposes that connection before
        /// returning.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// Receives the provider that Clone uses to open its connection, running the argument check
        /// before the provider is stored.
        /// </summary>
        public ConfigurableFieldsRepository(IConnectionProvider connectionProvider)
        {
            connectionProvider.ArgumentIsNotNull("connectionProvider");

            _connectionProvider = connectionProvider;
        }

        public void Clone(IDictionary<Guid, IEnumerable<Guid>> map, Guid resourceId)
        {
            map.ArgumentIsNotNull("");

            if (!map.Any() && map.Values.Any(x => x == null))
            {
                return;
            }

            // The connection is disposed whether the batch finishes normally or throws.
            using (var db = _connectionProvider.GetConnection())
            {
                // Flattens the map into ('source', 'destination') tuples, numbers them and splits
                // them into buckets of 1000 by integer division, because SQL Server allows at most
                // 1000 rows in one INSERT ... VALUES list. For example, 2500 pairs fall into
                // bucket 0 (indexes 0–999), bucket 1 (1000–1999) and bucket 2 (2000–2499). That
                // gives three INSERT statements of 1000, 1000 and 500 rows, joined by newlines.
                // Guids format with hyphens, a form SQL Server accepts as a uniqueidentifier
                // literal.
                var mapQuery =
                    String.Join(
                        Environment.NewLine,
                        map.Where(kvp => kvp.Value != null && kvp.Value.Any())
                            .SelectMany(kvp => kvp.Value.Select(v => $"('{kvp.Key}', '{v}')"))
                            .Select((x, i) => new {Bucket = i/1000, Item = x})
                            .ToLookup(x => x.Bucket, x => x.Item)
                            .Select(x => "INSERT INTO @map (SourceId, DestinationId) VALUES " + string.Join(",", x)));

                // Executes the formatted template as one batch on the open connection, with
                // resourceId filling {1}. The result of Query is not used, so only the inserts the
                // batch performs matter.
                db.Query(string.Format(CloneQuery, mapQuery, resourceId));
            }
        }
    }
}
