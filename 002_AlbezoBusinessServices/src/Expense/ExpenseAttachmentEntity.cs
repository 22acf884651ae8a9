/*
 * Wraps one expense attachment as a CSLA business object whose public properties only have
 * getters, so values enter only through LoadProperty. Instances arise three ways. CreateFrom
 * copies a DTO in memory. Create, Get and Delete go through DataPortal to the matching DataPortal_
 * method, which uses the supplied repository or a new ExpenseAttachmentRepository when none is
 * given. GetItem maps the current row of a data reader in Child_Fetch. CreateFrom, and successful
 * create and fetch calls, all finish in PopulateFromDto, while the reader path maps columns
 * itself.
 */
using System;
using System.Collections.Generic;
using Albezo.BusinessServices.Repositories.Expenses;
using Albezo.BusinessServices.WebEntities.Expenses;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Csla;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Expense
{
    /// <summary>
    /// Expense Attachment business entity.
    /// </summary>
    [Serializable]
    public class ExpenseAttachmentEntity : CPBusinessBase<ExpenseAttachmentEntity>
    {
        #region Constructors

        public ExpenseAttachmentEntity() { }
        #endregion

        #region Properties

        /// <summary>
        /// Every property in this region is read through ReadProperty with no setter, so its value
        /// changes only through LoadProperty in Child_Fetch or PopulateFromDto.
        /// </summary>
        public static readonly PropertyInfo<Guid> ExpenseAttachmentIdProperty = RegisterProperty(p => p.ExpenseAttachmentId);
        public Guid ExpenseAttachmentId
        {
            get { return ReadProperty(ExpenseAttachmentIdProperty); }
        }

        /// <summary>
        /// Holds the file bytes; only PopulateFromDto loads this, so entities built from a reader
        /// row leave it unset.
        /// </summary>
        public static readonly PropertyInfo<byte[]> AttachmentProperty = RegisterProperty<byte[]>(c => c.Attachment);
        public byte[] Attachment
        {
            get { return ReadProperty(AttachmentProperty); }
        }

        public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(c => c.Description);
        public string Description
        {
            get { return ReadProperty(DescriptionProperty); }
        }
        public static readonly PropertyInfo<string> FileNameProperty = RegisterProperty<string>(c => c.FileName);
        public string FileName
        {
            get { return ReadProperty(FileNameProperty); }
        }
        public static readonly PropertyInfo<string> FileExtensionProperty = RegisterProperty<string>(c => c.FileExtension);
        public string FileExtension
        {
            get { return ReadProperty(FileExtensionProperty); }
        }

        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty(p => p.CreatedOn);
        public SmartDate CreatedOn
        {
            get { return ReadProperty(CreatedOnProperty); }
        }

        /// <summary>
        /// CreatedBy carries a non-nullable id, while UpdatedBy uses Guid? so an attachment with no
        /// updater can still hold an identity field.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty(p => p.CreatedBy);
        public IdentityField<Guid> CreatedBy
        {
            get { return ReadProperty(CreatedByProperty); }
        }

        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty(p => p.UpdatedOn);
        public SmartDate UpdatedOn
        {
            get { return ReadProperty(UpdatedOnProperty); }
        }

        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty(p => p.UpdatedBy);
        public IdentityField<Guid?> UpdatedBy
        {
            get { return ReadProperty(UpdatedByProperty); }
        }

        public static readonly PropertyInfo<Guid> ExpenseIdProperty = RegisterProperty(p => p.ExpenseId);
        public Guid ExpenseId
        {
            get { return ReadProperty(ExpenseIdProperty); }
        }

        /// <summary>
        /// Loaded only by PopulateFromDto; Child_Fetch reads no report column, so reader-built
        /// entities keep the default value.
        /// </summary>
        public static readonly PropertyInfo<Guid> ExpenseReportIdProperty = RegisterProperty(p => p.ExpenseReportId);
        public Guid ExpenseReportId
        {
            get { return ReadProperty(ExpenseReportIdProperty); }
        }

        public static readonly PropertyInfo<string> EntityTypeProperty = RegisterProperty<string>(c => c.EntityType);
        public string EntityType
        {
            get { return ReadProperty(EntityTypeProperty); }
        }

        /// <summary>
        /// Copied as-is from the DTO's AssociatedExpenses; Child_Fetch does not set it.
        /// </summary>
        public static readonly PropertyInfo<IEnumerable<Guid>> AssociatedExpensesProperty = RegisterProperty(c => c.AssociatedExpenses);
        public IEnumerable<Guid> AssociatedExpenses
        {
            get { return ReadProperty(AssociatedExpensesProperty); }
        }


        #endregion

        #region Factory Methods

        /// <summary>
        /// Builds the entity purely in memory from the DTO, with no DataPortal or repository call;
        /// ExpenseAttachmentEntityList.RefreshFrom uses this for each DataRow.
        /// </summary>
        public static ExpenseAttachmentEntity CreateFrom(ExpenseAttachmentDTO args)
        {
            ExpenseAttachmentEntity expenseAttachment = new ExpenseAttachmentEntity();
            expenseAttachment.PopulateFromDto(args);
            return expenseAttachment;
        }

        /// <summary>
        /// Packs the DTO and optional repository into one criteria tuple so DataPortal can pass
        /// both to DataPortal_Create.
        /// </summary>
        public static ExpenseAttachmentEntity Create(ExpenseAttachmentDTO args, IExpenseAttachmentRepository repository = null)
        {
            return DataPortal.Create<ExpenseAttachmentEntity>(new SingleCriteria<ExpenseAttachmentEntity, Tuple<ExpenseAttachmentDTO, IExpenseAttachmentRepository>>(new Tuple<ExpenseAttachmentDTO, IExpenseAttachmentRepository>(args, repository)));
        }

        /// <summary>
        /// Runs DataPortal_Delete with the DTO as the filter; no entity is returned or loaded.
        /// </summary>
        public static void Delete(ExpenseAttachmentDTO args, IExpenseAttachmentRepository repository = null)
        {
            DataPortal.Delete<ExpenseAttachmentEntity>(new SingleCriteria<ExpenseAttachmentEntity, Tuple<ExpenseAttachmentDTOFilter, IExpenseAttachmentRepository>>(new Tuple<ExpenseAttachmentDTOFilter, IExpenseAttachmentRepository>(args, repository)));
        }

        /// <summary>
        /// Runs DataPortal_Fetch; when the repository returns null, the caller still gets an
        /// entity, just with default property values.
        /// </summary>
        public static ExpenseAttachmentEntity Get(ExpenseAttachmentDTO args, IExpenseAttachmentRepository repository = null)
        {
            return DataPortal.Fetch<ExpenseAttachmentEntity>(new SingleCriteria<ExpenseAttachmentEntity, Tuple<ExpenseAttachmentDTOFilter, IExpenseAttachmentRepository>>(new Tuple<ExpenseAttachmentDTOFilter, IExpenseAttachmentRepository>(args, repository)));
        }

        /// <summary>
        /// Hands the reader's current row to Child_Fetch; the caller must already have advanced the
        /// reader with Read.
        /// </summary>
        internal static ExpenseAttachmentEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ExpenseAttachmentEntity>(new object[] { reader });
        }
        #endregion

        #region Data Access

        protected void InitializeLists()
        {
        }


        /// <summary>
        /// Maps the current row by column name, including the name and alternate-name columns the
        /// list query aliases for creator and updater. Attachment, ExpenseReportId and
        /// AssociatedExpenses are not read here.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            LoadProperty(ExpenseAttachmentIdProperty, reader.GetGuid("ExpenseAttachmentId"));
            LoadProperty(ExpenseIdProperty, reader.GetGuid("ExpenseId"));
            LoadProperty(EntityTypeProperty, reader.GetString("EntityType"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            LoadProperty(FileNameProperty, reader.GetString("FileName"));
            LoadProperty(FileExtensionProperty, reader.GetString("FileExtension"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            // Rules are checked once after all values are in place, because LoadProperty sets
            // values without running them.
            BusinessRules.CheckRules();
        }

        protected void DataPortal_Fetch(SingleCriteria<ExpenseAttachmentEntity, Tuple<ExpenseAttachmentDTOFilter, IExpenseAttachmentRepository>> criteria)
        {
            InitializeIdentityFields();
            // A null repository in the criteria falls back to a new ExpenseAttachmentRepository,
            // so callers can supply another implementation.
            var dto = (criteria.Value.Item2 ?? new ExpenseAttachmentRepository()).Get(criteria.Value.Item1);
            if (dto == null)
            {
                return;
            }
            PopulateFromDto(dto);
        }

        protected void DataPortal_Create(SingleCriteria<ExpenseAttachmentEntity, Tuple<ExpenseAttachmentDTO, IExpenseAttachmentRepository>> criteria)
        {
            var repository = criteria.Value.Item2 ?? new ExpenseAttachmentRepository();
            // The new id is written onto the caller's own DTO object, so that same DTO carries it
            // into the repository Add and the later Get.
            criteria.Value.Item1.AttachmentId = Guid.NewGuid();
            // A negative result from Add ends the create early and leaves default values; zero or
            // more counts as success.
            if (!(repository.Add(criteria.Value.Item1) >= 0))
            {
                return;
            }

            // Reloads the stored record rather than copying the input DTO, so the entity holds
            // whatever the repository returns after saving.
            PopulateFromDto(repository.Get(criteria.Value.Item1));
        }
        protected void DataPortal_Delete(SingleCriteria<ExpenseAttachmentEntity, Tuple<ExpenseAttachmentDTOFilter, IExpenseAttachmentRepository>> criteria)
        {
            var repository = (criteria.Value.Item2 ?? new ExpenseAttachmentRepository());
            repository.Delete(criteria.Value.Item1);
        }

        #endregion


        #region "Helper Methods"

        /// <summary>
        /// Populate the entity from the DTO
        /// </summary>
        private void PopulateFromDto(ExpenseAttachmentDTO dto)
        {
            // The DTO's AttachmentId becomes ExpenseAttachmentId; unlike Child_Fetch, this path
            // also fills ExpenseReportId, Attachment and AssociatedExpenses.
            LoadProperty(ExpenseAttachmentIdProperty, dto.AttachmentId);
            LoadProperty(ExpenseIdProperty, dto.ExpenseId);
            LoadProperty(ExpenseReportIdProperty, dto.ExpenseReportId);
            LoadProperty(EntityTypeProperty, dto.EntityType);
            LoadProperty(DescriptionProperty, dto.Description);
            LoadProperty(FileNameProperty, dto.FileName);
            LoadProperty(FileExtensionProperty, dto.FileExtension);
            LoadProperty(CreatedOnProperty, dto.CreatedOn);
            // Identity fields here get only id and name; the alternate names that Child_Fetch
            // reads do not come from the DTO.
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(dto.CreatedBy, dto.CreatedByName));
            LoadProperty(UpdatedOnProperty, dto.UpdatedOn);
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?> (dto.UpdatedBy, dto.UpdatedByName));
            LoadProperty(AttachmentProperty, dto.Attachment);
            LoadProperty(AssociatedExpensesProperty, dto.AssociatedExpenses);                        
        }
        #endregion
    }
}
