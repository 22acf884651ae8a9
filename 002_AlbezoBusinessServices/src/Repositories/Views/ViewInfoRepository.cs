/*
 * Reads view and filter metadata from SQL Server through Dapper. Each public method opens its own
 * connection from ConnectionFactory and disposes it before returning. Most methods run one
 * parameterized query and materialize the rows with ToList. GetViewColumns instead runs a
 * multi-statement batch that returns the view's entity and its column layout, merged with the
 * column widths this resource has saved. It then removes configurable-field columns that the
 * resource's UDF metadata does not list. Entities are passed to SQL as their enum names.
 */
using Albezo.BusinessServices.ConfigurableFields.DataController;
using Albezo.BusinessServices.Task;
using Albezo.BusinessServices.WebEntities.Tbl;
using Albezo.CommonServices;
using Albezo.CommonServices.Framework;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Albezo.BusinessServices.Repositories.Views;

/// <summary>
/// Row shape for GetColumnInfoQuery. Dapper maps each result column to the property with the same
/// name.
/// </summary>
public class ViewColumnInfo
{
    public string BOPropertyName { get; set; }
    public string ColumnName { get; set; }
    public bool IsConfigurableField { get; set; }
    public bool UseForFilter { get; set; }
    public bool UseForView { get; set; }
}

public class ViewInfoRepository : IViewInfoRepository
{
    /// <summary>
    /// IsConfigurableField is computed from the TableName prefix, so a row from 'UDFText' gives 1
    /// and a row from any table not starting with 'UDF' gives 0.
    /// </summary>
    private const string GetColumnInfoQuery = @"
        SELECT ColumnName,
           BOPropertyName,
           UseForFilter,
           UseForView,
           CASE
           WHEN TableName LIKE 'UDF%'
           THEN CAST(1 AS BIT)
           ELSE CAST(0 AS BIT)
           END IsConfigurableField
        FROM TblColumnDefinition WITH (NOLOCK)
        WHERE Entity = @Entity;";

    private const string QueryFilters =
        @"SELECT FilterId, 
                        Name FilterName,
                        Entity
                FROM    TblFilter WITH (NOLOCK)
                WHERE	Entity IN @Entities
                    AND (ResourceId = @ResourceId OR Shared = 0x1)
                ORDER BY Name ";

    private const string QueryTblFilter = @"
        SELECT FilterId,
            Name FilterName,
            Entity
        FROM TblFilter WITH (NOLOCK)
        WHERE FilterId = @FilterId;";

    /// <summary>
    /// Unlike QueryFilters, this also returns system-defined views whatever their owner or sharing.
    /// </summary>
    private const string QueryViews =
        @"SELECT ViewId, 
                        Name ViewName,
                        Entity
                FROM    TblView WITH (NOLOCK)
                WHERE	Entity IN @Entities
                    AND (ResourceId = @ResourceId OR Shared = 0x1 OR SystemDefined = 0x1)
                ORDER BY Name ";

    private const string ViewColumns =
        @"DECLARE @STRXML XML, @Entity NVARCHAR(255) 
        SELECT	@Entity = Entity
        FROM    tblView WITH (NOLOCK)
        WHERE   ViewId = @ViewId

        SELECT @STRXML = XMLStr FROM Cookies WITH (NOLOCK) WHERE ObjId = 'ViewColumnSettings' AND ObjId2 = CAST(@ViewId AS NVARCHAR(50)) AND Rid = @ResourceId

        DECLARE @Tmp TABLE (ColumnName NVARCHAR(128),
                    ColumnWidth INT)

        INSERT INTO @Tmp (ColumnName, ColumnWidth)
        SELECT c.value('@name', 'nvarchar(128)'),
          c.value('@width', 'int')
        FROM @STRXML.nodes('/root/columns/col') AS X(c)

        UPDATE	@Tmp
        SET		ColumnName = pnd1.MetadataField
        FROM	@Tmp t
        INNER JOIN TblColumnDefinitionPND cd WITH (NOLOCK) ON t.ColumnName = cd.MetadataField AND cd.Entity = @Entity
        INNER JOIN TblColumnDefinitionPND pnd1 WITH (NOLOCK) ON cd.ColumnName = pnd1.ColumnName AND pnd1.Entity = @Entity AND pnd1.PNDUnit = @PNDUnit

        SELECT	@Entity AS Entity

        SELECT	CASE WHEN SUBSTRING(tcf.ColumnTitle, LEN(tcf.ColumnTitle), 1) = ':' THEN LEFT(tcf.ColumnTitle, LEN(tcf.ColumnTitle)-1) ELSE tcf.ColumnTitle END AS ColumnTitle,
        CASE WHEN tcf.TableName IN ('UDFCode', 'UDFDate', 'UDFNumber', 'UDFText') THEN REPLACE(tcf.ColumnName, tcf.Entity, '') ELSE tcf.ColumnName END AS ColumnName,
        CASE WHEN tcf.TableName IN ('UDFCode', 'UDFDate', 'UDFNumber', 'UDFText') THEN REPLACE(tcf.MetadataField, tcf.Entity, '') ELSE tcf.MetadataField END AS MetadataField,
        tcf.ColumnType, tcf.ControlType, tcf.GroupName, tcf.ColumnOrder, tcf.Frozen, tcf.SortColumnOrder, tcf.SortOrder, ISNULL(t.ColumnWidth, 0) AS ColumnWidth,
        CASE WHEN tcf.TableName = 'UDFCode' THEN tcf.ColumnName ELSE '' END AS SearchField,
        CASE WHEN tcf.TableName = 'UDFCode' THEN 'UDFCode' ELSE tcf.SearchType END AS SearchType,
        CASE WHEN tcf.TableName IN ('UDFCode', 'UDFDate', 'UDFNumber', 'UDFText') THEN 1 ELSE 0 END AS IsConfigurableField
        FROM (  SELECT
        CASE WHEN ISNULL(tdd.PageContentId, cm.PageContentId) > 0 THEN
            dbo.F_GetStringLookup(@Language, ISNULL(tdd.PageContentId, cm.PageContentId), @ITD)
        ELSE
            ISNULL(tdd.Caption, ISNULL(pnd.MetadataField, td.ColumnName))
        END AS ColumnTitle,
        td.ColumnType,
        td.ColumnName AS ColumnName,
        ISNULL(pnd.MetadataField, td.ColumnName) AS MetadataField,
        td.ControlType,
        td.GroupName,
        vc.ColumnOrder,
        vc.Frozen,
        vc.SortColumnOrder,
        vc.SortOrder,
        ISNULL(td.SearchType, '') AS SearchType,
        td.TableName,
        td.Entity
        FROM tblView tv WITH (NOLOCK)
        INNER JOIN tblViewColumn vc WITH (NOLOCK) ON vc.ViewId = tv.ViewId
        INNER JOIN TblColumnDefinition td WITH (NOLOCK) ON td.ColumnKeyId = vc.ColumnKeyId
        LEFT OUTER JOIN TblColumnDefinitionPND pnd WITH (NOLOCK) ON pnd.ColumnName = td.ColumnName AND pnd.Entity = td.Entity AND pnd.PNDUnit = @PNDUnit
        LEFT OUTER JOIN TitleDefinition ft WITH (NOLOCK) ON ft.Item = ISNULL(pnd.MetadataField, td.ColumnName)
        LEFT OUTER JOIN CPMetadata cm WITH (NOLOCK) ON cm.Entity = tv.Entity AND (cm.Entity+cm.Field = ISNULL(pnd.MetadataField, td.ColumnName) OR cm.Entity+cm.BOPropertyName = td.Entity+td.BOPropertyName OR cm.Entity+cm.Field = td.Entity+ISNULL(pnd.MetadataField, td.ColumnName))
        LEFT OUTER JOIN TitleDefinitionDescription tdd WITH (NOLOCK) ON tdd.Item = cm.Entity + cm.Field
        WHERE td.Entity = tv.Entity AND tv.ViewId = @ViewId
        UNION
        SELECT
        CASE WHEN ISNULL(tdd.PageContentId, cm.PageContentId) > 0 THEN
            dbo.F_GetStringLookup(@Language, ISNULL(tdd.PageContentId, cm.PageContentId), @ITD)
        ELSE
            ISNULL(tdd.Caption, td.ColumnName)
        END AS ColumnTitle,
        td.ColumnType,
        td.ColumnName AS ColumnName,
        td.ColumnName AS MetadataField,
        td.ControlType,
        td.GroupName,
        vc.ColumnOrder,
        vc.Frozen,
        vc.SortColumnOrder,
        vc.SortOrder,
        ISNULL(td.SearchType, '') AS SearchType,
        td.TableName,
        td.Entity
        FROM tblView tv WITH (NOLOCK)
        INNER JOIN tblViewColumn vc WITH (NOLOCK) ON vc.ViewId = tv.ViewId
        INNER JOIN TblColumnDefinition td WITH (NOLOCK) ON td.ColumnKeyId = vc.ColumnKeyId
        LEFT OUTER JOIN TitleDefinition ft WITH (NOLOCK) ON ft.Item	= td.ColumnName
        LEFT OUTER JOIN CPMetadata cm WITH (NOLOCK) ON cm.Entity = CASE WHEN tv.Entity='TaskAssignment' THEN 'Task' ELSE tv.Entity END AND (cm.Entity+cm.Field = td.ColumnName)
        LEFT OUTER JOIN TitleDefinitionDescription tdd WITH (NOLOCK) ON tdd.Item = cm.Entity + cm.Field
        WHERE td.Entity = CASE WHEN tv.Entity='TaskAssignment' THEN 'Task' ELSE tv.Entity END AND LEFT(td.ColumnName, 8) IN ('TaskCode', 'TaskText') AND vc.ViewId = @ViewId AND ft.TitleDefinitionType IN ('TaskCode', 'TaskText')
        ) tcf
        LEFT OUTER JOIN @Tmp t ON t.ColumnName = CASE WHEN tcf.TableName IN ('UDFCode', 'UDFDate', 'UDFNumber', 'UDFText') THEN REPLACE(tcf.MetadataField, tcf.Entity, '') ELSE tcf.MetadataField END
        ORDER BY Frozen DESC, ColumnOrder ";

    /// <summary>
    /// Optional repository for UDF metadata. When it is null, GetViewColumns creates a new
    /// UDFMetadataRepository instead.
    /// </summary>
    public IUDFMetadataRepository UdfMetadataRepository { get; set; }

    public ViewInfoRepository()
    {
    }

    /// <summary>
    /// ToList materializes the rows before the using declaration disposes the connection, so
    /// callers can enumerate the result afterwards.
    /// </summary>
    public IEnumerable<ViewColumnInfo> GetColumnInfo(AlbezoEntity entity)
    {
        using var conn = ConnectionFactory.GetConnection();
        return conn.Query<ViewColumnInfo>(GetColumnInfoQuery, new
        {
            Entity = entity.ToString()
        }).ToList();
    }

    public IEnumerable<TblFilterDTO> GetFilters(Guid resourceId,
        IEnumerable<AlbezoEntity> entities)
    {
        using var conn = ConnectionFactory.GetConnection();
        return conn.Query<TblFilterDTO>(QueryFilters, new
        {
            ResourceId = resourceId,
            Entities = entities.Select(x => x.ToString())
        }, commandType: CommandType.Text).ToList();
    }

    /// <summary>
    /// QueryFirstOrDefault returns the default value (null for a class) when no filter has this id.
    /// </summary>
    public TblFilterDTO GetTblFilter(Guid filterId)
    {
        using var conn = ConnectionFactory.GetConnection();
        return conn.QueryFirstOrDefault<TblFilterDTO>(QueryTblFilter, new { FilterId = filterId }, commandType: CommandType.Text);
    }

    public IEnumerable<TblViewColumnDTO> GetViewColumns(Guid viewId, Guid resourceId,
        string language, bool itd, Albezo.BusinessServices.Task.PNDUnit pndUnit)
    {
        var columnList = new List<TblViewColumnDTO>();
        IEnumerable<string> accessibleConfigurableFields;

        // Turns the enum into the one-letter code that the query compares with
        // TblColumnDefinitionPND.PNDUnit. Values not listed fall back to "H", the same as Hours.
        var _PNDUnit = "H";
        switch (pndUnit)
        {
            case PNDUnit.Days:
                _PNDUnit = "D";
                break;

            case PNDUnit.Fte:
                _PNDUnit = "F";
                break;

            case PNDUnit.Hours:
                _PNDUnit = "H";
                break;

            default:
                _PNDUnit = "H";
                break;
        }

        using (var conn = ConnectionFactory.GetConnection())
        {
            var param = new
            {
                ViewId = viewId,
                ResourceId = resourceId,
                Language = language,
                ITD = itd,
                PNDUnit = _PNDUnit
            };

            UDFEntity entity;
            // Result sets must be read in the order the batch produces them: the entity row first,
            // then the column rows.
            using (var multi = conn.QueryMultiple(ViewColumns, param, commandType: CommandType.Text))
            {
                // Single does not throw for a missing view, because SELECT @Entity always returns
                // exactly one row. That row holds null when the view is missing, and null maps to
                // Resource below.
                var entityText = multi.Read<string>().Single();
                // TaskAssignment views use Task UDF metadata, matching how the query maps
                // TaskAssignment to Task.
                entity =
                    entityText == "Task" || entityText == "TaskAssignment"
                        ? UDFEntity.Task
                        : UDFEntity.Resource;

                multi.Read<TblViewColumnDTO>()
                    .ToList()
                    .ForEach(x => { columnList.Add(x); });
            }

            var metadataRepo = UdfMetadataRepository ?? new UDFMetadataRepository();

            // Loads the UDF metadata for this resource, entity and language. The Field of each
            // returned entry counts as an accessible configurable field.
            var udfs = new UDFMetadataCollection(metadataRepo)
                .GetMetadata(new UDFMetadataArgs
                {
                    ResourceId = resourceId,
                    Entity = entity,
                    Language = language,
                    Itd = itd
                });
            // This Select is lazy, so it is evaluated again for every Contains call made by the
            // filter below.
            accessibleConfigurableFields = udfs.Select(x => x.Field);
        }

        // Non-configurable columns are always kept. A configurable column is kept only if its
        // MetadataField matches a UDF Field. The query has already stripped the entity name from
        // that field, so for entity 'Task' a MetadataField 'TaskPriority' arrives as 'Priority'
        // and must match a Field 'Priority'. The Where runs lazily over the in-memory list.
        return columnList.Where(x =>
            !x.IsConfigurableField || accessibleConfigurableFields.Contains(x.MetadataField));
    }

    /// <summary>
    /// Same pattern as GetFilters, but reads TblView through QueryViews, which also includes
    /// system-defined views.
    /// </summary>
    public IEnumerable<TblViewDTO> GetViews(Guid resourceId,
        IEnumerable<AlbezoEntity> entities)
    {
        using var conn = ConnectionFactory.GetConnection();
        return conn.Query<TblViewDTO>(QueryViews, new
        {
            ResourceId = resourceId,
            Entities = entities.Select(x => x.ToString())
        }, commandType: CommandType.Text).ToList();
    }
}
