/*
 * Validates and saves a project's staged task and assignment edits by merging temporary-store rows
 * onto a CSLA task tree entity. Both public entry points first call ConsumeArgs, which loads the
 * shared per-call state: arguments, resource details, staged task models and the matching entity
 * tree. MergeTempDbData then maps every modified model onto the tree. Save goes on to validate,
 * log broken rules, persist the tree and configurable field values, clean up the temporary store,
 * update the background job status and publish status, demand and email notifications. Because
 * this state lives in instance fields, calls on one instance must not overlap, while the
 * reflection and column-map caches persist across calls.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using Csla;
using Albezo.BusinessServices.ConfigurableFields;
using Albezo.BusinessServices.ConfigurableFields.DataController;
using Albezo.BusinessServices.Publishers;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.BusinessServices.Repositories.ErrorLog;
using Albezo.BusinessServices.Repositories.TaskActivation;
using Albezo.BusinessServices.Repositories.Tasks;
using Albezo.BusinessServices.Repositories.Views;
using Albezo.BusinessServices.WebEntities.TaskActivation;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Messaging;
using Albezo.CommonServices.Notifications;
using Albezo.CommonServices.Rules;
using Albezo.CommonServices.Shared;
using Albezo.WebApi.Models.Task;
using Albezo.WebApi.Models.TaskActivation;
using ca = Albezo.WebApi.Models.ConfigurableFields;
using cc = Albezo.BusinessServices.Repositories.Tasks;

namespace Albezo.BusinessServices.Task
{
	/// <summary>
	/// Holds per-call state in fields, so a single instance serves one IsSavable or Save call at a
	/// time.
	/// </summary>
	public class TaskTreeEntityHelper : ITaskTreeEntityHelper
	{
		/// <summary>
		/// Used as the Code of every rule produced when a metadata rule's multi-line description is
		/// split into one rule per line.
		/// </summary>
		const int ActivationErrorGeneral = 510;

		/// <summary>
		/// Writable properties of each entity type, keyed by property name; built once per type on
		/// first mapping and reused afterwards.
		/// </summary>
		private readonly ConcurrentDictionary<Type, Dictionary<string, PropertyInfo>> _entityPropertyInfo = new ConcurrentDictionary<Type, Dictionary<string, PropertyInfo>>();
		/// <summary>
		/// Names of each model type's own properties plus the mapping exceptions; built on the
		/// first call for that model type and reused afterwards.
		/// </summary>
		private readonly ConcurrentDictionary<Type, List<string>> _modelPropertyNames = new ConcurrentDictionary<Type, List<string>>();
		/// <summary>
		/// Column name to business-object property name for each entity kind, cached on first use,
		/// so later changes to view info are not reread by this instance.
		/// </summary>
		private readonly ConcurrentDictionary<AlbezoEntity, Dictionary<string, string>> _modelToEntityMap = new ConcurrentDictionary<AlbezoEntity, Dictionary<string, string>>();
		private readonly IEmailNotificationRepository _emailNotificationRepository;
		private readonly IErrorLogRepository _errorLogRepository;
		private readonly IMessagePublisherFactory _messagePublisherFactory;
		private readonly IPageContentNameValueList _pageContentNameValueList;
		private readonly IPublisherFactory _publisherFactory;
		private readonly IResourceInformationRepository _resourceInformationRepository;
		private readonly IServerSettingsInfoRepository _serverSettingsInfoRepository;
		private readonly ITaskActivationRepository _taskActivationRepository;
		private readonly ITempDbTaskAssignmentsRepository _tempDbTaskAssignmentsRepository;
		private readonly ITempDbTasksRepository _tempDbTasksRepository;
		private readonly IViewInfoRepository _viewInfoRepository;
		/// <summary>
		/// Assignment IDs of non-draft tasks whose dependencies were merged; each becomes one
		/// Modify demand change published after the tree is saved.
		/// </summary>
		private readonly ISet<Guid> _impactedDependencies = new HashSet<Guid>();
		/// <summary>
		/// Set by ConsumeArgs; falls back to "PSO" when the argument is empty and is compared with
		/// "ITD" to set the ITD flags.
		/// </summary>
		private string _applicationType;
		private TaskTreeEntityHelperArgs _args;
		private ResourceInformation _resourceInformation;
		/// <summary>
		/// Staged rows loaded in ConsumeArgs; its BackgroundProcessId keys job status, error
		/// clearing and the error log.
		/// </summary>
		private TasksModel _taskModels;
		/// <summary>
		/// Entity tree holding only the tasks listed in _taskModels; it is merged, validated and
		/// saved in place.
		/// </summary>
		private TaskTreeEntity _tree;

		/// <summary>
		/// Only stores the collaborators; no data is loaded until IsSavable or Save calls
		/// ConsumeArgs.
		/// </summary>
		public TaskTreeEntityHelper(IResourceInformationRepository resourceInformationRepository,
			ITempDbTasksRepository tempDbTasksRepository,
			IViewInfoRepository viewInfoRepository,
			ITaskActivationRepository taskActivationRepository,
			IErrorLogRepository errorLogRepository,
			IServerSettingsInfoRepository serverSettingsInfoRepository,
			IEmailNotificationRepository emailNotificationRepository,
			IPageContentNameValueList pageContentNameValueList,
			IMessagePublisherFactory messagePublisherFactory,
			IPublisherFactory publisherFactory,
			ITempDbTaskAssignmentsRepository tempDbTaskAssignmentsRepository)
		{
			_resourceInformationRepository = resourceInformationRepository;
			_tempDbTasksRepository = tempDbTasksRepository;
			_viewInfoRepository = viewInfoRepository;
			_taskActivationRepository = taskActivationRepository;
			_errorLogRepository = errorLogRepository;
			_serverSettingsInfoRepository = serverSettingsInfoRepository;
			_emailNotificationRepository = emailNotificationRepository;
			_pageContentNameValueList = pageContentNameValueList;
			_messagePublisherFactory = messagePublisherFactory;
			_publisherFactory = publisherFactory;
			_tempDbTaskAssignmentsRepository = tempDbTaskAssignmentsRepository;
		}

		/// <summary>
		/// Gets a value whether there are any failing rules on the given recordset.
		/// </summary>
		/// <param name="args">TaskTreeEntityHelperArgs.</param>
		/// <returns>A list of broken rules, if any.</returns>
		public IEnumerable<BrokenRule> IsSavable(TaskTreeEntityHelperArgs args)
		{
			// Must run first, because MergeTempDbData and IsSavable read the _taskModels and _tree
			// fields it fills.
			ConsumeArgs(args);
			// The merge only changes the in-memory tree, so the rules returned reflect the staged
			// edits while nothing is persisted.
			MergeTempDbData();
			return IsSavable();
		}

		/// <summary>
		/// Saves the current recordset, returning a list of any rules that failed to validate on save.
		/// </summary>
		/// <param name="args">TaskTreeEntityHelperArgs.</param>
		/// <returns>A list of broken rules, if any.</returns>
		public IEnumerable<BrokenRule> Save(TaskTreeEntityHelperArgs args)
		{
			ConsumeArgs(args);
			var brokenRules = new List<BrokenRule>();

			BrokenRule brokenRule;
			// TryParse leaves Guid.Empty when the context value is missing or not a GUID; these
			// IDs are passed only to the saving-status publisher.
			Guid.TryParse(Csla.ApplicationContext.GlobalContext["LoggedInUser"]?.ToString(), out var currentLoggedInUserID);
			Guid.TryParse(Csla.ApplicationContext.GlobalContext["SessionId"]?.ToString(), out var currentSessionId);

			try
			{
				// Marks the job as Saving before any work; UpdateBackgroundJobStatus does nothing
				// when running in process.
				UpdateBackgroundJobStatus(_taskModels.BackgroundProcessId, null, _args.ExecuteInProcess, TaskActivationStatus.Saving);
				MergeTempDbData();
				// With rollup validation the full rule set is checked, along with the project
				// rollup status when in process; without it only deleted assignments are checked.
				if (_args.ValidateRollup)
				{
					brokenRules = IsSavable().ToList();
					if (brokenRules.Any())
					{
						// Removes errors logged earlier for this background process, so the log
						// holds only this run's rules.
						_tempDbTasksRepository.ClearErrors(_taskModels.BackgroundProcessId);
						SaveBrokenRules(brokenRules);
						// Only Error severity stops the save; warnings stay in brokenRules,
						// continue through the save and are returned with the result.
						if (brokenRules.Any(x => x.Severity == RuleSeverity.Error))
						{
							SendEmail(brokenRules);
							UpdateBackgroundJobStatus(_taskModels.BackgroundProcessId, null, _args.ExecuteInProcess, TaskActivationStatus.Error);
							PublishSavingSatatus(_args.ExecuteInProcess, currentLoggedInUserID, currentSessionId, _args.RequestUri, _args.ProjectId, TaskActivationStatus.Error);
							return brokenRules;
						}
					}

					// In-process saves also refuse to run unless the project's rollup status is
					// Proceed.
					if (_args.ExecuteInProcess)
					{
						var projectRollupStatus = (ProjectRollupStatus)_tempDbTasksRepository.GetProjectRollupStatus(_args.ProjectId);

						if (projectRollupStatus != ProjectRollupStatus.Proceed)
						{
							string message;
							var pageContentItem = _pageContentNameValueList.GetPageContentStrings(57395, 57397);
							// Consolodated maps to rule 638 with content item 57397; every other
							// non-Proceed status maps to rule 637 with item 57395.
							if (projectRollupStatus == ProjectRollupStatus.Consolodated)
							{
								message = pageContentItem.GetItemByKey("57397").ToString();
								brokenRule = new BrokenRule() { Code = "638", Description = message, Severity = RuleSeverity.Error };
							}
							else
							{
								message = pageContentItem.GetItemByKey("57395").ToString();
								brokenRule = new BrokenRule() { Code = "637", Description = message, Severity = RuleSeverity.Error };
							}
							// This attribute key is "ProjectId" with a capital P, unlike the
							// "projectId" key CreateTaskTreeBrokenRule uses, so lookups must use
							// the matching case.
							brokenRule.AddAttributes(new Dictionary<string, Guid>()
							{
								{ "ProjectId", args.ProjectId }
							});
							brokenRules.Add(brokenRule);
							// Returns before the tree is saved; any warnings from IsSavable are
							// returned together with this error.
							return brokenRules;
						}
					}
				}
				else
				{
					// Without rollup validation, a failed deleted-assignment check replaces the
					// list with a single 639 error and ends the save.
					if (!_tempDbTaskAssignmentsRepository.ValidateDeletedAssignments(args.ResourceId, args.ProjectId))
					{
						brokenRules = new List<BrokenRule>();
						var pageContentItem = _pageContentNameValueList.GetPageContentStrings(57398);
						brokenRule = new BrokenRule() { Code = "639", Description = pageContentItem.GetItemByKey("57398").ToString(), Severity = RuleSeverity.Error };
						brokenRule.AddAttributes(new Dictionary<string, Guid>()
								{
								{ "ProjectId", args.ProjectId }
								});
						brokenRules.Add(brokenRule);
						_tempDbTasksRepository.ClearErrors(_taskModels.BackgroundProcessId);
						UpdateBackgroundJobStatus(_taskModels.BackgroundProcessId, null, _args.ExecuteInProcess, TaskActivationStatus.Error);
						PublishSavingSatatus(_args.ExecuteInProcess, currentLoggedInUserID, currentSessionId, _args.RequestUri, _args.ProjectId, TaskActivationStatus.Error);
						return brokenRules;
					}
				}

				// Set before Save so the tree's own save can read the request address.
				_tree.RequestUri = args.RequestUri;
				// Persists the merged tree; any exception from here on is handled by the catch
				// blocks below.
				_tree.Save();
				// Runs only after a successful tree save, publishing the assignments gathered in
				// _impactedDependencies during the merge.
				PublishDemandChanges(args);
				// Configurable fields are written after the tree save: non-deleted tasks are saved
				// with metadata errors and warnings ignored, and deleted tasks have their values
				// removed.
				var tasks = GetModifiedTasks().ToList();
				var initializers = GetConfigurableFieldsInitializers(tasks.Where(x => !x.DeleteTask), true);
				new Fields().Set(initializers);
				initializers = GetConfigurableFieldsInitializers(tasks.Where(x => x.DeleteTask), false);
				UDFDataAccess.Delete(initializers);
				// These temporary-store steps run in this order after the entity data is
				// persisted; the session is cleaned up last.
				_tempDbTasksRepository.SaveEffortDistributions(_args.ResourceId, _args.ProjectId);
				_tempDbTasksRepository.SaveOpenTaskRestrictions(_args.ResourceId, _args.ProjectId);
				_tempDbTasksRepository.UpdateTempDBPostSave(_args.ResourceId, _args.ProjectId, _args.ExecuteInProcess);
				_tempDbTasksRepository.CleanupSession(_args.ResourceId, _args.ProjectId);

				// A background run with no errors clears its logged errors, releases its lock and
				// triggers a project rollup.
				if (!_args.ExecuteInProcess)
				{
					if (brokenRules.All(x => x.Severity != RuleSeverity.Error))
					{
						_tempDbTasksRepository.ClearErrors(_taskModels.BackgroundProcessId);
						_tempDbTasksRepository.ReleaseLock(_args.ResourceId, _args.ProjectId);
						_tempDbTasksRepository.RollupProject(_args.ProjectId);
					}
				}

				// SendEmail returns early for in-process runs, so only background saves send mail
				// here.
				SendEmail(brokenRules);
				// An in-process save that finished with only warnings records a Complete
				// activation row using job ID 0.
				if (brokenRules.Any() && _args.ExecuteInProcess)
				{
					if (brokenRules.All(x => x.Severity != RuleSeverity.Error))
					{
						_taskActivationRepository.Insert(_taskModels.BackgroundProcessId, 0, _args.ResourceId, _args.ProjectId, TaskActivationStatus.Complete, false);
					}
				}
				UpdateBackgroundJobStatus(_taskModels.BackgroundProcessId, null, _args.ExecuteInProcess, TaskActivationStatus.Complete);

				// Clears every logged error for the project after a successful save, not just
				// those of this background process.
				_tempDbTasksRepository.ClearAllErrors(_args.ProjectId);

				PublishSavingSatatus(_args.ExecuteInProcess, currentLoggedInUserID, currentSessionId, _args.RequestUri, _args.ProjectId, TaskActivationStatus.Complete);

			}
			catch (Exception ex) when (ex.InnerException != null && ex.InnerException.InnerException != null && ex.InnerException.InnerException is System.Data.SqlClient.SqlException)
			{
				// Drops any warnings collected before the failure, so only the rule built from the
				// exception is returned.
				brokenRules.Clear();
				System.Data.SqlClient.SqlErrorCollection sqlErrors = ((System.Data.SqlClient.SqlException)ex.InnerException.InnerException).Errors;
				// Assumes at least one modified task; its ID is attached to the rule for
				// background runs, and with no modified tasks First throws inside this handler.
				var modifiedTask = GetModifiedTasks().ToList().First();
				for (int sqlErrorIndex = 0; sqlErrorIndex < sqlErrors.Count; sqlErrorIndex++)
				{
					// Stops at the first SQL error numbered 60637 and turns it into rule 637;
					// other SQL error numbers fall through to the generic 60000 rule below.
					if (sqlErrors[sqlErrorIndex].Number == 60637)
					{
						var pageContentItem = _pageContentNameValueList.GetPageContentStrings(57395);
						brokenRule = new BrokenRule() { Code = "637", Description = pageContentItem.GetItemByKey("57395").ToString(), Severity = RuleSeverity.Error };
						// In-process callers receive the project ID, while background runs attach
						// the first modified task's ID so the error log can tie the rule to a
						// task.
						if (_args.ExecuteInProcess)
						{
							brokenRule.AddAttributes(new Dictionary<string, Guid>() { { "ProjectId", args.ProjectId } });
						}
						else
						{
							brokenRule.AddAttributes(new Dictionary<string, Guid>() { { "taskId", modifiedTask.TaskId } });
						}
						brokenRules.Add(brokenRule);
						break;
					}
				}

				if (brokenRules.Any())
				{
					// A recognized SQL error is logged and published only for a background run
					// with rollup validation; otherwise it is just returned.
					if (_args.ValidateRollup && !_args.ExecuteInProcess)
					{
						_tempDbTasksRepository.ClearErrors(_taskModels.BackgroundProcessId);
						SaveBrokenRules(brokenRules);
						UpdateBackgroundJobStatus(_taskModels.BackgroundProcessId, null, _args.ExecuteInProcess, TaskActivationStatus.Error);
						PublishSavingSatatus(_args.ExecuteInProcess, currentLoggedInUserID, currentSessionId, _args.RequestUri, _args.ProjectId, TaskActivationStatus.Error);
					}
					return brokenRules;
				}
				else
				{
					// An unrecognized database failure becomes a 60000 rule carrying the
					// exception's own message.
					brokenRule = new BrokenRule() { Code = "60000", Description = ex.Message.ToString(), Severity = RuleSeverity.Error };
					if (_args.ExecuteInProcess)
					{
						brokenRule.AddAttributes(new Dictionary<string, Guid>() { { "ProjectId", args.ProjectId } });
					}
					else
					{
						brokenRule.AddAttributes(new Dictionary<string, Guid>() { { "taskId", modifiedTask.TaskId } });
					}

					brokenRules.Add(brokenRule);
					// Background runs persist the generic rule and mark the job Error; in-process
					// callers only get it in the return value.
					if (!_args.ExecuteInProcess)
					{
						_tempDbTasksRepository.ClearErrors(_taskModels.BackgroundProcessId);
						SaveBrokenRules(brokenRules);
						UpdateBackgroundJobStatus(_taskModels.BackgroundProcessId, null, _args.ExecuteInProcess, TaskActivationStatus.Error);
						PublishSavingSatatus(_args.ExecuteInProcess, currentLoggedInUserID, currentSessionId, _args.RequestUri, _args.ProjectId, TaskActivationStatus.Error);
					}
					return brokenRules;
				}
			}
			catch
			{
				// Any other exception marks a background job as SavingError and is rethrown with
				// its original stack.
				if (!_args.ExecuteInProcess)
				{
					UpdateBackgroundJobStatus(_taskModels.BackgroundProcessId, null, _args.ExecuteInProcess, TaskActivationStatus.SavingError);
				}
				throw;
			}
			return brokenRules;
		}

		/// <summary>
		/// Updates Background Job records.
		/// </summary>
		/// <param name="backgroundProcessId">The base process of the background job.</param>
		/// <param name="jobId">The job ID (if executing a background job).</param>
		/// <param name="executeInProcess">Executing in process (synchronously) or not? If in process, do not update.</param>
		/// <param name="status">The new status of the background job.</param>
		/// <param name="args">TaskTreeEntityHelperArgs (optional override).</param>
		public void UpdateBackgroundJobStatus(Guid backgroundProcessId, int? jobId, bool executeInProcess, TaskActivationStatus status, TaskTreeEntityHelperArgs args = null)
		{
			// In-process runs have no background job row, so nothing is updated or published.
			if (executeInProcess)
			{
				return;
			}

			// The optional args only choose which resource, session and project the status message
			// goes to; the repository update does not use them.
			if (args == null)
			{
				args = _args;
			}

			// A job ID selects the repository overload that updates that job's row; without one,
			// the process-level overload is used.
			if (jobId.HasValue)
			{
				_taskActivationRepository.Update(backgroundProcessId, (int)jobId, status);
			}
			else
			{
				_taskActivationRepository.Update(backgroundProcessId, status);
			}

			try
			{
				// Publishing happens after the repository update, so a failed publish leaves the
				// new status stored.
				PublishTaskActivationStatus(args, backgroundProcessId, status);
			}
			catch (Exception ex) when (ex.Message?.Equals("Session has expired.", StringComparison.OrdinalIgnoreCase) == true)
			{
			}
			catch (Exception ex)
			{
				// Rethrows with only the message; the original type, stack and inner exception are
				// not carried.
				throw new Exception(ex.Message);
			}
		}

		/// <summary>
		/// Consumes the arguments.
		/// </summary>
		/// <param name="args">TaskTreeEntityHelperArgs.</param>
		private void ConsumeArgs(TaskTreeEntityHelperArgs args)
		{
			args.ArgumentIsNotNull("taskTreeEntityHelperArgs");

			// Copies every caller context entry into the CSLA global context, overwriting existing
			// keys; Save and the publishers later read LoggedInUser, SessionId, Language and
			// CompanyProfile from there.
			if (args.CslaContext != null)
			{
				foreach (var key in args.CslaContext.Keys.Cast<string>())
				{
					if (!Csla.ApplicationContext.GlobalContext.Contains(key))
					{
						Csla.ApplicationContext.GlobalContext.Add(key, args.CslaContext[key]);
					}
					else
					{
						Csla.ApplicationContext.GlobalContext[key] = args.CslaContext[key];
					}
				}
			}

			// Everything below overwrites the fields of any earlier call, which is why calls on
			// one instance must not overlap.
			_args = args;
			_applicationType = string.IsNullOrEmpty(args.ApplicationType) ? "PSO" : args.ApplicationType;
			_resourceInformation = ResourceInformation.GetResourceInformation(args.ResourceId, _resourceInformationRepository);
			_taskModels = _tempDbTasksRepository.Get(args.ResourceId, args.ProjectId);
			// Only tasks present in the staged rows are loaded, so merging and validation cover
			// just the edited part of the project.
			_tree = TaskTreeEntity.GetTasksByChangedTasks(args.ProjectId, _taskModels.Tasks.Select(x => x.TaskId).ToList(), UserInterface.ProjectPlanning);
			// PNDUnit chosen here is later passed to SetEffort, where it selects how effort is
			// converted between hours, days and FTEs.
			_tree.ResourceLevelingSessionId = _taskModels.BackgroundProcessId;
			_tree.PNDUnit = _taskModels.PlanningUnit;
		}

		/// <summary>
		/// Creates a single configurable fields initializer.
		/// </summary>
		/// <param name="entity">UDFEntity.</param>
		/// <param name="entityId">EntityId.</param>
		/// <param name="isNew">Is the UDF sub-entity "NEW"?.</param>
		/// <param name="fieldChanges">List of field changes.</param>
		/// <param name="saveOnValidMetadataCheck">Indicates whether to ignore errors and warning when saving the UDF values.</param>
		/// <returns>UDFDataAccessInitializer.</returns>
		private UDFDataAccessInitializer CreateConfigurableFieldsInitializer(UDFEntity entity, Guid entityId, bool isNew, IEnumerable<ca.IFieldChange> fieldChanges, bool saveOnValidMetadataCheck)
		{
			// One saveOnValidMetadataCheck value drives all three metadata flags together; IsNew
			// comes from the caller, which passes the inverse of EditTask.
			return new UDFDataAccessInitializer
			{
				Entity = entity,
				EntityId = entityId,
				UpdateCalculatedUDFOnSave = true,
				IsNew = isNew,
				ITD = _applicationType.Equals("ITD", StringComparison.OrdinalIgnoreCase),
				ClientSideDelta = UDFDataAccess.ConvertFieldChangesToXml(fieldChanges).ToString(),
				CPTempDBEntityId = _tree.ProjectId,
				GlobalWorkgroupId = _resourceInformation.GlobalWorkgroupId,
				WorkgroupId = _resourceInformation.WorkgroupId,
				ResourceId = _resourceInformation.ResourceId,
				IgnoreMetadataErrors = saveOnValidMetadataCheck,
				IgnoreMetadataWarnings = saveOnValidMetadataCheck,
				SaveOnValidMetadataCheck = saveOnValidMetadataCheck
			};
		}

		/// <summary>
		/// Creates a single broken rule.
		/// </summary>
		/// <param name="rule">Broken rule.</param>
		/// <param name="projectId">Project ID.</param>
		/// <param name="taskId">Task ID.</param>
		/// <param name="taskAssignmentId">Task Assignment ID.</param>
		/// <returns>BrokenRule.</returns>
		private static BrokenRule CreateTaskTreeBrokenRule(BrokenRule rule, Guid projectId, Guid taskId, Guid taskAssignmentId = default(Guid))
		{
			// Adds attributes to the same rule instance it returns; taskAssignmentId defaults to
			// Guid.Empty, which SaveBrokenRules records as item type "T".
			rule.AddAttributes(new Dictionary<string, Guid> { { "projectId", projectId }, { "taskId", taskId }, { "taskAssignmentId", taskAssignmentId } });
			return rule;
		}

		/// <summary>
		/// Creates a list of broken rules.
		/// </summary>
		/// <param name="rule">Csla broken rule.</param>
		/// <param name="projectId">Project ID.</param>
		/// <param name="taskId">Task ID.</param>
		/// <param name="taskAssignmentId">Task Assignment ID.</param>
		/// <returns>Enumeration of broken rules.</returns>
		private static IEnumerable<BrokenRule> CreateTaskTreeBrokenRules(Csla.Rules.BrokenRule rule, Guid projectId, Guid taskId = default(Guid), Guid taskAssignmentId = default(Guid))
		{
			var brokenRules = new List<BrokenRule>();
			// One dictionary instance is shared by every rule built from this CSLA rule.
			var attributes = new Dictionary<string, Guid> { { "projectId", projectId }, { "taskId", taskId }, { "taskAssignmentId", taskAssignmentId } };
			// A metadata rule's description is split on CRLF so each line becomes its own rule
			// with code 510; for example "A\r\nB" yields two rules, and blank lines are kept
			// because StringSplitOptions.None is used.
			if (rule.RuleName.IsRule("metadatarule"))
			{
				brokenRules.AddRange(rule.Description.Split(new[] { "\r\n" }, StringSplitOptions.None).Select(x =>
					{
						var brokenRule = new BrokenRule
						{
							Code = ActivationErrorGeneral.ToString(),
							Description = x,
							OriginProperty = rule.OriginProperty,
							Property = rule.Property
						};
						brokenRule.RuleName = rule.RuleName ?? string.Empty;
						// Severity is converted by numeric value from the CSLA enum, so the two
						// enums must keep matching numbers.
						brokenRule.Severity = (RuleSeverity)rule.Severity;
						brokenRule.AddAttributes(attributes);
						return brokenRule;
					}));
			}
			else
			{
				// For other rules, the code and text are both taken from the description by
				// CPUtilities.ExtractCodeFromMessage.
				CPUtilities.ExtractCodeFromMessage(rule.Description, out var desc, out var code);
				var brokenRule = new BrokenRule()
				{
					Code = code.ToString(),
					Description = desc,
					OriginProperty = rule.OriginProperty,
					Property = rule.Property,
					RuleName = rule.RuleName ?? string.Empty,
					Severity = (RuleSeverity)rule.Severity,
				};
				brokenRule.AddAttributes(attributes);
				brokenRules.Add(brokenRule);
			}
			return brokenRules;
		}

		/// <summary>
		/// Gets an attribute value.
		/// </summary>
		/// <typeparam name="T">Type T.</typeparam>
		/// <param name="attributes">Dictionary of attributes.</param>
		/// <param name="key">Attribute key.</param>
		/// <returns>Attribute Value.</returns>
		private static T GetAttributeValue<T>(IReadOnlyDictionary<string, object> attributes, string key)
		{
			// A missing key or a null value yields default(T); otherwise the value is unboxed
			// directly, so a stored int read as decimal throws InvalidCastException.
			if (!attributes.TryGetValue(key, out var value) || value == null)
			{
				return default(T);
			}

			return (T)value;
		}

		/// <summary>
		/// Gets configurable field broken rules.
		/// </summary>
		/// <returns>A list of broken rules.</returns>
		private IEnumerable<BrokenRule> GetConfigurableFieldBrokenRules()
		{
			// Only non-deleted modified tasks are validated; deleted ones have their field values
			// removed in Save instead.
			var tasks = GetModifiedTasks(x => !x.DeleteTask).ToList();
			// Maps each task ID to Guid.Empty and each assignment ID to its owning task ID; for
			// task T1 with assignment A1 the map holds T1→Empty and A1→T1, and ToDictionary throws
			// if any ID appears twice.
			var map = tasks
				.ToDictionary(x => x.TaskId, x => Guid.Empty)
				.Concat(tasks.SelectMany(x => x.Assignments.Select(ta => new { x.TaskId, TaskAssignmentId = ta.TaskAssignmentId })).ToDictionary(x => x.TaskAssignmentId, x => x.TaskId))
				.ToDictionary(x => x.Key, x => x.Value);

			// Validates only rows that are not drafts or are being activated; for each returned
			// entity ID, an Empty map value marks a task, giving (task=key, assignment=Empty), and
			// otherwise (task=map value, assignment=key).
			return new Fields().Set(GetConfigurableFieldsInitializers(tasks, false, x => !x.Draft || x.Activate, x => !x.Draft || x.Activate))
				.SelectMany(x => x.Value.Select(rule => CreateTaskTreeBrokenRule(rule, _args.ProjectId, map[x.Key] == Guid.Empty ? x.Key : map[x.Key], map[x.Key] != Guid.Empty ? x.Key : map[x.Key])));
		}

		/// <summary>
		/// Gets an enumeration of configurable fields initializers.
		/// </summary>
		/// <param name="items">IEnumerable of TaskModel.</param>
		/// <param name="saveOnValidMetadataCheck">Indicates whether to ignore errors and warning when saving the UDF values.</param>
		/// <param name="taskFilter">Task filter.</param>
		/// <param name="assignmentFilter">Assignment filter.</param>
		/// <returns>IEnumerable of UDFDataAccessInitializer.</returns>
		private IEnumerable<UDFDataAccessInitializer> GetConfigurableFieldsInitializers(IEnumerable<TaskModel> items, bool saveOnValidMetadataCheck = false, Func<TaskModel, bool> taskFilter = null, Func<TaskAssignmentModel, bool> assignmentFilter = null)
		{
			var tasks = items.ToList();

			// Metadata is fetched on every call, using the context language or "E" when none is
			// set.
			UDFMetadataCollection udfMetadata = new UDFMetadataCollection(null).GetMetadata(new UDFMetadataArgs()
			{
				Entity = UDFEntity.Task,
				ResourceId = _resourceInformation.ResourceId,
				Itd = _applicationType.Equals("ITD", StringComparison.OrdinalIgnoreCase),
				Language = (Csla.ApplicationContext.GlobalContext["Language"]?.ToString() ?? "E")
			});
			// When any field has this calculation setting, updated rows get an initializer even
			// without field changes.
			bool hasCalculateOnSaveFormula = udfMetadata.Any(x => x.Calculation == 1 && x.CalculateFrequency == -2);

			// UserAction "I" always yields an initializer; "U" yields one only with field changes
			// or the flag above, and any other value is skipped, so a "U" task with no changes and
			// no such field is left out.
			var taskUdfs = tasks.Where(taskFilter ?? (x => true)).Where(z => z.Attributes.TryGetValue("UserAction", out var actionObject) && !string.IsNullOrEmpty((string)actionObject) && ((((string)actionObject).Equals("U", StringComparison.Ordinal) && (hasCalculateOnSaveFormula || z.FieldChanges.Any())) || ((string)actionObject).Equals("I", StringComparison.Ordinal))).Select(x => CreateConfigurableFieldsInitializer(UDFEntity.Task, x.TaskId, !x.EditTask, x.FieldChanges, saveOnValidMetadataCheck));

			// The task filter does not reach assignments: every assignment of every task passed in
			// is filtered only by assignmentFilter.
			var assignments = tasks.SelectMany(x => x.Assignments).Where(assignmentFilter ?? (x => true));
			var assignmentUdfs = assignments.Where(z => z.Attributes.TryGetValue("UserAction", out var actionObject) && !string.IsNullOrEmpty((string)actionObject) && ((((string)actionObject).Equals("U", StringComparison.Ordinal) && (hasCalculateOnSaveFormula || z.FieldChanges.Any())) || ((string)actionObject).Equals("I", StringComparison.Ordinal))).Select(x => CreateConfigurableFieldsInitializer(UDFEntity.Assignment, x.TaskAssignmentId, !x.EditTask, x.FieldChanges, saveOnValidMetadataCheck));

			// The result is lazy, so the metadata filter and initializer creation run when the
			// caller enumerates it.
			return taskUdfs.Concat(assignmentUdfs);
		}

		/// <summary>
		/// Gets the tasks that have a user action on themselves or on any of their assignments.
		/// </summary>
		/// <param name="filter">Task filter.</param>
		/// <returns>IEnumerable of TaskModel.</returns>
		private IEnumerable<TaskModel> GetModifiedTasks(Func<TaskModel, bool> filter = null)
		{
			// A task counts as modified when it or any of its assignments has a non-empty
			// UserAction; a non-string UserAction value throws InvalidCastException on the cast.
			return _taskModels.Tasks
				.Where(x => (x.Attributes.TryGetValue("UserAction", out var taskAction) && !string.IsNullOrEmpty((string)taskAction))
					|| x.Assignments.Any(y => y.Attributes.TryGetValue("UserAction", out var assignmentAction) && !string.IsNullOrEmpty((string)assignmentAction)))
				.Where(filter ?? (x => true));
		}

		/// <summary>
		/// Gets multiple identity field values from the model attributes.
		/// </summary>
		/// <typeparam name="T">Type T.</typeparam>
		/// <param name="attributes">Model attributes.</param>
		/// <param name="key">Attribute key.</param>
		/// <returns>IEnumerable of IdentityField Type T.</returns>
		private static IEnumerable<IdentityField<T>> GetMultiIdentityFieldValue<T>(IReadOnlyDictionary<string, object> attributes, string key)
		{
			// A missing or empty value yields an empty list, which MapStaticProperties treats as
			// "remove all linked items".
			if (!attributes.TryGetValue(key, out var value) || string.IsNullOrEmpty((string)value))
			{
				return new List<IdentityField<T>>();
			}

			// "g1,g2" becomes two IdentityField values converted by the type's TypeDescriptor
			// converter; the sequence is lazy, so a bad entry throws when the caller runs ToList.
			return value.ToString().Split(',').Select(x => new IdentityField<T>((T)TypeDescriptor.GetConverter(typeof(T)).ConvertFromString(x)));
		}

		/// <summary>
		/// Gets the Entity Framework broken rules on the underlying Task Tree recordset.
		/// </summary>
		/// <returns>IEnumerable of BrokenRule.</returns>
		private IEnumerable<BrokenRule> GetTaskTreeBrokenRules()
		{
			// Rules are collected at three levels: the tree itself with only the project ID, tasks
			// with their task ID, and assignments with both task and assignment IDs.
			if (!_tree.IsSavable || _tree.GetAllBrokenRules().Any())
			{
				return _tree.GetBrokenRules()
						.SelectMany(rule => CreateTaskTreeBrokenRules(rule, _args.ProjectId))
						.Concat(_tree.Tasks
							.Where(x => x.GetAllBrokenRules().Any())
							.SelectMany(x => x.GetAllBrokenRules()
								.Where(tr => !x.AssignmentEntityItems.Any() || (x.AssignmentEntityItems.Any() && !x.AssignmentEntityItems.Any(a => a.GetAllBrokenRules().Any(ar => ar.Equals(tr)))))
								.SelectMany(rule => CreateTaskTreeBrokenRules(rule, _args.ProjectId, x.TaskId))))
						.Concat(_tree.Tasks.SelectMany(x => x.AssignmentEntityItems).Where(x => x.GetAllBrokenRules().Any()).SelectMany(x => x.GetAllBrokenRules().SelectMany(rule => CreateTaskTreeBrokenRules(rule, _args.ProjectId, x.TaskId, x.TaskAssignmentId))));
			}

			// A savable tree with no broken rules anywhere reports none.
			return new List<BrokenRule>();
		}

		/// <summary>
		/// Gets a value indicating whether the recordset is in a valid state to save.
		/// </summary>
		/// <returns>IEnumerable of BrokenRule.</returns>
		private IEnumerable<BrokenRule> IsSavable()
		{
			// Entity rules come first, followed by configurable field rules; both are evaluated
			// lazily when the caller enumerates.
			return GetTaskTreeBrokenRules().Concat(GetConfigurableFieldBrokenRules());
		}

		/// <summary>
		/// Checks if current value is equal to the model value.
		/// </summary>
		/// <typeparam name="T">Entity property type.</typeparam>
		/// <param name="propertyInfo">Entity property info.</param>
		/// <param name="entity">Entity instance.</param>
		/// <param name="modelValue">Model value.</param>
		/// <returns>Return if <typeparamref name="T"/> is changed.</returns>
		private static bool IsValueModified<T>(PropertyInfo propertyInfo, T entity, object modelValue)
			where T : class
		{
			// Reads the current value by reflection and compares it with the model value using the
			// current value's Equals.
			var value = propertyInfo.GetValue(entity);

			// Equals on boxed values is type-sensitive, so a decimal 1 against an int 1 counts as
			// modified.
			if (value != null && modelValue != null && !value.Equals(modelValue)) // case for if one of the values type is object.
			{
				return true;
			}

			// Exactly one null counts as a change; two nulls count as unchanged.
			return (value != null && modelValue == null) || (value == null && modelValue != null);
		}

		/// <summary>
		/// Checks if current value is equal to the model value.
		/// </summary>
		/// <typeparam name="T">Entity property type.</typeparam>
		/// <param name="entityValue">The current entity value.</param>
		/// <param name="modelValue">Model value.</param>
		/// <returns>Return if <typeparamref name="T"/> is changed.</returns>
		private static bool IsValueModified<T>(T entityValue, object modelValue)
			where T : struct
		{
			// The struct is boxed for Equals, so the model value must be the same type; an int
			// entity value against a long model value always reports modified.
			return !entityValue.Equals(modelValue);
		}

		private static bool IsValueModified(string entityValue, string modelValue)
		{
			// Null, empty and whitespace-only strings are treated alike, so null against "  " is
			// unchanged, while "a" against "A" is a change because this comparison is
			// case-sensitive.
			string entityString = string.IsNullOrWhiteSpace(entityValue) ? string.Empty : entityValue;
			string modelString = string.IsNullOrWhiteSpace(modelValue) ? string.Empty : modelValue;
			return !entityString.Equals(modelString, StringComparison.CurrentCulture);
		}

		/// <summary>
		/// Loads the mapping exceptions.
		/// </summary>
		/// <returns>Enumerable of exceptions.</returns>
		private static IEnumerable<string> LoadMappingExceptions<T>()
		{
			// These assignment columns are kept out of dynamic mapping by adding them to the model
			// property names; MapStaticProperties sets them from their own attributes.
			var mappingExceptions = new List<string>();
			if (typeof(T) == typeof(AssignmentEntity))
			{
				mappingExceptions.Add("LoadingMethod");
				mappingExceptions.Add("PerComp");
				mappingExceptions.Add("AppliedDate");
			}

			return mappingExceptions;
		}

		/// <summary>
		/// Maps the model to the dynamic entity properties.
		/// </summary>
		/// <typeparam name="T">Entity type.</typeparam>
		/// <param name="entityType">The albezo entity.</param>
		/// <param name="model">The Model.</param>
		/// <param name="entity">The Entity.</param>
		/// <param name="viewInfoRepository">IViewInfoRepository.</param>
		private void MapDynamicProperties<T>(AlbezoEntity entityType, PPWBaseModel model, T entity,
			IViewInfoRepository viewInfoRepository)
			where T : class
		{
			var exceptions = LoadMappingExceptions<T>();

			// Cached per model type, so the exception list added is the one in use on the first
			// call for that type.
			var modelPropertyNames = _modelPropertyNames.GetOrAdd(model.GetType(), t => model.GetType().GetProperties().Select(x => x.Name).Union(exceptions).ToList());

			var entityPropertyInfo = _entityPropertyInfo.GetOrAdd(entity.GetType(), t => entity.GetType().GetProperties().Where(x => x.CanWrite).ToDictionary(x => x.Name, x => x));

			// Map each property by name between the model and the entity.
			var map = _modelToEntityMap.GetOrAdd(entityType, e => viewInfoRepository.GetColumnInfo(entityType).Where(x => x.BOPropertyName != null && x.UseForView && !x.IsConfigurableField && !modelPropertyNames.Contains(x.ColumnName, StringComparer.OrdinalIgnoreCase)).ToDictionary(x => x.ColumnName, x => x.BOPropertyName));

			// Only attributes whose key is a mapped column and whose target property exists and is
			// writable are mapped; the rest are ignored.
			var values = model.Attributes.Where(x => map.ContainsKey(x.Key) && entityPropertyInfo.ContainsKey(map[x.Key])).Select(x => new { ModelName = x.Key, ModelValue = x.Value, PropertyInfo = entityPropertyInfo[map[x.Key]] });

			foreach (var entityPropertyValues in values)
			{
				var propertyType = entityPropertyValues.PropertyInfo.PropertyType;

				// Identity properties take their value from the attribute named after the column
				// plus "Id", not from the column's own value.
				if (propertyType.IsGenericType && propertyType.GetGenericTypeDefinition() == typeof(IdentityField<>))
				{
					model.Attributes.TryGetValue($"{entityPropertyValues.ModelName}Id", out var modelValue);
					// Expects the identity field's type argument to be a generic type itself and
					// uses its first argument; a non-generic argument makes the indexer throw.
					var internalType = propertyType.GetGenericArguments()[0].GenericTypeArguments[0];
					// A missing value for a value-type ID becomes that type's default, so the
					// identity field still gets constructed.
					if (modelValue == null && internalType.IsValueType)
						modelValue = Activator.CreateInstance(internalType);
					var identityField = Activator.CreateInstance(propertyType, new[] { modelValue });
					var currentValue = entityPropertyValues.PropertyInfo.GetValue(entity);
					// Writes only when the Id values differ or exactly one side is null, so
					// unchanged identities do not mark the entity dirty.
					if ((currentValue != null && identityField != null && !currentValue.GetPropertyValue(nameof(IdentityField<object>.Id)).Equals(identityField.GetPropertyValue(nameof(IdentityField<object>.Id)))) || ((currentValue != null && identityField == null) || (currentValue == null && identityField != null)))
					{
						entityPropertyValues.PropertyInfo.SetValue(entity, Convert.ChangeType(identityField, entityPropertyValues.PropertyInfo.PropertyType));
					}
				}
				else if (propertyType == typeof(SmartDate))
				{
					// A null model value becomes default SmartDate; a non-null value must be a
					// boxed DateTime, or the cast throws.
					var smartDateValue = entityPropertyValues.ModelValue == null ? default(SmartDate) : (SmartDate)((DateTime)entityPropertyValues.ModelValue);

					if (IsValueModified(entityPropertyValues.PropertyInfo, entity, smartDateValue))
					{
						entityPropertyValues.PropertyInfo.SetValue(entity, Convert.ChangeType(smartDateValue, entityPropertyValues.PropertyInfo.PropertyType));
					}
				}
				else if (propertyType == typeof(SmartDate?))
				{
					var smartDateValue = entityPropertyValues.ModelValue == null ? default(SmartDate?) : (SmartDate?)((DateTime)entityPropertyValues.ModelValue);

					if (IsValueModified(entityPropertyValues.PropertyInfo, entity, smartDateValue))
					{
						// A null nullable date is set directly, because Convert.ChangeType cannot
						// produce a null.
						if (smartDateValue == null)
						{
							entityPropertyValues.PropertyInfo.SetValue(entity, null);
						}
						else
						{
							entityPropertyValues.PropertyInfo.SetValue(
								entity,
								Convert.ChangeType(
									smartDateValue, Nullable.GetUnderlyingType(entityPropertyValues.PropertyInfo.PropertyType)
													?? entityPropertyValues.PropertyInfo.PropertyType));
						}
					}
				}
				else if (IsValueModified(entityPropertyValues.PropertyInfo, entity, entityPropertyValues.ModelValue))
				{
					// Other properties are written through Convert.ChangeType to the property
					// type; a value that cannot convert throws.
					entityPropertyValues.PropertyInfo.SetValue(entity, Convert.ChangeType(entityPropertyValues.ModelValue, entityPropertyValues.PropertyInfo.PropertyType));
				}
			}
		}

		/// <summary>
		/// Customizations for mapping an assignment.
		/// </summary>
		/// <param name="entityType">The albezo entity.</param>
		/// <param name="model">The model.</param>
		/// <param name="entity">Th entity.</param>
		/// <param name="viewInfoRepository">IViewInfoRepository.</param>
		/// <param name="planningUnit">PNDUnit.</param>
		private void MapEntity(AlbezoEntity entityType, PPWBaseModel model, AssignmentEntity entity, IViewInfoRepository viewInfoRepository, PNDUnit planningUnit)
		{
			// Dynamic mapping runs first, so static mapping overrides any property both touch.
			MapDynamicProperties(entityType, model, entity, viewInfoRepository);

			MapStaticProperties(model, entity, planningUnit);
		}

		/// <summary>
		/// Customizations for mapping a task.
		/// </summary>
		/// <param name="entityType">The albezo entity.</param>
		/// <param name="model">The model.</param>
		/// <param name="entity">Th entity.</param>
		/// <param name="viewInfoRepository">IViewInfoRepository.</param>
		/// <param name="planningUnit">PNDUnit.</param>
		private void MapEntity(AlbezoEntity entityType, PPWBaseModel model, TaskEntity entity, IViewInfoRepository viewInfoRepository, PNDUnit planningUnit)
		{
			MapDynamicProperties(entityType, model, entity, viewInfoRepository);

			MapStaticProperties(model, entity, planningUnit);
		}

		/// <summary>
		/// Maps the static properties for an assignment.
		/// </summary>
		/// <param name="model">Assignment model.</param>
		/// <param name="entity">Assignment entity.</param>
		/// <param name="planningUnit">PlanningUnit.</param>
		private static void MapStaticProperties(PPWBaseModel model, AssignmentEntity entity, PNDUnit planningUnit)
		{
			// Set without comparison and before SetEffort, which divides and multiplies by it.
			entity.ConversionToDay = GetAttributeValue<decimal>(model.Attributes, "ConversionToDay");

			// Only the date part is compared and stored, so a model time of 10:00 on the same day
			// leaves the entity untouched.
			if (IsValueModified(entity.PlannedStart.Date, model.PlannedStart.Date))
			{
				entity.PlannedStart = model.PlannedStart.Date;
			}

			if (IsValueModified(entity.PlannedFinish.Date, model.PlannedFinish.Date))
			{
				entity.PlannedFinish = model.PlannedFinish.Date;
			}

			if (IsValueModified(entity.Duration, model.Duration))
			{
				entity.Duration = model.Duration;
			}

			// WorkingDays is set here before SetEffort, which divides by it to get FTEs.
			if (IsValueModified(entity.WorkingDays, Convert.ToInt32(model.Duration)))
			{
				entity.WorkingDays = model.Duration;
			}

			// Only new assignments take their resource from the attributes; existing ones keep
			// their resource.
			if (!model.EditTask)
			{
				entity.Resource = new IdentityField<Guid>(
					GetAttributeValue<Guid>(model.Attributes, "ResourceId"),
					GetAttributeValue<string>(model.Attributes, "Resource"));
			}

			SetEffort(model, entity, planningUnit);

			// A missing attribute gives DateTime.MinValue, which is stored when it differs from
			// the entity's date.
			var forecastStart = GetAttributeValue<DateTime>(model.Attributes, "ForecastStart");
			if (IsValueModified(entity.ForecastStart.Date, forecastStart))
			{
				entity.ForecastStart = forecastStart;
			}

			var forecastFinish = GetAttributeValue<DateTime>(model.Attributes, "ForecastFinish");
			if (IsValueModified(entity.ForecastFinish.Date, forecastFinish))
			{
				entity.ForecastFinish = GetAttributeValue<DateTime>(model.Attributes, "ForecastFinish");
			}

			// The attribute must hold a boxed byte; any other numeric type throws on unboxing
			// before the enum cast.
			var loadingMethod = (LoadingMethod)GetAttributeValue<byte>(model.Attributes, "LoadingMethodId");

			if (IsValueModified(entity.LoadingMethod, loadingMethod))
			{
				entity.LoadingMethod = loadingMethod;
			}

			var percentComplete = GetAttributeValue<decimal>(model.Attributes, "PerComp");

			// A null entity value compares as 0, so null against a model value of 0 is not a
			// change.
			if (IsValueModified(entity.PercentComplete.GetValueOrDefault(), percentComplete))
			{
				entity.PercentComplete = percentComplete;
			}

			var billingRoleEffectiveDate = GetAttributeValue<DateTime?>(model.Attributes, "AppliedDate");

			// Only a default DateTime value skips the assignment; a missing attribute gives null,
			// which compares unequal and is converted as well.
			if (billingRoleEffectiveDate != default(DateTime))
			{
				entity.BillingRoleEffectiveDate = (SmartDate)billingRoleEffectiveDate;
			}

			var deleted = GetAttributeValue<bool>(model.Attributes, "Deleted");

			if (IsValueModified(entity.Deleted, deleted))
			{
				entity.Deleted = deleted;
			}
		}

		/// <summary>
		/// Maps the static properties for a task.
		/// </summary>
		/// <param name="taskModel">Task model.</param>
		/// <param name="entity">Task entity.</param>
		/// <param name="planningUnit">PlanningUnit.</param>
		private static void MapStaticProperties(PPWBaseModel taskModel, TaskEntity entity, PNDUnit planningUnit)
		{
			// Draft is compared and set first; later Activate is set from the model too, and both
			// drive which tasks are validated and emailed.
			if (IsValueModified(entity.Draft, taskModel.Draft))
			{
				entity.Draft = taskModel.Draft;
			}

			if (IsValueModified(entity.Name, taskModel.Name))
			{
				entity.Name = taskModel.Name;
			}

			if (IsValueModified(entity.PlannedStart.Date, taskModel.PlannedStart.Date))
			{
				entity.PlannedStart = taskModel.PlannedStart.Date;
			}

			if (IsValueModified(entity.PlannedFinish.Date, taskModel.PlannedFinish.Date))
			{
				entity.PlannedFinish = taskModel.PlannedFinish.Date;
			}

			if (IsValueModified(entity.Duration, taskModel.Duration))
			{
				entity.Duration = taskModel.Duration;
			}

			if (IsValueModified(entity.WBS, taskModel.WBS))
			{
				entity.WBS = taskModel.WBS;
			}

			if (IsValueModified(entity.WorkingDays, Convert.ToInt32(taskModel.Duration)))
			{
				entity.WorkingDays = taskModel.Duration;
			}

			if (IsValueModified(entity.Activate, taskModel.Activate))
			{
				entity.Activate = taskModel.Activate;
			}

			SetEffort(taskModel, entity, planningUnit);

			// Links listed engagement products not already present, then removes those no longer
			// listed; with IDs {A,B} and existing {B,C}, A is added and C removed.
			var engagementProducts = GetMultiIdentityFieldValue<Guid>(taskModel.Attributes, "EngagementProductId").ToList();
			if (engagementProducts.Any())
			{
				foreach (var engagementProduct in engagementProducts.Where(x => entity.TaskEngagementProductItems.All(taskEngagementProductEntity => taskEngagementProductEntity.EngagementProductId.Id != x.Id)))
				{
					entity.TaskEngagementProductItems.NewItem().EngagementProductId = engagementProduct;
				}
			}

			// Runs even when the attribute is empty, which removes every linked engagement
			// product.
			RemoveItems(entity.TaskEngagementProductItems, entity.TaskEngagementProductItems.Where(x => engagementProducts.All(product => product.Id != x.EngagementProductId.Id)));

			var products = GetMultiIdentityFieldValue<Guid>(taskModel.Attributes, "ProductId").ToList();
			if (products.Any())
			{
				foreach (var product in products.Where(x => entity.ProductAssociateItems.All(productAssociateEntity => productAssociateEntity.ProductId.Id != x.Id)))
				{
					entity.ProductAssociateItems.NewItem().ProductId = product;
				}
			}

			// Same add-then-remove reconciliation for products; an empty ProductId attribute
			// removes every product link.
			RemoveItems(entity.ProductAssociateItems, entity.ProductAssociateItems.Where(x => products.All(product => product.Id != x.ProductId.Id)));
		}

		/// <summary>
		/// Merges the assignments.
		/// </summary>
		/// <param name="assignmentEntityList">AssignmentEntityList.</param>
		/// <param name="assignments">IEnumerable of TaskAssignmentModel.</param>
		private void MergeAssignments(AssignmentEntityList assignmentEntityList, IEnumerable<TaskAssignmentModel> assignments)
		{
			foreach (var assignment in assignments)
			{
				// Assignments without a UserAction are left exactly as loaded.
				if (assignment.Attributes.TryGetValue("UserAction", out var action) && !string.IsNullOrEmpty((string)action))
				{
					// Edits and IDs already in the list reuse the existing entity; anything else
					// gets a new item, and an edit whose ID is not found yields null and is
					// skipped.
					var assignmentEntity = assignment.EditTask || assignmentEntityList.FindAssignment(assignment.TaskAssignmentId) != null ? assignmentEntityList.FindAssignment(assignment.TaskAssignmentId) : assignmentEntityList.NewItem();

					if (assignmentEntity != null)
					{
						if (!assignment.EditTask)
						{
							// New items take the model's assignment ID so later lookups and the
							// configurable field initializers refer to the same ID.
							assignmentEntity.TaskAssignmentId = assignment.TaskAssignmentId;
						}

						assignmentEntity.TaskRestriction = assignment.TaskRestriction;

						MapEntity(AlbezoEntity.Assignment, assignment, assignmentEntity, _viewInfoRepository, _tree.PNDUnit);
					}
				}
			}
		}

		/// <summary>
		/// Merges the dependencies.
		/// </summary>
		/// <param name="taskEntity">TaskEntity.</param>
		/// <param name="predecessors">Predecessor List.</param>
		private void MergeDependencies(TaskEntity taskEntity, string predecessors)
		{
			var dependencies = taskEntity.DependencyItems;

			// Maps each staged task's numeric Id to its TaskId, so predecessor references use the
			// numbers shown to the user; a duplicate numeric Id throws.
			var taskMap = _taskModels.Tasks.ToDictionary(x => x.Id, x => x.TaskId);

			// Each entry is an optional number, an optional type and an optional signed lag at the
			// end; "3SS-1" means row 3, start-to-start, lag -1.
			var pattern = @"^(?<TaskId>\d+)?(?<DependencyType>FS|SF|SS|FF)?(?<Lag>[+\-]\d+$)?";
			var regex = new Regex(pattern);

			// "3FS+2,5" yields row 3 finish-to-start lag 2 and row 5 finish-to-start lag 0; an
			// entry without a number throws FormatException, and an unknown row number throws
			// KeyNotFoundException.
			var abc = (predecessors ?? string.Empty).Split(',').Where(x => !string.IsNullOrEmpty(x)).Select(x =>
			{
				var match = regex.Match(x);
				return new
				{
					TaskId = taskMap[Convert.ToInt32(match.Groups["TaskId"].Value)],
					DependencyType = match.Groups["DependencyType"].Value switch
					{
						"SF" => DependencyType.StartToFinish,
						"SS" => DependencyType.StartToStart,
						"FF" => DependencyType.FinishToFinish,
						_ => DependencyType.FinishToStart
					},
					Lag = match.Groups["Lag"].Success ? Convert.ToInt32(match.Groups["Lag"].Value) : 0
				};
			}).ToList();
			// Removes existing dependencies whose predecessor is no longer listed; null or empty
			// predecessors remove them all.
			RemoveItems(dependencies, dependencies.Where(dependencyEntity => abc.All(dependency => dependency.TaskId != dependencyEntity.PredecessorTask.Id)));

			foreach (var dependency in abc)
			{
				// Dependencies are keyed by predecessor task, so one already present is updated in
				// place rather than duplicated.
				var dependencyEntity = dependencies.FirstOrDefault(x => x.PredecessorTask.Id == dependency.TaskId);

				if (dependencyEntity == null)
				{
					dependencyEntity = dependencies.NewItem();

					// New dependencies always point into the same project and use task scope.
					dependencyEntity.PredecessorProject = new IdentityField<Guid>(_tree.ProjectId);
					dependencyEntity.PredecessorTask = new IdentityField<Guid>(dependency.TaskId);
					dependencyEntity.DependencyScope = DependencyScope.Task;
				}

				dependencyEntity.DependencyType = dependency.DependencyType;
				dependencyEntity.Lag = dependency.Lag;
				dependencyEntity.MoveAffectedTaskDate = true; // must always be true until this is exposed to the user.
				dependencyEntity.AffectedTaskCanStartAnyTime = false; // must always be false until this is exposed to the user.
				dependencyEntity.SendNotification = true; // must always be true until this is exposed to the user.

				// Every dependency of a non-draft task adds all of the task's assignment IDs; the
				// set keeps each ID once.
				if (!taskEntity.Draft)
				{
					foreach (var affectedTaskAssignment in taskEntity.AssignmentEntityItems.Select(x => x.TaskAssignmentId))
					{
						_impactedDependencies.Add(affectedTaskAssignment);
					}
				}
			}
		}

		/// <summary>
		/// Merges the model with the entity.
		/// </summary>
		/// <param name="filter">Task filter.</param>
		private void MergeTasks(Func<TaskModel, bool> filter)
		{
			// Filtered for only the changed tasks and their assignments.
			var tasks = GetModifiedTasks(filter).ToList();

			// Delete all tasks and their assignment items.
			RemoveItems(_tree.Tasks, tasks.Where(x => x.DeleteTask).Join(_tree.Tasks, taskModel => taskModel.TaskId, taskEntity => taskEntity.TaskId, (taskModel, taskEntity) => taskEntity));

			// Update all tasks and their assignment items.
			MergeTasks(_tree.Tasks, tasks.Where(x => !x.DeleteTask));
		}

		/// <summary>
		/// Merges the tasks including assignments and dependencies.
		/// </summary>
		/// <param name="taskEntityList">TaskEntityList.</param>
		/// <param name="tasks">IEnumerable of TaskModel.</param>
		private void MergeTasks(TaskEntityList taskEntityList, IEnumerable<TaskModel> tasks)
		{
			foreach (var task in tasks)
			{
				// A null lookup returns from the method, so tasks after it in the sequence are not
				// merged.
				var taskEntity = task.EditTask || (taskEntityList.FindTask(task.TaskId) != null) ? taskEntityList.FindTask(task.TaskId) : taskEntityList.NewItem(task.TaskId, task.Id);

				if (taskEntity == null)
				{
					return;
				}

				// The task's own fields are mapped before its assignments, dependencies and
				// effort-dependent children are touched.
				MapEntity(AlbezoEntity.Task, task, taskEntity, _viewInfoRepository, _tree.PNDUnit);

				// Delete assignments.
				RemoveItems(taskEntity.AssignmentEntityItems, task.Assignments.Where(x => x.DeleteTask).Join(taskEntity.AssignmentEntityItems, assignmentModel => new { identityType = assignmentModel.Resource.Id, taskAssignmentId = assignmentModel.TaskAssignmentId }, assignmentEntity => new { identityType = assignmentEntity.Resource.Id, taskAssignmentId = assignmentEntity.TaskAssignmentId }, (assignmentModel, assignmentEntity) => assignmentEntity));

				// Update assignments.
				MergeAssignments(taskEntity.AssignmentEntityItems, task.Assignments.Where(x => !x.DeleteTask));

				// Runs for every merged task, so a task whose Predecessors is null loses all its
				// dependencies.
				MergeDependencies(taskEntity, task.Predecessors);
			}
		}

		/// <summary>
		/// Mergest the model and entity on the temp db.
		/// </summary>
		private void MergeTempDbData()
		{
			// Draft tasks are merged with validation bypassed, then validation is restored before
			// non-draft tasks are merged and checked.
			_tree.BypassValidation = true;
			MergeTasks(x => x.Draft);
			_tree.BypassValidation = false;
			MergeTasks(x => !x.Draft);
		}

		/// <summary>
		/// Publishes any changes to demand on save(s).
		/// </summary>
		/// <param name="args">TaskTreeEntityHelperArgs.</param>
		private void PublishDemandChanges(TaskTreeEntityHelperArgs args)
		{
			// Each impacted assignment ID becomes one Modify demand change of the task activation
			// type.
			DemandChangePublisher.PublishDemandChanges(args.ResourceId, args.SessionId, args.RequestUri, _impactedDependencies.Select(x => new DemandChange(ChangeType.Modify, x)).ToList(), DemandType.TaskActivation);
		}

		private void PublishTaskActivationStatus(TaskTreeEntityHelperArgs args, Guid backgroundProcessId, TaskActivationStatus status)
		{
			// Context values default to "PSO" and "E" when absent, matching the defaults used
			// elsewhere in this class.
			_publisherFactory.Get(_messagePublisherFactory, _taskActivationRepository, args.ResourceId, args.SessionId, args.RequestUri, new TaskActivationStatusPublisherArgs()
			{
				CompanyProfile = Csla.ApplicationContext.GlobalContext["CompanyProfile"]?.ToString() ?? "PSO",
				Language = Csla.ApplicationContext.GlobalContext["Language"]?.ToString() ?? "E",
				BackgroundProcessId = backgroundProcessId,
				ProjectId = args.ProjectId,
				ResourceId = args.ResourceId,
				Status = status
			}).Publish();
		}

		/// <summary>
		/// Removes Matching Items from a Collection.
		/// </summary>
		/// <typeparam name="T">Type T.</typeparam>
		/// <param name="list">List of Type T.</param>
		/// <param name="items">IEnumerable of Items.</param>
		private static void RemoveItems<T>(ICollection<T> list, IEnumerable<T> items)
		{
			// Snapshots the items first, because callers pass queries over the same collection and
			// removal would otherwise change the sequence being enumerated.
			foreach (T item in items.ToList())
			{
				list.Remove(item);
			}
		}

		/// <summary>
		/// Maps broken rules to errorlog and saves it to the database.
		/// </summary>
		/// <param name="brokenRules">Broken rules from validate.</param>
		private void SaveBrokenRules(IEnumerable<BrokenRule> brokenRules)
		{
			var brokenRuleList = brokenRules.ToList();
			// In-process runs log only non-errors and background runs log only errors; for
			// example, one warning plus one error in process logs nothing, while a background run
			// logs just the error.
			var actionToExecute = _args.ExecuteInProcess ? new Func<BrokenRule, bool>(x => x.Severity != RuleSeverity.Error) :
						new Func<BrokenRule, bool>(x => x.Severity == RuleSeverity.Error);
			//dont add any other messages once you have one error in transactions
			if (_args.ExecuteInProcess)
			{
				// In process, a single error suppresses every other message.
				if (brokenRuleList.Any(x => x.Severity == RuleSeverity.Error))
					return;
			}
			brokenRuleList = brokenRuleList.Where(actionToExecute).ToList();

			if (!brokenRuleList.Any())
			{
				return;
			}

			_errorLogRepository.Insert(brokenRuleList.Select(x =>
			{
				var taskId = Guid.Empty;
				var taskAssignmentId = Guid.Empty;
				// A non-numeric code, such as an empty one, is logged as -9.
				if (!int.TryParse(x.Code, out int codeInt))
				{
					codeInt = -9;
				}
				string type;
				// Errors are logged as "F", warnings as "W" and other severities with an empty
				// type.
				switch (x.Severity)
				{
					case RuleSeverity.Error: type = "F"; break;
					case RuleSeverity.Warning: type = "W"; break;
					default: type = string.Empty; break;
				}

				// Only lowercase "taskId" and "taskAssignmentId" keys are read; rules that carry
				// only "ProjectId" are logged with Guid.Empty item IDs.
				if (x.Attributes.TryGetValue("taskId", out var taskIdObject))
				{
					taskId = (Guid)taskIdObject;
				}

				if (x.Attributes.TryGetValue("taskAssignmentId", out var taskAssignmentIdObject))
				{
					taskAssignmentId = (Guid)taskAssignmentIdObject;
				}

				return new ErrorLogDTO
				{
					CreatedBy = _args.ResourceId,
					ErrorCode = codeInt,
					ErrorMessage = x.Description,
					ErrorType = type,
					ItemId = taskId,
					ItemType = taskAssignmentId.Equals(Guid.Empty) ? "T" : "TA",
					ProcessId = _taskModels.BackgroundProcessId,
					Source = "PPW",
					SubItemId = taskAssignmentId,
				};
			}));
		}

		/// <summary>
		/// Sends out an email with broken rules to the current user.
		/// </summary>
		/// <param name="failedRules">List of broken rules.</param>
		private void SendEmail(IEnumerable<BrokenRule> failedRules)
		{
			// No mail for in-process runs, nor when every modified task is a draft that is not
			// being activated.
			if (_args.ExecuteInProcess || !GetModifiedTasks(x => !x.Draft || x.Activate).Any())
			{
				return;
			}

			// Only errors are listed; with none, the body carries the success text instead.
			var brokenRuleList = failedRules.Where(x => x.Severity == RuleSeverity.Error).ToList();

			var emailAddressId = new Guid("B4DB1BDB-0DCC-4985-894C-7288DB5123CC");

			// Both context values are read without a null check, so Language and CompanyProfile
			// must be present in the context.
			var taskActivationEntity = _taskActivationRepository.Get(_taskModels.BackgroundProcessId, Csla.ApplicationContext.GlobalContext["Language"].ToString(), Csla.ApplicationContext.GlobalContext["CompanyProfile"].ToString());
			var pageContentValues = _pageContentNameValueList.GetPageContentStrings(56710, 56711, 56712, 56714, 56794);
			// Mail is skipped when there is no activation record or its email notification is
			// turned off.
			if (taskActivationEntity == null || !taskActivationEntity.EmailNotification)
			{
				return;
			}
			string projectName = Albezo.CommonServices.Shared.CommandObjects.GetDescriptionCommand.GetProjectName(_args.ProjectId).Description;

			// The capacity is only an estimate sized from the error count; the builder grows as
			// needed.
			var emailBodyStringBuilder = new StringBuilder(brokenRuleList.Count * 50 + 200);

			if (brokenRuleList.Any())
			{
				emailBodyStringBuilder.AppendLine(pageContentValues.GetItemByKey("56712").ToString());

				// Lists each task named by an error's taskId once, sorted by name; errors without
				// a taskId, or for tasks not in the staged rows, add no line.
				foreach (var taskName in brokenRuleList.Where(brokenRule => brokenRule.Attributes.ContainsKey("taskId"))
					.Join((IEnumerable<TaskModel>)_taskModels.Tasks, brokenRule => (Guid)brokenRule.Attributes["taskId"], taskModel => taskModel.TaskId,
						(brokenRule, taskModel) => taskModel.Name).Distinct().OrderBy(taskName => taskName))
				{
					emailBodyStringBuilder.AppendLine(taskName);
				}
			}
			else
			{
				emailBodyStringBuilder.AppendLine(pageContentValues.GetItemByKey("56711").ToString());
			}

			var siteSettings = _serverSettingsInfoRepository.Get();
			// The anchor links to the project using the server's enterprise address and the
			// project ID, with text from content item 56794.
			var link = $"<a href={siteSettings.EnterpriseURL}{"/?&entityId={"}{_args.ProjectId}{"}&qlink=PRJ>"}{pageContentValues.GetItemByKey("56794")}{"</a>"}";

			// A "|" separates the body text from the link.
			emailBodyStringBuilder.Append($"|{link}");

			var subject = pageContentValues.GetPageContentValue("56710", projectName);

			var notification = new EmailNotification
			{
				Subject = subject,
				Body = emailBodyStringBuilder.ToString(),
				FromAddress = _resourceInformation.EmailAddress,
				NotificationId = emailAddressId
			};
			// Sent from and to the current resource's own address.
			notification.ToAddress.Add(_resourceInformation.EmailAddress);

			_emailNotificationRepository.Create(notification);
		}

		/// <summary>
		/// Sets the effort based on planning unit.
		/// </summary>
		/// <param name="model">Assignment model.</param>
		/// <param name="entity">Assignment entity.</param>
		/// <param name="planningUnit">PlanningUnit.</param>
		private static void SetEffort(PPWBaseModel model, AssignmentEntity entity, PNDUnit planningUnit)
		{
			// Planned effort arrives in the planning unit, is stored there, and the other two
			// units are derived; RemainEffort is stored only in the unit-specific remaining field.
			var remainEffort = GetAttributeValue<decimal>(model.Attributes, "RemainEffort");

			switch (planningUnit)
			{
				case PNDUnit.Hours:
					var newPlannedHours = model.PlannedEffort;

					if (IsValueModified(entity.PlannedHours, newPlannedHours))
					{
						entity.PlannedHours = newPlannedHours;
					}

					// Hours to days divides by ConversionToDay and days to FTEs by WorkingDays,
					// with 0 when a divisor is not positive; 80 hours at 8 per day over 5 days
					// gives 10 days and 2 FTEs.
					var newPlannedDays = entity.ConversionToDay > 0 ? newPlannedHours / entity.ConversionToDay : 0;
					var newPlannedFtes = entity.WorkingDays > 0 ? newPlannedDays / entity.WorkingDays : 0;

					if (IsValueModified(entity.PlannedDays, newPlannedDays))
					{
						entity.PlannedDays = newPlannedDays;
					}

					if (IsValueModified(entity.PlannedFTEs, newPlannedFtes))
					{
						entity.PlannedFTEs = newPlannedFtes;
					}

					if (IsValueModified(entity.RemainingHours, remainEffort))
					{
						entity.RemainingHours = remainEffort;
					}

					break;
				case PNDUnit.Days:
					var newPlannedDays2 = model.PlannedEffort;

					if (IsValueModified(entity.PlannedDays, model.PlannedEffort))
					{
						entity.PlannedDays = newPlannedDays2;
					}

					// Days to hours multiplies by ConversionToDay, so a conversion of 0 gives 0
					// hours; 10 days at 8 per day over 5 working days gives 80 hours and 2 FTEs.
					var newPlannedHours2 = newPlannedDays2 * entity.ConversionToDay;
					var newPlannedFtes1 = entity.WorkingDays > 0 ? newPlannedDays2 / entity.WorkingDays : 0;

					if (IsValueModified(entity.PlannedHours, newPlannedHours2))
					{
						entity.PlannedHours = newPlannedHours2;
					}

					if (IsValueModified(entity.PlannedFTEs, newPlannedFtes1))
					{
						entity.PlannedFTEs = newPlannedFtes1;
					}

					if (IsValueModified(entity.RemainingDays.GetValueOrDefault(), remainEffort))
					{
						entity.RemainingDays = remainEffort;
					}

					break;
				case PNDUnit.Ftes:
					var newPlannedFtes2 = model.PlannedEffort;

					if (IsValueModified(entity.PlannedFTEs, model.PlannedEffort))
					{
						entity.PlannedFTEs = newPlannedFtes2;
					}

					// FTEs to days multiplies by WorkingDays, then by ConversionToDay for hours; 2
					// FTEs over 5 days at 8 per day gives 10 days and 80 hours.
					var newPlannedDays3 = newPlannedFtes2 * entity.WorkingDays;
					var newPlannedHours3 = newPlannedDays3 * entity.ConversionToDay;

					if (IsValueModified(entity.PlannedDays, newPlannedDays3))
					{
						entity.PlannedDays = newPlannedDays3;
					}

					if (IsValueModified(entity.PlannedHours, newPlannedHours3))
					{
						entity.PlannedHours = newPlannedHours3;
					}

					if (IsValueModified(entity.RemainingFTEs.GetValueOrDefault(), remainEffort))
					{
						entity.RemainingFTEs = remainEffort;
					}

					break;

				default:
					// Only Hours, Days and Ftes are handled; any other unit throws.
					throw new ArgumentOutOfRangeException(nameof(planningUnit), planningUnit, null);
			}
		}

		/// <summary>
		/// Sets the effort based on pnd unit.
		/// </summary>
		/// <param name="model">Task model.</param>
		/// <param name="entity">Task entity.</param>
		/// <param name="planningUnit">PlanningUnit.</param>
		private static void SetEffort(PPWBaseModel model, TaskEntity entity, PNDUnit planningUnit)
		{
			// Same conversions as the assignment overload, using the task entity's current
			// ConversionToDay; the assignment effort read here is always stored in hours.
			var remainEffort = GetAttributeValue<decimal>(model.Attributes, "AssignmentPlannedEffort");

			switch (planningUnit)
			{
				case PNDUnit.Hours:
					var newPlannedHours = model.PlannedEffort;

					if (IsValueModified(entity.PlannedHours, newPlannedHours))
					{
						entity.PlannedHours = newPlannedHours;
					}
					var newPlannedDays = entity.ConversionToDay > 0 ? newPlannedHours / entity.ConversionToDay : 0;
					var newPlannedFtes = entity.WorkingDays > 0 ? newPlannedDays / entity.WorkingDays : 0;
					if (IsValueModified(entity.PlannedDays, newPlannedDays))
					{
						entity.PlannedDays = newPlannedDays;
					}

					if (IsValueModified(entity.PlannedFTEs, newPlannedFtes))
					{
						entity.PlannedFTEs = newPlannedFtes;
					}

					if (IsValueModified(entity.AssignmentPlannedHours, remainEffort))
					{
						entity.AssignmentPlannedHours = remainEffort;
					}

					break;
				case PNDUnit.Days:
					var newDays = model.PlannedEffort;

					if (IsValueModified(entity.PlannedDays, model.PlannedEffort))
					{
						entity.PlannedDays = newDays;
					}

					var newPlannedHours2 = newDays * entity.ConversionToDay;
					var newPlannedFtes1 = entity.WorkingDays > 0 ? newDays / entity.WorkingDays : 0;

					if (IsValueModified(entity.PlannedHours, newPlannedHours2))
					{
						entity.PlannedHours = newPlannedHours2;
					}

					if (IsValueModified(entity.PlannedFTEs, newPlannedFtes1))
					{
						entity.PlannedFTEs = newPlannedFtes1;
					}
					// Days are turned into hours for the assignment total, so 2 days at 8 per day
					// stores 16.
					remainEffort *= entity.ConversionToDay;
					if (IsValueModified(entity.AssignmentPlannedHours, remainEffort))
					{
						entity.AssignmentPlannedHours = remainEffort;
					}
					break;
				case PNDUnit.Ftes:
					var newPlannedFtes2 = model.PlannedEffort;

					if (IsValueModified(entity.PlannedFTEs, model.PlannedEffort))
					{
						entity.PlannedFTEs = newPlannedFtes2;
					}

					var newPlannedDays3 = newPlannedFtes2 * entity.WorkingDays;
					var newPlannedHours3 = newPlannedDays3 * entity.ConversionToDay;

					if (IsValueModified(entity.PlannedDays, newPlannedDays3))
					{
						entity.PlannedDays = newPlannedDays3;
					}

					if (IsValueModified(entity.PlannedHours, newPlannedHours3))
					{
						entity.PlannedHours = newPlannedHours3;
					}
					// FTEs are turned into hours through both factors, so 0.5 FTE at 8 per day
					// over 10 days stores 40.
					remainEffort = remainEffort * entity.ConversionToDay * entity.WorkingDays;
					if (IsValueModified(entity.AssignmentPlannedHours, remainEffort))
					{
						entity.AssignmentPlannedHours = remainEffort;
					}
					break;

				default:
					throw new ArgumentOutOfRangeException(nameof(planningUnit), planningUnit, null);
			}
		}

		/// <summary>
		/// Save passes the logged-in user from the context as resourceId; nothing is published for
		/// in-process runs.
		/// </summary>
		private void PublishSavingSatatus(bool executeInProcess, Guid resourceId, Guid sessionId, Uri requestUri, Guid projectId, TaskActivationStatus status)
		{
			if (executeInProcess)
			{
				return;
			}

			ProjectPlanningSavingPublisher.PublishSavingSatatus(resourceId, sessionId, requestUri, projectId, status);
		}
	}
}
