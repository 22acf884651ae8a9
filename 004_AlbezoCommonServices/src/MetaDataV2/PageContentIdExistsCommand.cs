/*
 * Checks whether exactly one PageContent row matches a given content id and language, and exposes
 * the outcome through IsValid. The constructor sets the id and language. OnGetState and OnSetState
 * carry them, together with the result, across the data portal. DataPortal_Execute runs the count
 * query on the server side, and the caller reads IsValid once execution returns.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Albezo.CommonServices.BO;
using Csla.Serialization;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.CommonServices.MetaDataV2
{
    [Serializable]
    class PageContentIdExistsCommand : CPCommandBase<PageContentIdExistsCommand>
    {
        string _pageContentId;
        string _language;
        /// <summary>
        /// Stays false until DataPortal_Execute runs; it becomes true only when the count is
        /// exactly one.
        /// </summary>
        bool _isValid;

        public PageContentIdExistsCommand()
        {
            //do nothing
        }

        public PageContentIdExistsCommand(string pageContentId, string language)
        {
            this._pageContentId = pageContentId;
            this._language = language;
            this._isValid = false;
        }

        public bool IsValid { get { return _isValid; } }


        /// <summary>
        /// The key names written here must match the ones read in OnSetState, or the state is lost
        /// when the command crosses the data portal.
        /// </summary>
        protected override void OnGetState(Csla.Serialization.Mobile.SerializationInfo info, Csla.Core.StateMode mode)
        {
            base.OnGetState(info, mode);

            info.AddValue("_pageContentId", _pageContentId);
            info.AddValue("_language", _language);
            info.AddValue("_isValid", _isValid);
        }

        protected override void OnSetState(Csla.Serialization.Mobile.SerializationInfo info, Csla.Core.StateMode mode)
        {
            _pageContentId = info.GetValue<string>("_pageContentId");
            _language = info.GetValue<string>("_language");
            _isValid = info.GetValue<bool>("_isValid");

            base.OnSetState(info, mode);
        }

        protected override void DataPortal_Execute()
        {
            var db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder();
            sql.Append("SELECT COUNT(*) ");
            sql.Append("FROM   PageContent WITH (NOLOCK) ");
            sql.Append("WHERE  PageContentId = @PageContentId");
            sql.Append("       AND Language = @Language");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(cmd, "@PageContentId", DbType.String, _pageContentId);
                db.AddInParameter(cmd, "@Language", DbType.String, _language);
                int count = (int)db.ExecuteScalar(cmd);
                // Zero rows and duplicate rows both give false; for example, a count of 2 leaves
                // IsValid false.
                _isValid = (count == 1);
            }
        }
    }
}
