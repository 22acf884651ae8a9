using System;
using Csla;
using Albezo.CommonServices.BO;

namespace Albezo.BusinessServices.Opportunity
{
    public partial class WrkFixedFeesEntity
    {
        /// <summary>
        /// Class containing a Guid OpportunityId property which represents a OpportunityId used to remove a Work Fixed Fee record
        /// </summary>
        [Serializable]
        protected internal class CriteriaDeleteWrkFixedFee : CPCriteriaBase<CriteriaDeleteWrkFixedFee>
        {
            #region Properties
            #region OpportunityId
            /// <summary>
            /// OpportunityId
            /// </summary>
            public static readonly PropertyInfo<System.Guid> OpportunityIdProperty = RegisterProperty<System.Guid>(c => c.OpportunityId);

            /// <summary>
            /// OpportunityId
            /// </summary>
            /// <value>The OpportunityId.</value>
            internal System.Guid OpportunityId
            {
                // Criteria values are read and written with ReadProperty and LoadProperty, so
                // setting them never runs rules or authorization checks.
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }
            #endregion

            #region WrkFixedFeeEntityId
            /// <summary>
            /// WrkFixedFeeEntityId
            /// </summary>
            public static readonly PropertyInfo<System.Guid> WrkFixedFeeEntityIdProperty = RegisterProperty<System.Guid>(c => c.WrkFixedFeeEntityId);

            /// <summary>
            /// WrkFixedFeeEntityId
            /// </summary>
            /// <value>The WrkFixedFeeEntityId.</value>
            internal System.Guid WrkFixedFeeEntityId
            {
                get { return ReadProperty(WrkFixedFeeEntityIdProperty); }
                set { LoadProperty(WrkFixedFeeEntityIdProperty, value); }
            }
            #endregion

            #region UserId
            /// <summary>
            /// UserResourceId
            /// </summary>
            public static readonly PropertyInfo<System.Guid> UserIdProperty = RegisterProperty<System.Guid>(c => c.UserId);

            /// <summary>
            /// UserResourceId
            /// </summary>
            /// <value>The UserResourceId.</value>
            internal System.Guid UserId
            {
                // UserId becomes UserResourceId on the entity, and the delete procedure passes it
                // on as @UserId.
                get { return ReadProperty(UserIdProperty); }
                set { LoadProperty(UserIdProperty, value); }
            }
            #endregion
            #endregion

            #region Constructors
            /// <summary>
            /// Constructor for being called by the DataProtal
            /// </summary>
            internal CriteriaDeleteWrkFixedFee() { }

            /// <summary>
            /// Constructor used by the DataPortal
            /// </summary>
            /// <param name="opportunityId">Guid.</param>
            /// <param name="fixedFeeEntityId">Guid.</param>
            /// <param name="userId">Guid.</param>
            internal CriteriaDeleteWrkFixedFee(Guid opportunityId, Guid fixedFeeEntityId, Guid userId)
            {
                // The three values identify the temporary row to remove: the opportunity, the fee
                // and the owning user.
                this.OpportunityId = opportunityId;
                this.WrkFixedFeeEntityId = fixedFeeEntityId;
                this.UserId = userId;
            }
            #endregion
        }

        /// <summary>
        /// Used to pass data from business logic layer, to the DataPortal's Create method.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateFixedFeeEntity : CPCriteriaBase<CriteriaCreateFixedFeeEntity>
        {

            #region properties

            #region OpportunityId
            /// <summary>
            /// OpportunityId
            /// </summary>
            public static readonly PropertyInfo<System.Guid> OpportunityIdProperty = RegisterProperty<System.Guid>(c => c.OpportunityId);

            /// <summary>
            /// OpportunityId
            /// </summary>
            /// <value>The OpportunityId.</value>
            internal System.Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }
            #endregion

            #region WrkFixedFeeEntityId
            /// <summary>
            /// WrkFixedFeeEntityId
            /// </summary>
            public static readonly PropertyInfo<System.Guid> WrkFixedFeeEntityIdProperty = RegisterProperty<System.Guid>(c => c.WrkFixedFeeEntityId);

            /// <summary>
            /// WrkFixedFeeEntityId
            /// </summary>
            /// <value>The WrkFixedFeeEntityId.</value>
            internal System.Guid WrkFixedFeeEntityId
            {
                get { return ReadProperty(WrkFixedFeeEntityIdProperty); }
                set { LoadProperty(WrkFixedFeeEntityIdProperty, value); }
            }
            #endregion
            #endregion

            #region Constructors
            /// <summary>
            /// Constructor for being called by the DataProtal
            /// </summary>
            internal CriteriaCreateFixedFeeEntity() { }

            /// <summary>
            /// Constructor used by the DataPortal
            /// </summary>
            /// <param name="opportunityId">Guid.</param>
            /// <param name="fixedFeeEntityId">Guid.</param>
            internal CriteriaCreateFixedFeeEntity(Guid opportunityId, Guid fixedFeeEntityId)
            {
                // WrkFixedFeeEntityId becomes the new entity's primary key.
                OpportunityId = opportunityId;
                WrkFixedFeeEntityId = fixedFeeEntityId;

            }
            #endregion
        }



		/// <summary>
        /// Used to pass data from the business logic layer, to the DataPortal's create method.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCopyFixedFee : CPCriteriaBase<CriteriaCopyFixedFee>
        {
            #region properties


            #region WrkFixedFeeEntityId
            /// <summary>
            /// WrkFixedFeeEntityId
            /// </summary>
            public static readonly PropertyInfo<Guid> WrkFixedFeeEntityIdProperty = RegisterProperty<Guid>(c => c.WrkFixedFeeEntityId);

            /// <summary>
            /// WrkFixedFeeEntityId
            /// </summary>
            /// <value>The WrkFixedFeeEntityId.</value>
            internal Guid WrkFixedFeeEntityId
            {
                // The id of the existing fee row that is being copied.
                get { return ReadProperty(WrkFixedFeeEntityIdProperty); }
                set { LoadProperty(WrkFixedFeeEntityIdProperty, value); }
            }
            #endregion

            #region OpportunityId
            /// <summary>
            /// OpportunityId
            /// </summary>
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);

            /// <summary>
            /// OpportunityId
            /// </summary>
            /// <value>The OpportunityId.</value>
            internal Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }
            #endregion
            #region NewWrkFixedFeeEntityId
            /// <summary>
            /// NewWrkFixedFeeEntityId
            /// </summary>
            public static readonly PropertyInfo<Guid> NewWrkFixedFeeEntityIdProperty = RegisterProperty<Guid>(c => c.NewWrkFixedFeeEntityId);

            /// <summary>
            /// NewWrkFixedFeeEntityId
            /// </summary>
            /// <value>The NewWrkFixedFeeEntityId.</value>
            internal Guid NewWrkFixedFeeEntityId
            {
                // The id given to the copy. The caller supplies it, so it can refer to the new row
                // right away.
                get { return ReadProperty(NewWrkFixedFeeEntityIdProperty); }
                set { LoadProperty(NewWrkFixedFeeEntityIdProperty, value); }
            }
            #endregion

            #region UpdatedBy
            /// <summary>
            /// UpdatedBy
            /// </summary>
            public static readonly PropertyInfo<Guid> UpdatedByProperty = RegisterProperty<Guid>(c => c.UpdatedBy);

            /// <summary>
            /// UpdatedBy
            /// </summary>
            /// <value>The ResourceId to which the working copy is associated.</value>
            internal Guid UpdatedBy
            {
                get { return ReadProperty(UpdatedByProperty); }
                set { LoadProperty(UpdatedByProperty, value); }
            }
            #endregion

            #region FPBillingOfficeId
            /// <summary>
            /// FPBillingOfficeId
            /// </summary>
            public static readonly PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);

            /// <summary>
            /// FPBillingOfficeId
            /// </summary>
            /// <value>The Billing Office Id of the opportunity.</value>
            internal Guid FPBillingOfficeId
            {
                // Guid.Empty here means no billing office, and the fiscal period copy is skipped.
                get { return ReadProperty(FPBillingOfficeIdProperty); }
                set { LoadProperty(FPBillingOfficeIdProperty, value); }
            }
            #endregion

            #region iRowNum
            /// <summary>
            /// iRowNum
            /// </summary>
            public static readonly PropertyInfo<int> iRowNumProperty = RegisterProperty<int>(c => c.iRowNum);

            /// <summary>
            /// iRowNum
            /// </summary>
            /// <value>The iRowNum of the fixed fee entry.</value>
            internal int iRowNum
            {
                // The position the copy takes. Rows at or after it on the same opportunity and
                // user move down by one.
                get { return ReadProperty(iRowNumProperty); }
                set { LoadProperty(iRowNumProperty, value); }
            }
            #endregion

            #region CopyAssociation
            /// <summary>
            /// CopyAssociation is used for the "Copy Fixed Fee" feature
            /// </summary>
            public static readonly PropertyInfo<bool> CopyAssociationProperty = RegisterProperty<bool>(c => c.CopyAssociation);

            /// <summary>
            /// is used for the "Copy Fixed Fee" feature
            /// </summary>
            /// <value>The CopyAssociation.</value>
            internal bool CopyAssociation
            {
                // When true, the source fee's associations are copied to the new id in the same
                // transaction.
                get { return ReadProperty(CopyAssociationProperty); }
                set { LoadProperty(CopyAssociationProperty, value); }
            }
            #endregion
            #endregion

            #region constructors
            /// <summary>
            /// Constructor for being called by the DataProtal
            /// </summary>
            internal CriteriaCopyFixedFee() { }
            /// <summary>
            /// Constructor used by the Persistence Layer
            /// </summary>
            /// <param name="opportunityId">The opportunityId.</param>
            /// <param name="ffEntityId">The ffEntityId.</param>
            /// <param name="updatedBy">The id of the ResourceId to which the working copy is associated.</param>       
            /// <param name="newFFEntityId">The Guid of the New WrkFixedFeeEntity.</param>
            /// <param name="irowNum">The Work entry row number.</param>
            /// <param name="fpBillingOfficeId">The Billing Office Id of the opportunity.</param>
            /// <param name="copyAssociation"></param>
            internal CriteriaCopyFixedFee(Guid opportunityId, Guid ffEntityId, Guid updatedBy, Guid newFFEntityId, int irowNum, Guid fpBillingOfficeId, bool copyAssociation)
            {
                // Parameter names differ from the property names: ffEntityId is the source,
                // newFFEntityId is the target, and irowNum is the insert position.
                OpportunityId = opportunityId;
                WrkFixedFeeEntityId = ffEntityId;
                UpdatedBy = updatedBy;
                NewWrkFixedFeeEntityId = newFFEntityId;
                this.iRowNum = irowNum;
                FPBillingOfficeId = fpBillingOfficeId;
                CopyAssociation = copyAssociation;
            }
            #endregion
        }
    }

    
}
