using System;
using System.Data.SqlTypes;
using Albezo.CommonServices.BO;
using Csla;


namespace Albezo.CommonServices.ServerCookie
{
    [Serializable]
    public partial class ServerCookieEntity : CPBusinessBase<ServerCookieEntity>
    {

        #region Business Properties and Methods

        #region Properties

        public static readonly PropertyInfo<System.Guid> RidProperty = RegisterProperty<System.Guid>(p => p.Rid);
        public System.Guid Rid
        {
            get { return GetProperty(RidProperty); }
            set { SetProperty(RidProperty, value); }
        }

        public static readonly PropertyInfo<System.String> ObjIdProperty = RegisterProperty<System.String>(p => p.ObjId);
        public System.String ObjId
        {
            get { return GetProperty(ObjIdProperty); }
            set { SetProperty(ObjIdProperty, value); }
        }

        public static readonly PropertyInfo<System.String> ObjId2Property = RegisterProperty<System.String>(p => p.ObjId2);
        public System.String ObjId2
        {
            get { return GetProperty(ObjId2Property); }
            set { SetProperty(ObjId2Property, value); }
        }

        public static readonly PropertyInfo<System.String> XMLStrProperty = RegisterProperty<System.String>(p => p.XMLStr);
        public System.String XMLStr
        {
            get { return GetProperty(XMLStrProperty); }
            set { SetProperty(XMLStrProperty, value); }
        }

        public static readonly PropertyInfo<Csla.SmartDate> UpdatedOnProperty = RegisterProperty<Csla.SmartDate>(p => p.UpdatedOn);
        public Csla.SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
            set { SetProperty(UpdatedOnProperty, value); }
        }

        public IServerCookieRepository Repository { get; set; }

        #endregion

        #endregion

        #region Factory Methods

        public ServerCookieEntity()
        {
            DisableIEditableObject = true;
        }

        internal static ServerCookieEntity NewCookie(Guid rid, string objId, string objId2, string xmlStr, bool isNew, IServerCookieRepository serverCookieRepository = null)
        {
            return DataPortal.Create<ServerCookieEntity>(new CriteriaServerCookie(rid, objId, objId2, xmlStr, isNew, serverCookieRepository));
        }

        /// <summary>
        /// Returns a new <see cref="ServerCookieEntity"/> object.
        /// </summary>
        public static ServerCookieEntity NewCookie(Guid rid, string objId, string objId2, string xmlStr, IServerCookieRepository serverCookieRepository = null)
        {
            return DataPortal.Create<ServerCookieEntity>(new CriteriaServerCookie(rid, objId, objId2, xmlStr, true, serverCookieRepository));
        }

        /// <summary>
        /// Returns an existing <see cref="ServerCookieEntity"/> object.
        /// </summary>
        public static ServerCookieEntity GetCookie(Guid rid, string objId, string objId2, IServerCookieRepository serverCookieRepository = null)
        {
            return DataPortal.Fetch<ServerCookieEntity>(new CriteriaServerCookie(rid, objId, objId2, serverCookieRepository));
        }

        /// <summary>
        /// Deletes the <see cref="ServerCookieEntity"/> object.
        /// </summary>
        public static void DeleteCookie(Guid rid, string objId, string objId2, IServerCookieRepository serverCookieRepository = null)
        {
            DataPortal.Delete<ServerCookieEntity>(new CriteriaServerCookie(rid, objId, objId2, serverCookieRepository));
        }

        #endregion
        #region Data Access

        [RunLocal]
        protected void DataPortal_Create(CriteriaServerCookie criteria)
        {
            LoadProperty(RidProperty, criteria.Rid);
            LoadProperty(ObjIdProperty, criteria.ObjId);
            LoadProperty(ObjId2Property, criteria.ObjId2);
            LoadProperty(XMLStrProperty, criteria.XmlStr);
            Repository = criteria.Repository;

            BusinessRules.CheckRules();
            if (!criteria.IsNew)
            {
                MarkOld();
                MarkDirty();
            }
        }

        /// <summary>
        /// Loads a <see cref="ServerCookieEntity"/> object from the database, based on given criteria.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaServerCookie criteria)
        {
            var cookie = criteria.Repository.Get(criteria.Rid, criteria.ObjId, criteria.ObjId2);
            if (cookie == null) return;

            LoadProperty(RidProperty, cookie.Rid);
            LoadProperty(ObjIdProperty, cookie.ObjId);
            LoadProperty(ObjId2Property, cookie.ObjId2);
            LoadProperty(XMLStrProperty, cookie.XMLStr);
            LoadProperty(UpdatedOnProperty, (SmartDate)cookie.UpdatedOn);

            if(! string.IsNullOrEmpty(cookie.XMLStr))
            {
                try { _cookieXml = System.Xml.Linq.XElement.Parse(cookie.XMLStr); }
                catch { _cookieXml = null; }
            }
        }

        /// <summary>
        /// Inserts a new <see cref="ServerCookieEntity"/> object in the database.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            Repository = Repository ?? new ServerCookieRepository();
            var updatedOn = Repository.Insert(Rid, ObjId, ObjId2, XMLStr);
            LoadProperty(UpdatedOnProperty, (SmartDate)updatedOn);
        }

        /// <summary>
        /// Updates in the database all changes made to the <see cref="ServerCookieEntity"/> object.
        /// </summary>
        protected override void DataPortal_Update()
        {
            Repository = Repository ?? new ServerCookieRepository();
            var updatedOn = Repository.Update(Rid, ObjId, ObjId2, XMLStr);
            LoadProperty(UpdatedOnProperty, (SmartDate)updatedOn);
        }

        protected override void DataPortal_DeleteSelf()
        {
            Repository = Repository ?? new ServerCookieRepository();
            DataPortal_Delete(new CriteriaServerCookie(Rid, ObjId, ObjId2, Repository));
        }

        /// <summary>
        /// Deletes the <see cref="ServerCookieEntity"/> object from database.
        /// </summary>
        /// <param name="criteria">The delete criteria.</param>
        private void DataPortal_Delete(CriteriaServerCookie criteria)
        {
            Repository = Repository ?? new ServerCookieRepository();
            Repository.Delete(criteria.Rid, criteria.ObjId, criteria.ObjId2);
        }

        #endregion

        #region CriteriaServerCookie
        /// <summary>
        /// This class is used as a parameter for the data portal operations in <see cref="ServerCookieEntity"/> object.
        /// </summary>
        [Serializable]
        protected internal class CriteriaServerCookie : CPCriteriaBase<CriteriaServerCookie>
        {
            public static readonly PropertyInfo<Guid> RidProperty = RegisterProperty<Guid>(c => c.Rid);
            internal Guid Rid
            {
                get { return ReadProperty(RidProperty); }
                set { LoadProperty(RidProperty, value); }
            }

            public static readonly PropertyInfo<string> ObjIdProperty = RegisterProperty<string>(c => c.ObjId);
            internal string ObjId
            {
                get { return ReadProperty(ObjIdProperty); }
                set { LoadProperty(ObjIdProperty, value); }
            }

            public static readonly PropertyInfo<string> ObjId2Property = RegisterProperty<string>(c => c.ObjId2);
            internal string ObjId2
            {
                get { return ReadProperty(ObjId2Property); }
                set { LoadProperty(ObjId2Property, value); }
            }

            public static readonly PropertyInfo<string> XmlStrProperty = RegisterProperty<string>(c => c.XmlStr);
            internal string XmlStr
            {
                get { return ReadProperty(XmlStrProperty); }
                set { LoadProperty(XmlStrProperty, value); }
            }

            public static readonly PropertyInfo<bool> IsNewProperty = RegisterProperty<bool>(c => c.IsNew);
            internal bool IsNew
            {
                get { return ReadProperty(IsNewProperty); }
                set { LoadProperty(IsNewProperty, value); }
            }

            public static readonly PropertyInfo<IServerCookieRepository> RepositoryProperty = RegisterProperty<IServerCookieRepository>(c => c.Repository);
            internal IServerCookieRepository Repository
            {
                get { return ReadProperty(RepositoryProperty); }
                private set { LoadProperty(RepositoryProperty, value); }
            }

            internal CriteriaServerCookie(IServerCookieRepository repository)
            {
                Repository = repository ?? new ServerCookieRepository();
            }

            internal CriteriaServerCookie(Guid rid, string objId, string objId2, IServerCookieRepository repository)
                : this(rid, objId, objId2, string.Empty, false, repository)
            {
            }

            internal CriteriaServerCookie(Guid rid, string objId, string objId2, string xmlStr, bool isNew, IServerCookieRepository repository)
            {
                Rid = rid;
                ObjId = objId;
                ObjId2 = objId2;
                XmlStr = xmlStr;
                IsNew = isNew;

                Repository = repository ?? new ServerCookieRepository();
            }
        }
        #endregion
    }
}
