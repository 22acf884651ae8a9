/*
 * Supplies view data for entities: column info, filters and views per resource, a single filter by
 * id, and view columns shaped by language, itd and unit.
 */
using System;
using System.Collections.Generic;

using Albezo.BusinessServices.ConfigurableFields.DataController;
using Albezo.BusinessServices.Task;
using Albezo.BusinessServices.WebEntities.Tbl;
using Albezo.CommonServices;
using Albezo.BusinessServices.Repositories.Views;

namespace Albezo.BusinessServices.Repositories.Views
{
    public interface IViewInfoRepository
    {
        /// <summary>
        /// A settable property, so the metadata repository can be assigned after the object is
        /// built.
        /// </summary>
        IUDFMetadataRepository UdfMetadataRepository { get; set; }

        IEnumerable<ViewColumnInfo> GetColumnInfo(AlbezoEntity entity);

        IEnumerable<TblFilterDTO> GetFilters(Guid resourceId, IEnumerable<AlbezoEntity> entities);

        TblFilterDTO GetTblFilter(Guid filterId);

        /// <summary>
        /// Takes the view, the resource, a language, itd and a PNDUnit, and returns
        /// TblViewColumnDTO items.
        /// </summary>
        IEnumerable<TblViewColumnDTO> GetViewColumns(Guid viewId, Guid resourceId, string language, bool itd, PNDUnit pndUnit);

        IEnumerable<TblViewDTO> GetViews(Guid resourceId, IEnumerable<AlbezoEntity> entities);
    }
}
