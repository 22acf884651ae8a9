using System;
using System.Data;
using System.Linq;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.BusinessServices.Budget;
using Albezo.CommonServices.BO.DataTypes;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices;

using Albezo.CommonServices.Extensions;

namespace Albezo.BusinessServices.Budget
{
	/// <summary>
	/// Budget Information List.
	/// </summary>
	/// <seealso cref="Albezo.CommonServices.BO.CPReadOnlyListBase{Albezo.BusinessServices.Budget.BudgetInfoList, Albezo.BusinessServices.Budget.BudgetInfo}" />
	[Serializable]
	public class BudgetInfoList : CPReadOnlyListBase<BudgetInfoList, BudgetInfo>
	{

		/// <summary>
		/// Initializes a new instance of the <see cref="BudgetInfoList"/> class.
		/// </summary>
		public BudgetInfoList()
			: base()
		{ }
		/// <summary>
		/// This builds the list through the CSLA child data portal. Child_Fetch then reads every
		/// remaining row from the caller's reader, and the caller keeps ownership of that reader.
		/// </summary>
		internal static BudgetInfoList GetList(CPSafeDataReader reader)
		{

			return Csla.DataPortal.FetchChild<BudgetInfoList>(reader);
		}

		/// <summary>
		/// Gets the budget information list.
		/// </summary>
		/// <param name="budgetId">The budget identifier.</param>
		/// <param name="projectId">The project identifier.</param>
		/// <param name="revisionId">The revision identifier.</param>
		/// <param name="billingOfficeId">The billing office identifier.</param>
		/// <param name="resourceId">The resource identifier.</param>
		/// <param name="unitUsed">The unit used.</param>
		/// <param name="contingency">The contingency.</param>
		/// <param name="selectDate">The select date.</param>
		/// <param name="direction">if set to <c>true</c> [direction].</param>
		/// <param name="size">The size.</param>
		/// <param name="fiscalPeriodId">The fiscal period identifier.</param>
		/// <param name="fromProfile">if set to <c>true</c> [from profile].</param>
		/// <param name="cpEntity">The cp entity.</param>
		/// <returns>
		/// A List of budget information list.
		/// </returns>
		public static BudgetInfoList GetBudgetInfoList(Guid budgetId, Guid projectId, Guid revisionId, Guid billingOfficeId, Guid resourceId, string unitUsed, double contingency, System.DateTime selectDate, bool direction, int size, Guid? fiscalPeriodId = null, bool fromProfile = false, Albezo.CommonServices.AlbezoEntity cpEntity = AlbezoEntity.ProjectBudget)
		{
			// Every argument is copied into a serializable criteria object, so the fetch can run
			// wherever the data portal is configured. DataPortal_Fetch then receives that
			// criteria.
			return Csla.DataPortal.Fetch<BudgetInfoList>(new CriteriaGetBudgetInfo( budgetId,  projectId,  revisionId,  billingOfficeId,  resourceId,  unitUsed,  contingency,  selectDate,  direction,  size,  fiscalPeriodId,  fromProfile,  cpEntity));
		}
		/// <summary>
		/// Child_s the fetch.
		/// </summary>
		/// <param name="reader">The reader.</param>
		protected void Child_Fetch(CPSafeDataReader reader)
		{
			// List-changed events are suppressed and the read-only flag is lifted only while rows
			// are added. Both are restored afterwards, so consumers see one finished read-only
			// list. If adding a row throws, the restore lines are not reached.
			RaiseListChangedEvents = false;
			IsReadOnly = false;
			while (reader.Read())
			{
				// Each row becomes one BudgetInfo through its own child fetch, in reader order. No
				// sorting or de-duplication happens here.
				Add(BudgetInfo.GetItem(reader));
			}
			IsReadOnly = true;
			RaiseListChangedEvents = true;
		}

		/// <summary>
		/// DataPortal_s the fetch.
		/// </summary>
		/// <param name="criteria">The criteria.</param>
		protected void DataPortal_Fetch(CriteriaGetBudgetInfo criteria)
		{
		
			// CPUtilities.CreateDatabase supplies the connection for this fetch.
			var CPDb = CPUtilities.CreateDatabase();
			// The same procedure name is passed through the temp-db parser in both branches. A
			// profile fetch keys that parse on the entity type, and a project fetch keys it on the
			// budget id. The logged-in user must be in the global context as a Guid string, or the
			// Guid constructor throws before any query runs.
			using (var command = (criteria.FromProfile ? CPUtilities.GetStoredProcCommand(CPDb, TempDbUtility.ParseQueryForTempDb("[~BGT_GetSummaryWorkSheet]", new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), criteria.CPEntity, true)) : CPUtilities.GetStoredProcCommand(CPDb, TempDbUtility.ParseQueryForTempDb("[~BGT_GetSummaryWorkSheet]", new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), criteria.BudgetId, true))))
			{
				
				 // Parameter names must match the procedure's signature. FiscalPeriodId may be
				 // null, and FromProfile is sent as well, even though it also chooses how the
				 // command text is parsed above.
				 CPDb.AddInParameter(command, "@BudgetId",  System.Data.DbType.Guid, criteria.BudgetId);  				 CPDb.AddInParameter(command, "@ProjectId",  System.Data.DbType.Guid, criteria.ProjectId);  				 CPDb.AddInParameter(command, "@RevisionId",  System.Data.DbType.Guid, criteria.RevisionId);  				 CPDb.AddInParameter(command, "@BillingOfficeId",  System.Data.DbType.Guid, criteria.BillingOfficeId);  				 CPDb.AddInParameter(command, "@ResourceId",  System.Data.DbType.Guid, criteria.ResourceId);  				 CPDb.AddInParameter(command, "@UnitUsed",  System.Data.DbType.String, criteria.UnitUsed);  				 CPDb.AddInParameter(command, "@Contingency",  System.Data.DbType.Double, criteria.Contingency);  				 CPDb.AddInParameter(command, "@SelectDate",  System.Data.DbType.DateTime, criteria.SelectDate);  				 CPDb.AddInParameter(command, "@Direction",  System.Data.DbType.Boolean, criteria.Direction);  				 CPDb.AddInParameter(command, "@Size",  System.Data.DbType.Int32, criteria.Size);  				 CPDb.AddInParameter(command, "@FiscalPeriodId",  System.Data.DbType.Guid, criteria.FiscalPeriodId);  				 CPDb.AddInParameter(command, "@FromProfile",  System.Data.DbType.Boolean, criteria.FromProfile); 
				// The wrapping reader owns the data reader from ExecuteReader. Disposing it at the
				// end of this block closes the result set before the command is disposed.
				using (var sdr = new CPSafeDataReader(CPDb.ExecuteReader(command)))
				{
				
					// This repeats the same pattern as Child_Fetch: events off and the list
					// writable only while rows are appended, then both restored. An empty result
					// leaves a read-only empty list.
					RaiseListChangedEvents = false;
					IsReadOnly = false;
					while (sdr.Read())
					{
				
						// Each row is built through BudgetInfo.GetItem, the same child path used
						// when the list is loaded from an existing reader.
						var itemToChange = BudgetInfo.GetItem(sdr);
					
						Add(itemToChange);					
					}
					IsReadOnly = true;
					RaiseListChangedEvents = true;
					// Returning inside both using blocks still disposes the reader and then the
					// command.
					return;
				}
			}
		}


		/// <summary>
		/// Criteria CriteriaGetBudgetInfo.
		/// </summary>
		[Serializable]
		protected internal class CriteriaGetBudgetInfo : CPCriteriaBase<CriteriaGetBudgetInfo>
		{

			/// <summary>
			/// Gets or sets the budget identifier.
			/// </summary>
			/// <value>
			/// The budget identifier.
			/// </value>
			internal System.Guid BudgetId
			{
				// Criteria properties read and load their field values directly. No business or
				// authorization rules run on them.
				get { return ReadProperty(BudgetIdProperty); }
				set { LoadProperty(BudgetIdProperty, value); }
			}
			/// <summary>
			/// The budget identifier property
			/// </summary>		
			internal static Csla.PropertyInfo<System.Guid> BudgetIdProperty = RegisterProperty<System.Guid>(c => c.BudgetId);

			/// <summary>
			/// Gets or sets the project identifier.
			/// </summary>
			/// <value>
			/// The project identifier.
			/// </value>
			internal System.Guid ProjectId
			{
				get { return ReadProperty(ProjectIdProperty); }
				set { LoadProperty(ProjectIdProperty, value); }
			}
			/// <summary>
			/// The project identifier property
			/// </summary>		
			internal static Csla.PropertyInfo<System.Guid> ProjectIdProperty = RegisterProperty<System.Guid>(c => c.ProjectId);

			/// <summary>
			/// Gets or sets the revision identifier.
			/// </summary>
			/// <value>
			/// The revision identifier.
			/// </value>
			internal System.Guid RevisionId
			{
				get { return ReadProperty(RevisionIdProperty); }
				set { LoadProperty(RevisionIdProperty, value); }
			}
			/// <summary>
			/// The revision identifier property
			/// </summary>		
			internal static Csla.PropertyInfo<System.Guid> RevisionIdProperty = RegisterProperty<System.Guid>(c => c.RevisionId);

			/// <summary>
			/// Gets or sets the billing office identifier.
			/// </summary>
			/// <value>
			/// The billing office identifier.
			/// </value>
			internal System.Guid BillingOfficeId
			{
				get { return ReadProperty(BillingOfficeIdProperty); }
				set { LoadProperty(BillingOfficeIdProperty, value); }
			}
			/// <summary>
			/// The billing office identifier property
			/// </summary>		
			internal static Csla.PropertyInfo<System.Guid> BillingOfficeIdProperty = RegisterProperty<System.Guid>(c => c.BillingOfficeId);

			/// <summary>
			/// Gets or sets the resource identifier.
			/// </summary>
			/// <value>
			/// The resource identifier.
			/// </value>
			internal System.Guid ResourceId
			{
				// ResourceId is a non-nullable Guid, so the caller always sends some Guid value
				// for the resource filter.
				get { return ReadProperty(ResourceIdProperty); }
				set { LoadProperty(ResourceIdProperty, value); }
			}
			/// <summary>
			/// The resource identifier property
			/// </summary>		
			internal static Csla.PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);

			/// <summary>
			/// Gets or sets the unit used.
			/// </summary>
			/// <value>
			/// The unit used.
			/// </value>
			internal System.String UnitUsed
			{
				get { return ReadProperty(UnitUsedProperty); }
				set { LoadProperty(UnitUsedProperty, value); }
			}
			/// <summary>
			/// The unit used property
			/// </summary>		
			internal static Csla.PropertyInfo<System.String> UnitUsedProperty = RegisterProperty<System.String>(c => c.UnitUsed);

			/// <summary>
			/// Gets or sets the contingency.
			/// </summary>
			/// <value>
			/// The contingency.
			/// </value>
			internal System.Double Contingency
			{
				// Contingency is carried as a double and sent as DbType.Double, not decimal.
				get { return ReadProperty(ContingencyProperty); }
				set { LoadProperty(ContingencyProperty, value); }
			}
			/// <summary>
			/// The contingency property
			/// </summary>		
			internal static Csla.PropertyInfo<System.Double> ContingencyProperty = RegisterProperty<System.Double>(c => c.Contingency);

			/// <summary>
			/// Gets or sets the select date.
			/// </summary>
			/// <value>
			/// The select date.
			/// </value>
			internal System.DateTime SelectDate
			{
				get { return ReadProperty(SelectDateProperty); }
				set { LoadProperty(SelectDateProperty, value); }
			}
			/// <summary>
			/// The select date property
			/// </summary>		
			internal static Csla.PropertyInfo<System.DateTime> SelectDateProperty = RegisterProperty<System.DateTime>(c => c.SelectDate);

			/// <summary>
			/// Gets or sets a value indicating whether this <see cref="CriteriaGetBudgetInfo"/> is direction.
			/// </summary>
			/// <value>
			///   <c>true</c> if direction; otherwise, <c>false</c>.
			/// </value>
			internal System.Boolean Direction
			{
				// Direction and Size are passed straight to the procedure as @Direction and @Size.
				// Nothing in this class checks their range.
				get { return ReadProperty(DirectionProperty); }
				set { LoadProperty(DirectionProperty, value); }
			}
			/// <summary>
			/// The direction property
			/// </summary>		
			internal static Csla.PropertyInfo<System.Boolean> DirectionProperty = RegisterProperty<System.Boolean>(c => c.Direction);

			/// <summary>
			/// Gets or sets the size.
			/// </summary>
			/// <value>
			/// The size.
			/// </value>
			internal System.Int32 Size
			{
				get { return ReadProperty(SizeProperty); }
				set { LoadProperty(SizeProperty, value); }
			}
			/// <summary>
			/// The size property
			/// </summary>		
			internal static Csla.PropertyInfo<System.Int32> SizeProperty = RegisterProperty<System.Int32>(c => c.Size);

			/// <summary>
			/// Gets or sets the fiscal period identifier.
			/// </summary>
			/// <value>
			/// The fiscal period identifier.
			/// </value>
			internal System.Guid? FiscalPeriodId
			{
				// This is the only nullable filter. A null here is sent to @FiscalPeriodId as-is.
				get { return ReadProperty(FiscalPeriodIdProperty); }
				set { LoadProperty(FiscalPeriodIdProperty, value); }
			}
			/// <summary>
			/// The fiscal period identifier property
			/// </summary>		
			internal static Csla.PropertyInfo<System.Guid?> FiscalPeriodIdProperty = RegisterProperty<System.Guid?>(c => c.FiscalPeriodId);

			/// <summary>
			/// Gets or sets a value indicating whether this <see cref="CriteriaGetBudgetInfo"/> is from profile.
			/// </summary>
			/// <value>
			///   <c>true</c> if from profile; otherwise, <c>false</c>.
			/// </value>
			internal System.Boolean FromProfile
			{
				get { return ReadProperty(FromProfileProperty); }
				set { LoadProperty(FromProfileProperty, value); }
			}
			/// <summary>
			/// The from profile property
			/// </summary>		
			internal static Csla.PropertyInfo<System.Boolean> FromProfileProperty = RegisterProperty<System.Boolean>(c => c.FromProfile);

			/// <summary>
			/// Gets or sets the cp entity.
			/// </summary>
			/// <value>
			/// The cp entity.
			/// </value>
			internal Albezo.CommonServices.AlbezoEntity CPEntity
			{
				// CPEntity affects only the command text, through the temp-db parse on the profile
				// path. It is never added as a procedure parameter.
				get { return ReadProperty(CPEntityProperty); }
				set { LoadProperty(CPEntityProperty, value); }
			}
			/// <summary>
			/// The cp entity property
			/// </summary>		
			internal static Csla.PropertyInfo<Albezo.CommonServices.AlbezoEntity> CPEntityProperty = RegisterProperty<Albezo.CommonServices.AlbezoEntity>(c => c.CPEntity);

			/// <summary>
			/// Initializes a new instance of the <see cref="CriteriaGetBudgetInfo"/> class.
			/// </summary>
			internal CriteriaGetBudgetInfo()
			: base()
			{}

			/// <summary>
			/// Initializes a new instance of the <see cref="CriteriaGetBudgetInfo"/> class.
			/// </summary>
			/// <param name="budgetId">The budget identifier.</param>
			/// <param name="projectId">The project identifier.</param>
			/// <param name="revisionId">The revision identifier.</param>
			/// <param name="billingOfficeId">The billing office identifier.</param>
			/// <param name="resourceId">The resource identifier.</param>
			/// <param name="unitUsed">The unit used.</param>
			/// <param name="contingency">The contingency.</param>
			/// <param name="selectDate">The select date.</param>
			/// <param name="direction">if set to <c>true</c> [direction].</param>
			/// <param name="size">The size.</param>
			/// <param name="fiscalPeriodId">The fiscal period identifier.</param>
			/// <param name="fromProfile">if set to <c>true</c> [from profile].</param>
			/// <param name="cpEntity">The cp entity.</param>
			internal CriteriaGetBudgetInfo(System.Guid budgetId, System.Guid projectId, System.Guid revisionId, System.Guid billingOfficeId, System.Guid resourceId, System.String unitUsed, System.Double contingency, System.DateTime selectDate, System.Boolean direction, System.Int32 size, System.Guid? fiscalPeriodId, System.Boolean fromProfile, Albezo.CommonServices.AlbezoEntity cpEntity)
			: base()
			{
				BudgetId = budgetId;
				ProjectId = projectId;
				RevisionId = revisionId;
				BillingOfficeId = billingOfficeId;
				ResourceId = resourceId;
				UnitUsed = unitUsed;
				Contingency = contingency;
				SelectDate = selectDate;
				Direction = direction;
				Size = size;
				FiscalPeriodId = fiscalPeriodId;
				FromProfile = fromProfile;
				CPEntity = cpEntity;
			}
		}
	}
}
