/*
 * Defines the serializable criteria objects that MaterialEntity's factory methods hand to the CSLA
 * data portal, which picks the matching DataPortal_Create or DataPortal_Fetch overload by criteria
 * type. It also holds a cut-off date check that asks the database which record actions are still
 * open for a date. CutOffDateRule calls that check and reads CreateRecord for new materials and
 * EditRecord for existing ones.
 */
using Albezo.CommonServices.BO;
using Csla;
using System;
using System.Data;

namespace Albezo.BusinessServices.Material
{
	public partial class MaterialEntity
	{
		/// <summary>
		/// Carries the new material id and the project id to the DataPortal_Create overload that
		/// fills customer, engagement and billing data from the project.
		/// </summary>
		[Serializable]
		protected internal class CriteriaCreateFromProject : CPCriteriaBase<CriteriaCreateFromProject>
		{
			/// <summary>
			/// Registered CSLA properties are read with ReadProperty and loaded with LoadProperty,
			/// so assigning them here runs no business rules.
			/// </summary>
			internal static PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);

			/// <summary>
			/// gets and sets the projectid.
			/// </summary>
			internal Guid ProjectId
			{
				get { return ReadProperty(ProjectIdProperty); }
				set { LoadProperty(ProjectIdProperty, value); }
			}

			internal static PropertyInfo<Guid> NewMaterialIdProperty = RegisterProperty<Guid>(c => c.NewMaterialId);

			/// <summary>
			/// gets and sets the NewMaterialId.
			/// </summary>
			internal Guid NewMaterialId
			{
				get { return ReadProperty(NewMaterialIdProperty); }
				set { LoadProperty(NewMaterialIdProperty, value); }
			}
			/// <summary>
			/// Leaves both ids at Guid.Empty.
			/// </summary>
			internal CriteriaCreateFromProject() { }
			/// <summary>
			/// The material id comes first and the project id second; both are Guids, so swapped
			/// arguments still compile.
			/// </summary>
			internal CriteriaCreateFromProject(Guid materialId, Guid projectId)
			{
				NewMaterialId = materialId;
				ProjectId = projectId;
			}
		}

		/// <summary>
		/// Carries the ids that the budget-product create overload binds as query parameters, plus
		/// the budget id that TempDbUtility uses to build its query text.
		/// </summary>
		[Serializable]
		protected internal class CriteriaCreateFromBudgetProduct : CPCriteriaBase<CriteriaCreateFromBudgetProduct>
		{
			internal static PropertyInfo<Guid> BudgetProductIdProperty = RegisterProperty<Guid>(c => c.BudgetProductId);

			/// <summary>
			/// gets and sets the BudgetProductId.
			/// </summary>
			internal Guid BudgetProductId
			{
				get { return ReadProperty(BudgetProductIdProperty); }
				set { LoadProperty(BudgetProductIdProperty, value); }
			}


			internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);

			/// <summary>
			/// gets and sets the BudgetId.
			/// </summary>
			internal Guid BudgetId
			{
				get { return ReadProperty(BudgetIdProperty); }
				set { LoadProperty(BudgetIdProperty, value); }
			}


			internal static PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);

			/// <summary>
			/// gets and sets the ProjectId.
			/// </summary>
			internal Guid ProjectId
			{
				get { return ReadProperty(ProjectIdProperty); }
				set { LoadProperty(ProjectIdProperty, value); }
			}

			internal static PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);

			/// <summary>
			/// gets and sets the EngagementId.
			/// </summary>
			internal Guid EngagementId
			{
				get { return ReadProperty(EngagementIdProperty); }
				set { LoadProperty(EngagementIdProperty, value); }
			}

			internal static PropertyInfo<Guid> NewMaterialIdProperty = RegisterProperty<Guid>(c => c.NewMaterialId);

			/// <summary>
			/// gets and sets the NewMaterialId.
			/// </summary>
			internal Guid NewMaterialId
			{
				get { return ReadProperty(NewMaterialIdProperty); }
				set { LoadProperty(NewMaterialIdProperty, value); }
			}
			internal CriteriaCreateFromBudgetProduct() { }
			/// <summary>
			/// All five arguments are Guids in the order material, budget, budget product,
			/// engagement, project. The compiler cannot catch a reordering, so callers must match
			/// this order exactly.
			/// </summary>
			internal CriteriaCreateFromBudgetProduct(Guid materialId, Guid budgetId, Guid budgetProductId, Guid engId, Guid projectId)
			{
				NewMaterialId = materialId;
				BudgetProductId = budgetProductId;
				EngagementId = engId;
				ProjectId = projectId;
				BudgetId = budgetId;
			}

		}

		[Serializable]
		protected internal class CriteriaGetFromBudget : CPCriteriaBase<CriteriaGetFromBudget>
		{
			internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);

			/// <summary>
			/// gets and sets the BudgetId.
			/// </summary>
			internal Guid BudgetId
			{
				get { return ReadProperty(BudgetIdProperty); }
				set { LoadProperty(BudgetIdProperty, value); }
			}

			internal static PropertyInfo<Guid> MaterialIdProperty = RegisterProperty<Guid>(c => c.MaterialId);

			/// <summary>
			/// gets and sets the MaterialId.
			/// </summary>
			internal Guid MaterialId
			{
				get { return ReadProperty(MaterialIdProperty); }
				set { LoadProperty(MaterialIdProperty, value); }
			}

			internal CriteriaGetFromBudget() { }
			internal CriteriaGetFromBudget(Guid materialId, Guid budgetId)
			{
				MaterialId = materialId;
				BudgetId = budgetId;
			}

		}
		#region CUTOFF CHECK
		/// <summary>
		/// Each flag is read as a yes/no for one action; CutOffDateRule treats 0 as closed and adds
		/// an error.
		/// </summary>
		public class CutOffDatesResult
		{
			public short CreateRecord { get; set; }
			public short EditRecord { get; set; }
			public short SubmitRecord { get; set; }
			public short ApproveRecord { get; set; }
			public short CommitRecord { get; set; }

			public CutOffDatesResult(short createRecord, short editRecord, short submitRecord, short approveRecord, short commitRecord)
			{
				CreateRecord = createRecord;
				EditRecord = editRecord;
				SubmitRecord = submitRecord;
				ApproveRecord = approveRecord;
				CommitRecord = commitRecord;
			}
		}

		/// <summary>
		/// check propsed create/edit/approve/submit/commit date for material against the cutoffdates
		/// </summary>
		/// <param name="sBoId">Billing Office Id in string format</param>
		/// <param name="sRid">Logged in user id in string format</param>
		/// <param name="sType">Record type</param>
		/// <param name="sDate">Record date</param>
		/// <returns>CutOffDatesResult</returns>
		public static CutOffDatesResult checkCutoffDates(string sBoId, string sRid, string sType, string sDate)
		{
			// The string arguments are converted below: new Guid throws on a malformed id, and
			// DateTime.Parse uses the current culture, so the caller's date format must parse
			// here.
			var db = CPUtilities.CreateDatabase();
			using (var dc = CPUtilities.GetStoredProcCommand(db, "Fin_GetClosedPeriodDate"))
			{
				db.AddInParameter(dc, "@BillingOfficeId", DbType.Guid, new Guid(sBoId));
				db.AddInParameter(dc, "@ResourceID", DbType.Guid, new Guid(sRid));
				db.AddInParameter(dc, "@RecordType", DbType.String, sType);
				db.AddInParameter(dc, "@Date", DbType.DateTime, DateTime.Parse(sDate));
				db.AddInParameter(dc, "@Type", DbType.Int32, 2);
				Albezo.CommonServices.BO.Data.CPSafeDataReader reader;
				using (reader = new CommonServices.BO.Data.CPSafeDataReader(db.ExecuteReader(dc)))
				{
					// Only the first row is read; any further rows are ignored.
					if (reader.Read())
					{
						return new CutOffDatesResult(reader.GetInt16("CreateRecord"), reader.GetInt16("EditRecord"), reader.GetInt16("SubmitRecord"), reader.GetInt16("ApproveRecord"), reader.GetInt16("CommitRecord"));
					}
				}
			}
			// Reached when the procedure returns no row. All five flags become 1, so for example a
			// new material dated in a period with no stored row passes CutOffDateRule with no
			// error.
			return new CutOffDatesResult(1, 1, 1, 1, 1);
		}
		#endregion
	}
}
