/*
 * Loads the workgroups that the GetUserSetupWorkgroups stored procedure returns for a resource, a
 * user, a further id and a level, as a read-only list keyed by workgroup id. GetList packs its
 * five arguments into CriteriaAccess and hands it to the CSLA data portal, which calls
 * DataPortal_Fetch. That method binds the criteria to the procedure and turns each returned row
 * into a Result that holds two names and three flags. The filter text is passed to the procedure
 * only when one is given.
 */
using System;
using System.Data;
using System.Data.Common;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class WorkgroupAccessNameValueList : CPNameValueListBase<Guid, WorkgroupAccessNameValueList.Result>
    {
        #region Business Methods

        public static WorkgroupAccessNameValueList GetList(string SearchString, string Level, Guid ResourceId,
            Guid UserId, Guid Id)
        {
            return DataPortal.Fetch<WorkgroupAccessNameValueList>(new CriteriaAccess(SearchString, Level, ResourceId,
                UserId, Id));
        }
        #endregion // Business Methods

        #region Factory Methods

        /// <summary>
        /// Unlocks the list and mutes change events while rows are added. Once the reader is done,
        /// it locks the list again and restores events, so callers get a list they cannot change.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaAccess criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand dc = CPUtilities.GetStoredProcCommand(db, "GetUserSetupWorkgroups"))
            {
                db.AddInParameter(dc, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(dc, "@UserId", DbType.Guid, criteria.UserId);
                db.AddInParameter(dc, "@Id", DbType.Guid, criteria.Id);
                db.AddInParameter(dc, "@Level", DbType.String, criteria.Level);

                // A null or empty filter adds no @Filter parameter at all, so the procedure sees
                // that parameter as not supplied rather than as empty text.
                if (!string.IsNullOrEmpty(criteria.InputString))
                {
                    db.AddInParameter(dc, "@Filter", DbType.String, criteria.InputString);
                }

                using (var dr = new CPSafeDataReader(db.ExecuteReader(dc)))
                {
                    while (dr.Read())
                    {
                        // WorkgroupId is read twice, once for the key and once for the Result. The
                        // flags go through Convert.ToBoolean, which accepts a bit, a number
                        // (nonzero is true) or the text True/False.
                        Add(new NameValuePair(dr.GetGuid("WorkgroupId"), new Result(dr.GetGuid("WorkgroupId"), dr.GetString("Name"), dr.GetString("AlternateName"), Convert.ToBoolean(dr.GetValue("Enabled")), Convert.ToBoolean(dr.GetValue("Checked")), Convert.ToBoolean(dr.GetValue("HasSubWG")))));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #region Private Fields

        /// <summary>
        /// Carries GetList's five arguments through the data portal to DataPortal_Fetch.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaAccess : CPCriteriaBase<CriteriaAccess>
        {
            #region Properties

            public static readonly PropertyInfo<string> InputStringProperty = RegisterProperty<string>(c => c.InputString);
            internal string InputString
            {
                get { return ReadProperty(InputStringProperty); }
                set { LoadProperty(InputStringProperty, value); }
            }
            public static readonly PropertyInfo<string> LevelProperty = RegisterProperty<string>(c => c.Level);
            internal string Level
            {
                get { return ReadProperty(LevelProperty); }
                set { LoadProperty(LevelProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get
                {
                    return ReadProperty(ResourceIdProperty);
                }
                set
                {
                    LoadProperty(ResourceIdProperty, value);
                }
            }

            public static readonly PropertyInfo<Guid> UserIdProperty = RegisterProperty<Guid>(c => c.UserId);
            internal Guid UserId
            {
                get
                {
                    return ReadProperty(UserIdProperty);
                }
                set
                {
                    LoadProperty(UserIdProperty, value);
                }
            }

            public static readonly PropertyInfo<Guid> IdProperty = RegisterProperty<Guid>(c => c.Id);
            internal Guid Id
            {
                get
                {
                    return ReadProperty(IdProperty);
                }
                set
                {
                    LoadProperty(IdProperty, value);
                }
            }

            #endregion //End of Properties
            #region Initialize

            /// <summary>
            /// Creates criteria whose fields stay at their defaults until they are set.
            /// </summary>
            internal CriteriaAccess() { }

            /// <summary>
            /// Parameter order does not match property order: name fills InputString and sLevel
            /// fills Level, while the GUIDs keep their positions.
            /// </summary>
            internal CriteriaAccess(string name, string sLevel, Guid resId, Guid userId, Guid id)
            {
                InputString = name;
                ResourceId = resId;
                UserId = userId;
                Id = id;
                Level = sLevel;
            }

            #endregion //End of Initialize
        }

        #endregion //End of Factory Methods

        /// <summary>
        /// Read-only value for each workgroup. Its private setters are filled only by the
        /// six-argument constructor, which mirrors the procedure's columns, with the AlternateName
        /// column stored as AltName.
        /// </summary>
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Properties

            public static readonly PropertyInfo<Guid> WorkgroupIdProperty = RegisterProperty<Guid>(c => c.WorkgroupId);
            public Guid WorkgroupId
            {
                get { return GetProperty(WorkgroupIdProperty); }
                private set { LoadProperty(WorkgroupIdProperty, value); }
            }

            public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
            public string Name
            {
                get { return GetProperty(NameProperty); }
                private set { LoadProperty(NameProperty, value); }
            }

            public static readonly PropertyInfo<string> AltNameProperty = RegisterProperty<string>(c => c.AltName);
            public string AltName
            {
                get { return GetProperty(AltNameProperty); }
                private set { LoadProperty(AltNameProperty, value); }
            }

            /// <summary>
            /// Enabled, Checked and HasSubWG come straight from the procedure columns of the same
            /// names; this class attaches no rule to them.
            /// </summary>
            public static readonly PropertyInfo<bool> EnabledProperty = RegisterProperty<bool>(c => c.Enabled);
            public bool Enabled
            {
                get { return GetProperty(EnabledProperty); }
                private set { LoadProperty(EnabledProperty, value); }
            }

            public static readonly PropertyInfo<bool> CheckedProperty = RegisterProperty<bool>(c => c.Checked);
            public bool Checked
            {
                get { return GetProperty(CheckedProperty); }
                private set { LoadProperty(CheckedProperty, value); }
            }

            public static readonly PropertyInfo<bool> HasSubWGProperty = RegisterProperty<bool>(c => c.HasSubWG);
            public bool HasSubWG
            {
                get { return GetProperty(HasSubWGProperty); }
                private set { LoadProperty(HasSubWGProperty, value); }
            }
            #endregion // Properties

            #region Initialize

            public Result() { }

            /// <summary>
            /// Values are stored as given, in the order the fetch reads the columns.
            /// </summary>
            public Result(Guid WorkgroupId, string name, string altName, bool enabled, bool check, bool hasSubWG)
            {
                this.WorkgroupId = WorkgroupId;
                Name = name;
                AltName = altName;
                Enabled = enabled;
                Checked = check;
                HasSubWG = hasSubWG;
            }

            #endregion
        }

        #endregion
    }
}
