/*
 * Saves a new resource record and its related data inside one database transaction. Before any
 * connection opens, it stamps the logged-in user as creator and updater, fills blank effective
 * dates, and for type "E" resources loads a signature value. It then runs the insert procedure and
 * clears the resource's cache entry. The same transaction then passes through the payroll,
 * security-history, child, primary-function, workgroup-history and organizational-info writes. On
 * any failure it rolls back, reverts feature licence counts and rethrows. A password update can
 * follow only after a successful commit.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlTypes;
using System.Data.SqlClient;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla;
using Csla.Core;
using System.ComponentModel.DataAnnotations;
using FluentValidation;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Enumerations;
using Albezo.BusinessServices.Shared;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.BackgroundJobs;
using System.Transactions;
using Albezo.CommonServices.Shared;

namespace Albezo.BusinessServices.Resource
{
	public partial class ResourceEntity : Albezo.CommonServices.BO.CPBusinessBase<ResourceEntity>, Albezo.CommonServices.BO.IPropertyTracking, Albezo.CommonServices.BO.IMetadata
	{
		#region Business Methods

		/// <summary>
		/// Override the Insert method to call the 'daResource_Insert' stored procedure. 
		/// </summary>
		protected override void DataPortal_Insert()
		{
			//Update Column Info	
			LoadProperty<IdentityField<Guid>>(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
			// Both creator and updater come from the "LoggedInUser" global context entry. The Guid
			// constructor throws if that value is not a GUID string, and this happens before any
			// connection is opened.
			LoadProperty<IdentityField<Guid?>>(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

			//EffectiveDate cannot be null so set these flags to todays date if it is still
			if (ReadProperty(TitleEffectiveDateProperty) == null || ReadProperty(TitleEffectiveDateProperty).IsEmpty)
			{
				// The fallback depends on whether the object is new. If it is not new, the date is
				// today. If it is new, the hire date is used when set, otherwise today. For
				// example, a new resource with a hire date and a blank title effective date gets
				// the hire date.
				LoadProperty(TitleEffectiveDateProperty, !base.IsNew ? DateTime.Today : (HireDate != null && !HireDate.IsEmpty) ? HireDate : DateTime.Today);
			}
			// The organizational info date follows the same rule on its own, so a date that is
			// already set is kept even when the title date is filled.
			if (ReadProperty(OrganizationalInfoEffectiveDateProperty) == null || ReadProperty(OrganizationalInfoEffectiveDateProperty).IsEmpty)
			{
				LoadProperty(OrganizationalInfoEffectiveDateProperty, !base.IsNew ? DateTime.Today : (HireDate != null && !HireDate.IsEmpty) ? HireDate : DateTime.Today);
			}

			// if the resource type is employee generate the signature file
			if (ReadProperty(resourceTypeProperty).Id == "E")
			{
				// Only resources whose type Id is "E" get a generated signature. All other types
				// send whatever signature value they already hold as @Signature.
				LoadProperty(signatureProperty, FeaturesRolesCommand.CreateSignature(ReadProperty(ResourceIdProperty).ToString(), "1", "0").ReturnValue);
			}

			// The connection below is cast to SqlConnection, so the database created here must be
			// SQL Server or the cast throws.
			Database db = CPUtilities.CreateDatabase();

			using (SqlConnection connection = (SqlConnection)db.CreateConnection())
			{
				connection.Open();
				// This one transaction is handed to every later write, so the insert and all
				// follow-up updates commit or roll back together.
				DbTransaction transaction = connection.BeginTransaction();
				try
				{
					using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db, "daResource_Insert"))
					{
						// The command does not come bound to this connection, so both the
						// connection and the transaction must be assigned. SqlClient rejects a
						// command that runs on a connection with a pending transaction unless that
						// transaction is set.
						dbCommand.Connection = connection;
						dbCommand.Transaction = transaction;

						// Add parameters and execute stored procedure
						db.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));
						// Typed field wrappers pass their DBValue, while plain properties pass
						// their raw value.
						db.AddInParameter(dbCommand, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
						db.AddInParameter(dbCommand, "@FirstName", DbType.String, ReadProperty(firstNameProperty));
						db.AddInParameter(dbCommand, "@MiddleName", DbType.String, ReadProperty(middleNameProperty));
						db.AddInParameter(dbCommand, "@LastName", DbType.String, ReadProperty(lastNameProperty));
						db.AddInParameter(dbCommand, "@Name", DbType.String, ReadProperty(nameProperty));
						db.AddInParameter(dbCommand, "@AlternateName", DbType.String, ReadProperty(alternateNameProperty));
						db.AddInParameter(dbCommand, "@Description", DbType.String, ReadProperty(descriptionProperty));
						db.AddInParameter(dbCommand, "@ResourceType", DbType.AnsiString, ReadProperty(resourceTypeProperty).DBValue);
						db.AddInParameter(dbCommand, "@EmployeeType", DbType.AnsiString, ReadProperty(employeeTypeProperty).DBValue);
						db.AddInParameter(dbCommand, "@UserDefinedResourceId", DbType.String, ReadProperty(userDefinedResourceIdProperty));
						db.AddInParameter(dbCommand, "@BaseCurrency", DbType.AnsiString, ReadProperty(baseCurrencyProperty));
						db.AddInParameter(dbCommand, "@AllowGaps", DbType.Boolean, ReadProperty(allowGapsProperty));
						db.AddInParameter(dbCommand, "@HireDate", DbType.DateTime, ReadProperty(hireDateProperty).DBValue);
						db.AddInParameter(dbCommand, "@Title", DbType.String, ReadProperty(titleProperty));
						// This date was filled earlier if it was blank, so the procedure receives
						// either the user's date or the computed default.
						db.AddInParameter(dbCommand, "@TitleEffectiveDate", DbType.DateTime, ReadProperty(TitleEffectiveDateProperty).DBValue);
						
						db.AddInParameter(dbCommand, "@ManagePersonalPortal", DbType.Boolean, ReadProperty(managePersonalPortalProperty));
						db.AddInParameter(dbCommand, "@ExemptFromResRequest", DbType.Boolean, ReadProperty(exemptFromResRequestProperty));
						db.AddInParameter(dbCommand, "@Licensed", DbType.Boolean, ReadProperty(licensedProperty));
						db.AddInParameter(dbCommand, "@Signature", DbType.AnsiString, ReadProperty(signatureProperty));
						db.AddInParameter(dbCommand, "@CandidateId", DbType.Guid, ReadProperty(CandidateIdProperty));
						db.AddInParameter(dbCommand, "@CostCenter", DbType.Guid, ReadProperty(costCenterProperty).DBValue);
						db.AddInParameter(dbCommand, "@Address", DbType.String, ReadProperty(addressProperty));
						db.AddInParameter(dbCommand, "@City", DbType.String, ReadProperty(cityProperty));
						db.AddInParameter(dbCommand, "@Country", DbType.AnsiString, ReadProperty(countryProperty).DBValue);
						db.AddInParameter(dbCommand, "@Province", DbType.Guid, ReadProperty(provinceProperty).DBValue);
						db.AddInParameter(dbCommand, "@PostalCode", DbType.String, ReadProperty(postalCodeProperty));
						db.AddInParameter(dbCommand, "@LocationId", DbType.Guid, ReadProperty(addressLocationProperty).DBValue);
						db.AddInParameter(dbCommand, "@EmailAddress", DbType.AnsiString, ReadProperty(emailAddressProperty));
						db.AddInParameter(dbCommand, "@MobileNumber", DbType.String, ReadProperty(mobileNumberProperty));
						db.AddInParameter(dbCommand, "@OfficeNumber", DbType.String, ReadProperty(officeNumberProperty));
						db.AddInParameter(dbCommand, "@OfficeNumberExt", DbType.String, ReadProperty(officeNumberExtProperty));
						db.AddInParameter(dbCommand, "@FaxNumber", DbType.String, ReadProperty(faxNumberProperty));
						db.AddInParameter(dbCommand, "@HomePhoneNumber", DbType.String, ReadProperty(homePhoneNumberProperty));
						db.AddInParameter(dbCommand, "@PagerNumber", DbType.String, ReadProperty(pagerNumberProperty));
						db.AddInParameter(dbCommand, "@TimeZone", DbType.AnsiString, ReadProperty(timeZoneProperty).DBValue);
						db.AddInParameter(dbCommand, "@DayStartTime", DbType.DateTime, ReadProperty(dayStartTimeProperty));
						db.AddInParameter(dbCommand, "@DayEndTime", DbType.DateTime, ReadProperty(dayEndTimeProperty));
						db.AddInParameter(dbCommand, "@LoginId", DbType.String, ReadProperty(loginIdProperty));
						db.AddInParameter(dbCommand, "@NTLoginID", DbType.String, ReadProperty(nTLoginIDProperty));
						db.AddInParameter(dbCommand, "@HoursPerDay", DbType.Decimal, ReadProperty(hoursPerDayProperty));
						db.AddInParameter(dbCommand, "@ConversionToDay", DbType.Decimal, ReadProperty(conversionToDayProperty));
						db.AddInParameter(dbCommand, "@AnnualTargetHours", DbType.Decimal, ReadProperty(annualTargetHoursProperty));
						db.AddInParameter(dbCommand, "@AnnualVacationHours", DbType.Decimal, ReadProperty(annualVacationHoursProperty));
						db.AddInParameter(dbCommand, "@PayrollGroup", DbType.String, ReadProperty(payrollGroupProperty));
						// An empty first payroll date is sent as today instead of its DBValue.
						db.AddInParameter(dbCommand, "@FirstPayroll", DbType.DateTime, ReadProperty(firstPayrollProperty).IsEmpty ? DateTime.Today : ReadProperty(firstPayrollProperty).DBValue);
						db.AddInParameter(dbCommand, "@PayrollCycle", DbType.String, ReadProperty(payrollCycleProperty).DBValue);
						// The lag days value is sent as Int16, so it must fit the short range.
						db.AddInParameter(dbCommand, "@PayrollLagDays", DbType.Int16, ReadProperty(payrollLagDaysProperty));
						db.AddInParameter(dbCommand, "@CertificationCycle", DbType.AnsiString, ReadProperty(certificationCycleProperty).DBValue);
						db.AddInParameter(dbCommand, "@CertificationHours", DbType.Decimal, ReadProperty(certificationHoursProperty));
						db.AddInParameter(dbCommand, "@NonWorkingDay", DbType.Int32, ReadProperty(nonWorkingDayProperty));

						// The cache entry for this resource id is removed only if this execute
						// succeeds, because an exception jumps straight to the rollback.
						dbCommand.ExecuteNonQuery();

						//Remove Resource from Cache
						MemCache.CacheRemove(string.Concat(CacheKeys.ResInfo, ResourceId), CacheRegion.SqlServerCache, true);
					}

					// Payroll confidential data is written after the resource row exists, using
					// the same transaction.
					UpdatePayrollConfidential(transaction);

					//Only create a GUID for HistoryId if securityTracking has been set(to true)
					HistoryId = securityTracking ? Guid.NewGuid().ToString() : string.Empty;
					//Insert the tracking into the Resource Security History Table
					if (securityTracking)
					{
						// HistoryId is a fresh GUID string only when securityTracking is true.
						// Otherwise it is empty and no history row is inserted.
						FeaturesRolesCommand.ResourceSecurityHistoryInsert(ResourceId.ToString(), HistoryId, transaction);
					}

					//Save new children
					FieldManager.UpdateChildren(transaction);

					//handle updating primary function
					if (!((IdentityField<Guid>)OriginalValues["PrimaryFunctionId"].Value).Id.Equals(PrimaryFunction.Id))
					{
						// The primary function is written only when its current Id differs from
						// the "PrimaryFunctionId" snapshot in OriginalValues.
						UpdatePrimaryFunction(transaction);
					}

					// Insert/update Organizational Info according to the behaviour of the VB insert/update methods on Res
					if (GlobalWorkgroup != null && !GlobalWorkgroup.Id.Equals(Guid.Empty)
						&& Workgroup.Id != null && !Workgroup.Id.Equals(Guid.Empty))
					{
						// These start as Guid.Empty and an empty string. GetCurrentWorkgroup fills
						// them by reference with the resource's current assignment and currency.
						var currentGlobalWorkgroupId = Guid.Empty;
						var currentWorkgroupId = Guid.Empty;
						var currency = String.Empty;

						GetCurrentWorkgroup(ref currentGlobalWorkgroupId, ref currentWorkgroupId, ref currency, 1);

						// The history member is written only when this check returns OutputField
						// "0".
						if (ResourceCommand.CheckUpdateWorkgroupHistoryMember(GlobalWorkgroup.Id, Workgroup.Id, ResourceId,
							OrganizationalInfoEffectiveDate, currency, true).OutputField == "0")
						{
							// The final flag is true when the effective date is today or earlier.
							UpdateWorkgroupHistoryMember(transaction, GlobalWorkgroup.Id, Workgroup.Id, ResourceId, currency,
								OrganizationalInfoEffectiveDate, OrganizationalInfoEffectiveDate <= DateTime.Today);

							if (OrganizationalInfoEffectiveDate <= DateTime.Today)
							{
								// The workgroup itself is updated only for a current or past
								// effective date where the global or local id differs from the
								// current one. For example, a change effective tomorrow writes
								// only the history row.
								if (!GlobalWorkgroup.Id.Equals(currentGlobalWorkgroupId) ||
								!Workgroup.Id.Equals(currentWorkgroupId))
								{
									// The previous workgroup id and currency are passed so the
									// change is made relative to the current assignment.
									UpdateWorkgroup(transaction, currentWorkgroupId, currency);
								}
							}
						}
					}

					// Organizational info is updated whether or not the workgroup branch ran.
					UpdateResourceOrganizationalInfo(transaction);

					//Commit Tran
					transaction.Commit();
				}
				catch (Exception ex)
				{
					// If a licence-related exception can be found in the failure, it replaces the
					// original so the caller sees that one.
					var licenceException = getLicenceException(ex);
					if (licenceException != null)
					{
						ex = licenceException;
					}

					// The database work is rolled back first, and then the feature licence counts
					// recorded in addedFeaturesLicenced are reverted.
					transaction.Rollback();
					rollbackFeatureLicenceCounts(addedFeaturesLicenced);
					// The exception is rethrown, so the caller still sees the failure.
					throw ex;
				}
			}

			//The stored proc does not update the Resource's LoginPassword or Web Password.
			if (ReadProperty(webPasswordProperty) != "ZzZzZzZzZzZzZzZz") UpdatePassword(LoginPasswordStatus.WebPassword);
		}

		#endregion
	}
}
