/*
 * Represents one row of an opportunity's status history: the status it moved to, the probability,
 * when the change happened and who made it. An object is created in one of two ways. Child_Create
 * gives it a fresh id and takes the customer and opportunity ids from a parent opportunity or from
 * CriteriaCreateHistory. GetItem and Child_Fetch instead read the columns of the current reader
 * row. When the owning list saves, Child_Insert writes a new object with a plain INSERT inside the
 * caller's transaction, stamping the logged-in user and the server time. Child_Update and
 * Child_DeleteSelf have empty bodies, so this class never writes changes to a saved row or removes
 * it.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Csla;
using Csla.Data;
using FluentValidation;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Enumerations;

namespace Albezo.BusinessServices.Opportunity
{
    #region Business Object

    [Serializable]
    public class StatusHistoryEntity : CPBusinessBase<StatusHistoryEntity>
    {

        #region Factory Methods
        /// <summary>
        /// Parameterless constructor.  Keeps solution FxCop clean.
        /// </summary>
        public StatusHistoryEntity()
        {
            // With IEditableObject support off, data-binding BeginEdit and CancelEdit calls do not
            // take or restore CSLA undo snapshots on this object.
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Creates a StatusHistoryEntity from a CPSafeDataReader.
        /// </summary>
        /// <param name="reader">open CPSafeDataReader.</param>
        /// <returns>StatusHistoryEntity</returns>
        internal static StatusHistoryEntity GetItem(CPSafeDataReader reader)
        {
            // FetchChild runs Child_Fetch on the current row only; the caller advances the reader
            // between items.
            return DataPortal.FetchChild<StatusHistoryEntity>(reader);
        }
        #endregion

        /// <summary>
        /// Has no body. It is called on every create and fetch path, so any child list set up here
        /// would exist on each of them.
        /// </summary>
        protected void InitializeLists()
        {
            // initialize all lists here
        }


        #region Data Access - Child

        /// <summary>
        /// Creates a StatusHistoryEntity (child portion).
        /// </summary>
        protected void Child_Create(SingleCriteria<StatusHistoryEntity, object> criteria)
        {
            // Identity fields are initialised before any property is loaded, so the later
            // LoadProperty calls overwrite them rather than the reverse.
            InitializeIdentityFields();
            InitializeLists();
            // The primary key is generated in memory with Guid.NewGuid, so the INSERT needs no id
            // back from the database.
            LoadProperty(OpportunityStatusHistoryIdProperty, Guid.NewGuid());
            // The criteria value is typed as object. Anything that is not an OpportunityEntity,
            // null included, leaves CustomerId and OpportunityId at Guid.Empty.
            OpportunityEntity oppMe = criteria.Value as OpportunityEntity;
            if (oppMe != null)
            {
                LoadProperty(CustomerIdProperty, oppMe.CustomerId.Id);
                LoadProperty(OpportunityIdProperty, oppMe.OpportunityId);
            }
            // Rules are checked explicitly because LoadProperty does not trigger them, so broken
            // rules are known on the new object at once.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Used when the caller has the two ids but no OpportunityEntity parent; the id is still
        /// generated here.
        /// </summary>
        protected void Child_Create(CriteriaCreateHistory criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            LoadProperty(OpportunityStatusHistoryIdProperty, Guid.NewGuid());
            LoadProperty(CustomerIdProperty, criteria.CustomerId);
            LoadProperty(OpportunityIdProperty, criteria.OpportunityId);
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Load with existing data (child portion).
        /// </summary>
        /// <param name="reader">Data reader.</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();
            // Fetch only loads values; the rules check that follows runs against the loaded data.
            Fetch(reader);
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Loads a StatusHistoryEntity object from the database.
        /// </summary>
        /// <param name="reader">The CPSafeDataReader to use.</param>
        protected void Fetch(CPSafeDataReader reader)
        {
            //set the IDs
            LoadProperty(CustomerIdProperty, reader.GetGuid("CustomerId"));
            LoadProperty(OpportunityIdProperty, reader.GetGuid("OpportunityId"));
            LoadProperty(OpportunityStatusHistoryIdProperty, reader.GetGuid("OpportunityStatusHistoryId"));
            // Status pairs the Guid in the Status column with the StatusDescription column as its
            // text, so the reader must supply both names.
            LoadProperty(StatusProperty, reader.GetNullableIdentityField("Status", "StatusDescription"));
            // A NULL Probability column loads as null, not zero.
            LoadProperty(ProbabilityProperty, reader.GetNullableDecimal("Probability"));
            LoadProperty(ChangeDateProperty, reader.GetSmartDate("ChangeDate"));
            // ChangedBy combines the ChangedBy id with the Name and AlternateName columns, which
            // the list's query supplies by joining Resources.
            LoadProperty(ChangedByProperty, reader.GetNullableIdentityField("ChangedBy", "Name", "AlternateName"));
        }

        /// <summary>
        /// Insert.
        /// </summary>
        protected void Child_Insert(DbTransaction tx)
        {
            // Whatever ChangedBy held is replaced with the LoggedInUser entry of the global
            // context. A missing entry makes ToString throw NullReferenceException, and text that
            // is not a Guid makes the constructor throw FormatException.
            LoadProperty(ChangedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            var db = CPUtilities.CreateDatabase();
            var cmdBuilder = new StringBuilder();
            cmdBuilder.Append("INSERT INTO OpportunityStatusHistory (");
            cmdBuilder.Append("    CustomerId, ");
            cmdBuilder.Append("    OpportunityId, ");
            cmdBuilder.Append("    OpportunityStatusHistoryId, ");
            cmdBuilder.Append("    Status, ");
            cmdBuilder.Append("    Probability, ");
            cmdBuilder.Append("    ChangeDate, ");
            cmdBuilder.Append("    ChangedBy   ");
            cmdBuilder.Append(") ");
            cmdBuilder.Append("    VALUES (");
            cmdBuilder.Append("        @CustomerId, ");
            cmdBuilder.Append("        @OpportunityId, ");
            cmdBuilder.Append("        @OpportunityStatusHistoryId, ");
            cmdBuilder.Append("        @Status, ");
            cmdBuilder.Append("        @Probability, ");
            // The stored ChangeDate comes from the database server clock through GETDATE(). This
            // method leaves the ChangeDate property as it was.
            cmdBuilder.Append("        GETDATE(), ");
            cmdBuilder.Append("        @ChangedBy ");
            cmdBuilder.Append(")");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, cmdBuilder.ToString()))
            {
                // Binding the command to tx's connection and to tx runs the insert inside the
                // list's transaction, so a rollback there removes this row too.
                command.Connection = tx.Connection;
                command.Transaction = tx;


                db.AddInParameter(command, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty));
                db.AddInParameter(command, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
                db.AddInParameter(command, "@OpportunityStatusHistoryId", DbType.Guid, ReadProperty(OpportunityStatusHistoryIdProperty));
                // Only the status id is stored; the description is read back later through the
                // OpportunityStatus join.
                db.AddInParameter(command, "@Status", DbType.Guid, ReadProperty(StatusProperty).Id);
                // A null Probability is sent as DBNull, so the column is stored as NULL rather
                // than zero.
                if(ReadProperty(ProbabilityProperty).HasValue)
                    db.AddInParameter(command, "@Probability", DbType.Decimal, ReadProperty(ProbabilityProperty).Value);
                else
                    db.AddInParameter(command, "@Probability", DbType.Decimal, System.DBNull.Value);
                db.AddInParameter(command, "@ChangedBy", DbType.Guid, ReadProperty(ChangedByProperty).Id);
                command.ExecuteNonQuery();
            }
            // Passes tx on to any child objects kept in managed fields. InitializeLists sets up
            // none, so this call has nothing to save unless children are added.
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Update.
        /// </summary>
        protected void Child_Update(DbTransaction tx)
        {
        }

        /// <summary>
        /// Self Deletion.
        /// </summary>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
        }
        #endregion

        #region Properties

        /// <summary>
        /// CustomerId.
        /// </summary>
        /// <returns></returns>
        public Guid CustomerId
        {
            // Public setters go through SetProperty, which checks authorization, runs rules and
            // marks the object dirty. The data methods use LoadProperty instead, which does none
            // of these.
            get
            {
                return GetProperty(CustomerIdProperty);
            }
            set
            {
                SetProperty(CustomerIdProperty, value);
            }
        }

        /// <summary>
        /// OpportunityId.
        /// </summary>
        /// <returns></returns>
        public Guid OpportunityId
        {
            get
            {
                return GetProperty(OpportunityIdProperty);
            }
            set
            {
                SetProperty(OpportunityIdProperty, value);
            }
        }

        /// <summary>
        /// OpportunityStatusHistoryId.
        /// </summary>
        /// <returns></returns>
        public Guid OpportunityStatusHistoryId
        {
            get
            {
                return GetProperty(OpportunityStatusHistoryIdProperty);
            }
            set
            {
                SetProperty(OpportunityStatusHistoryIdProperty, value);
            }
        }


        /// <summary>
        /// Status.
        /// </summary>
        /// <returns></returns>
        public IdentityField<Guid?> Status
        {
            // Status holds a nullable Guid id together with its display text, and the INSERT
            // writes only the id.
            get
            {
                return GetProperty(StatusProperty);
            }
            set
            {
                SetProperty(StatusProperty, value);
            }
        }

        /// <summary>
        /// Probability.
        /// </summary>
        /// <returns></returns>
        public Decimal? Probability
        {
            get
            {
                return GetProperty(ProbabilityProperty);
            }
            set
            {
                SetProperty(ProbabilityProperty, value);
            }
        }

        /// <summary>
        /// ChangeDate.
        /// </summary>
        /// <returns></returns>
        public SmartDate ChangeDate
        {
            get
            {
                return GetProperty(ChangeDateProperty);
            }
            set
            {
                SetProperty(ChangeDateProperty, value);
            }
        }

        /// <summary>
        /// ChangedBy.
        /// </summary>
        /// <returns></returns>
        public IdentityField<Guid?> ChangedBy
        {
            get
            {
                return GetProperty(ChangedByProperty);
            }
            set
            {
                SetProperty(ChangedByProperty, value);
            }
        }

        #endregion

        #region Factory Methods
        /// <summary>
        ///Factory Method
        /// </summary>
        public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
        /// <summary>
        ///Factory Method
        /// </summary>
        public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
        /// <summary>
        ///Factory Method
        /// </summary>
        public static readonly PropertyInfo<Guid> OpportunityStatusHistoryIdProperty = RegisterProperty<Guid>(c => c.OpportunityStatusHistoryId);

        /// <summary>
        ///Factory Method
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> StatusProperty = RegisterProperty<IdentityField<Guid?>>(c => c.Status);

        /// <summary>
        ///Factory Method
        /// </summary>
        public static readonly PropertyInfo<decimal?> ProbabilityProperty = RegisterProperty<decimal?>(c => c.Probability);

        /// <summary>
        ///Factory Method
        /// </summary>
        public static readonly PropertyInfo<SmartDate> ChangeDateProperty = RegisterProperty<SmartDate>(c => c.ChangeDate);

        /// <summary>
        ///Factory Method
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> ChangedByProperty = RegisterProperty<IdentityField<Guid?>>(c => c.ChangedBy);
        #endregion

        #region Criteria

        /// <summary>
        /// Criteria for Child_Create(CriteriaCreateHistory). It carries only the customer and
        /// opportunity ids across the data portal.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateHistory : CPCriteriaBase<CriteriaCreateHistory>
        {
            internal CriteriaCreateHistory() { }

            internal CriteriaCreateHistory(Guid customerId, Guid opportunityId)
            {
                // The constructor assigns through the property setters, which use LoadProperty, so
                // building the criteria runs no rules.
                this.CustomerId = customerId;
                this.OpportunityId = opportunityId;
            }


            #region Properties

            /// <summary>
            /// CustomerId.
            /// </summary>
            internal Guid CustomerId
            {
                get
                {
                    // Inside this nested class, CustomerIdProperty and OpportunityIdProperty
                    // resolve to the class's own registrations, not to the entity's fields with
                    // the same names.
                    return ReadProperty(CustomerIdProperty);
                }
                set
                {
                    LoadProperty(CustomerIdProperty, value);
                }
            }

            /// <summary>
            /// OpportunityId.
            /// </summary>
            internal Guid OpportunityId
            {
                get
                {
                    return ReadProperty(OpportunityIdProperty);
                }
                set
                {
                    LoadProperty(OpportunityIdProperty, value);
                }
            }
            #endregion

            #region Factory Methods

            /// <summary>
            /// Factory Method
            /// </summary>
            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            /// <summary>
            /// Factory Method
            /// </summary>
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            #endregion


        }

        #endregion

    }
    #endregion
}
