/*
 * Loads the additional field values of one additional-entity record for display, keyed by field
 * caption. The public factory packs five arguments into a Csla criteria object, and the data
 * portal passes it to DataPortal_Fetch. The LoadForSubTable flag chooses between two stored
 * procedures that take the same parameters. Language, company profile, debug flag and logged-in
 * user come from Csla's GlobalContext rather than from the caller. Each row becomes a
 * UIFieldResult carrying the value in string, numeric and date form, plus format and access bytes.
 */
using System;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using System.Data.Common;
using System.Web;
using System.Runtime.Serialization.Formatters.Binary;

using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

using Albezo.CommonServices;
using CoreBO = Albezo.CommonServices.BO;
using Enums = Albezo.CommonServices.Enumerations;


namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Each key is a field caption, and each value holds that field's value in its several forms.
    /// </summary>
    [Serializable]
    public class UIAdditionalFieldValuesNameValueList : CommonServices.BO.CPNameValueListBase<string, UIAdditionalFieldValuesNameValueList.UIFieldResult>
    {
        #region " Criteria "

        /// <summary>
        /// Each property is registered with Csla so the criteria serializes through the data portal
        /// with the rest of the call.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetUIAdditionalFieldValues : CoreBO.CPCriteriaBase<CriteriaGetUIAdditionalFieldValues>
        {
            public static readonly PropertyInfo<string> EntityProperty = RegisterProperty<string>(c => c.Entity);
            internal string Entity
            {
                get { return ReadProperty<string>(EntityProperty); }
                set { LoadProperty<string>(EntityProperty, value); }
            }
            public static readonly PropertyInfo<string> AdditionalEntityProperty = RegisterProperty<string>(c => c.AdditionalEntity);
            internal string AdditionalEntity
            {
                get { return ReadProperty<string>(AdditionalEntityProperty); }
                set { LoadProperty<string>(AdditionalEntityProperty, value); }
            }
            public static readonly PropertyInfo<Guid> AdditionalEntityIdProperty = RegisterProperty<Guid>(c => c.AdditionalEntityId);
            internal Guid AdditionalEntityId
            {
                get { return ReadProperty<Guid>(AdditionalEntityIdProperty); }
                set { LoadProperty<Guid>(AdditionalEntityIdProperty, value); }
            }
            public static readonly PropertyInfo<string> RequestTypeProperty = RegisterProperty<string>(c => c.RequestType);
            internal string RequestType
            {
                get { return ReadProperty<string>(RequestTypeProperty); }
                set { LoadProperty<string>(RequestTypeProperty, value); }
            }
            public static readonly PropertyInfo<bool> LoadForSubTableProperty = RegisterProperty<bool>(c => c.LoadForSubTable);
            /// <summary>
            /// Only changes which stored procedure the fetch calls; the parameters sent are the
            /// same either way.
            /// </summary>
            internal bool LoadForSubTable
            {
                get { return ReadProperty<bool>(LoadForSubTableProperty); }
                set { LoadProperty<bool>(LoadForSubTableProperty, value); }
            }


            internal CriteriaGetUIAdditionalFieldValues() { /* required by MobileFormatter */ }

            internal CriteriaGetUIAdditionalFieldValues(string entity, string additionalEntity, Guid additionalEntityId, string requestType, bool loadForSubTable)
            {
                Entity = entity;
                AdditionalEntity = additionalEntity;
                AdditionalEntityId = additionalEntityId;
                RequestType = requestType;
                LoadForSubTable = loadForSubTable;
            }
        }

        #endregion " Criteria "

        /// <summary>
        /// Not cached, so each call runs a stored procedure; the result also depends on
        /// GlobalContext values read during the fetch.
        /// </summary>
        public static UIAdditionalFieldValuesNameValueList GetUIAdditionalFieldValues(string entity, string additionalEntity, Guid additionalEntityId, string requestType, bool loadForSubTable)
        {
            return Csla.DataPortal.Fetch<UIAdditionalFieldValuesNameValueList>(new CriteriaGetUIAdditionalFieldValues(entity, additionalEntity, additionalEntityId, requestType, loadForSubTable));
        }

        #region " Data Access "

        /// <summary>
        /// Both procedures receive the same eight parameters, so a procedure added or changed for
        /// one branch must keep that signature.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetUIAdditionalFieldValues criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();
            DbCommand obj;

            // A true flag selects the sub-table variant; false selects the main one.
            if (criteria.LoadForSubTable)
            {
                obj = CPUtilities.GetStoredProcCommand(db, "UIGetAdditionalFieldsValuesSubTbl");
            }
            else
            {
                obj = CPUtilities.GetStoredProcCommand(db, "UIGetAdditionalFieldsValues");
            }
            db.AddInParameter(obj, "@Entity", DbType.String, criteria.Entity);
            db.AddInParameter(obj, "@AdditionalEntity", DbType.String, criteria.AdditionalEntity);
            db.AddInParameter(obj, "@AdditionalEntityId", DbType.Guid, criteria.AdditionalEntityId);
            db.AddInParameter(obj, "@RequestType", DbType.String, criteria.RequestType);
            // Every GlobalContext entry used below must be present, because calling ToString on a
            // missing entry throws before the procedure is called.
            db.AddInParameter(obj, "@Lang", DbType.String, Csla.ApplicationContext.GlobalContext["Language"].ToString());
            // Compared without regard to case: "itd" gives 1, and any other profile gives 0.
            db.AddInParameter(obj, "@ITD", DbType.Byte, (Csla.ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper() == "ITD" ? 1 : 0));
            // Only text equal to "TRUE" in any case gives 1, so values such as "1" or "yes" send
            // 0.
            db.AddInParameter(obj, "@GlobalDebug", DbType.Byte, (Csla.ApplicationContext.GlobalContext["GlobalDebug"].ToString().ToUpper() == "TRUE" ? 1 : 0));
            // Throws a FormatException if LoggedInUser does not parse as a Guid.
            db.AddInParameter(obj, "@LoggedInUserId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

            using (CommonServices.BO.Data.CPSafeDataReader dr = new CommonServices.BO.Data.CPSafeDataReader(db.ExecuteReader(obj)))
            {
                while (dr.Read())
                {
                    // Captions are used as keys, so two fields sharing a caption produce two pairs
                    // with the same key.
                    Add(new NameValuePair(dr.GetString("FieldCaption"), new UIFieldResult(
                          dr.GetString("FieldValue")
                        , dr.GetNullableDecimal("NumericValue")
                        , dr.GetSmartDate("DateValue", true)
                        , dr.GetByte("FieldFormat")
                        , dr.GetByte("UserHasAccess")
                    )));
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #endregion " Data Access "

        /// <summary>
        /// Carries every representation the procedure returns for one field; the caller is expected
        /// to pick the form to show by reading FieldFormat, while UserHasAccess is passed through
        /// as the raw byte from the procedure.
        /// </summary>
        [Serializable]
        public class UIFieldResult
        {
            public string StringFieldValue { get; set; }
            public Decimal? NumericFieldValue { get; set; }
            public SmartDate DateFieldValue { get; set; }
            public Byte FieldFormat { get; set; }
            public Byte UserHasAccess { get; set; }
            public UIFieldResult(string stringValue, Decimal? numericValue, SmartDate dateValue, Byte fieldFormat,  Byte userHasAccess)
            {
                StringFieldValue = stringValue;
                NumericFieldValue = numericValue;
                DateFieldValue = dateValue;
                FieldFormat = fieldFormat;
                UserHasAccess = userHasAccess;
            }
        }
    }
}
