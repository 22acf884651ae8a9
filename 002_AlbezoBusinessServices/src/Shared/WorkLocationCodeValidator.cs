/*
 * Fills in and checks the work location and work code fields of a time entry against defaults that
 * are loaded once per instance. The constructor uses the generic type alone to decide whether the
 * parent id is a task or a request, and loads the matching defaults through the repository. For
 * any other type the defaults stay null, and both public methods then return the entity unchanged.
 * AssignWorkDefaults only copies defaults onto the entity. ValidateWorkLocAndCode dispatches to a
 * task or request validator, which checks each of the four ids through TimesheetCommand, may swap
 * accepted ids for defaults, and stores the collected rules in BrokenRules.
 */
using System;
using System.Collections.Generic;
using Albezo.BusinessServices.Repositories.WorkEntity;
using Albezo.BusinessServices.Timesheet;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Framework;
using Albezo.BusinessServices.WebEntities.WorkEntity;

namespace Albezo.BusinessServices.Shared
{
    /// <summary>
    /// The constraint lets every method read and write the four IdentityField properties through
    /// IWorkLocCode. Only TimeEntity and RequestTimeEntity ever get defaults loaded, so any other T
    /// produces an instance whose methods hand entities back untouched.
    /// </summary>
    public class WorkLocationCodeValidator<T> where T : IWorkLocCode
    {
        #region Properties, fields, constructors
        /// <summary>
        /// Loaded once in the constructor and shared by every later call. It is null when T matches
        /// neither supported type, or when the repository returns null. In that case every method
        /// skips all defaulting and checking.
        /// </summary>
        private WorkEntityDefault workDefaults;
        /// <summary>
        /// Set only for RequestTimeEntity and passed as the parent id to each request check. Task
        /// instances leave it at its default value.
        /// </summary>
        private Guid _requestId;
        /// <summary>
        /// Passed to every TimesheetCommand check. The defaults lookup uses it only for tasks,
        /// because request defaults are loaded by request id alone.
        /// </summary>
        private Guid _resourceId;
        /// <summary>
        /// Set only for TimeEntity and passed as the parent id to each task check.
        /// </summary>
        private Guid _taskId;

        public WorkLocationCodeValidator(Guid parentEntityId, Guid resourceId, IWorkEntitiesRepository workEntities = null)
        {
            // When no repository is passed in, a new WorkEntitiesRepository with a fresh
            // ConnectionProvider is built for this single lookup and is not kept afterwards.
            // Passing one in lets the lookup be replaced.
            var repository = workEntities ?? new WorkEntitiesRepository(new ConnectionProvider());

            // The branch is chosen by exact type equality, so a class derived from TimeEntity or
            // RequestTimeEntity matches neither branch and gets no defaults.
            if (typeof(T) == typeof(TimeEntity))
            {
                _taskId = parentEntityId;
                _resourceId = resourceId;
                workDefaults = repository.GetWorkDefaults(_taskId, _resourceId);
            }
            else if (typeof(T) == typeof(RequestTimeEntity))
            {
                _requestId = parentEntityId;
                _resourceId = resourceId;
                workDefaults = repository.GetRequestWorkDefaults(_requestId);
            }
        }

        /// <summary>
        /// Null until the first validation. After that, each validation call on a supported type
        /// replaces it rather than appending to it, so it holds only the rules for the latest
        /// entity. A null entity or an unsupported T leaves the previous value in place.
        /// </summary>
        public IEnumerable<BrokenRule> BrokenRules { get; internal set; }
        #endregion

        /// <summary>
        /// Applies work loc and work code data to an entity, depending on the exposed system options and the resources work default data
        /// </summary>
        public T AssignWorkDefaults(T entity)
        {
            if (entity == null) return entity;
            // returnEntity is the same reference when T is a reference type, so the caller's
            // entity is modified in place.
            var returnEntity = entity;

            // With no defaults loaded the entity comes back untouched. The location pair and the
            // code pair are handled independently, and each pair follows its own override flag.
            if (workDefaults != null)
            {
                //Check work loc system options first
                if (workDefaults.AllowLocOverride != null && !workDefaults.AllowLocOverride.Value)
                {
                    returnEntity.WorkLocationGroupId = new IdentityField<Guid?>(workDefaults.WorkLocationGroupId);
                    returnEntity.WorkLocationId = new IdentityField<Guid?>(workDefaults.WorkLocationId);
                }
                else
                {
                    // When overriding is allowed, each field is replaced by its default only if
                    // its Id equals the value produced by running new Guid() through CpToVbString
                    // and CpToGuid; any other id is kept. A null field or null Id gives a null
                    // left side, which matches only if that conversion also yields null.
                    returnEntity.WorkLocationGroupId = (returnEntity?.WorkLocationGroupId?.Id == new Guid().CpToVbString().CpToGuid()) ? new IdentityField<Guid?>(workDefaults.WorkLocationGroupId) : returnEntity.WorkLocationGroupId;
                    returnEntity.WorkLocationId = (returnEntity?.WorkLocationId?.Id == new Guid().CpToVbString().CpToGuid()) ? new IdentityField<Guid?>(workDefaults.WorkLocationId) : returnEntity.WorkLocationId;
                }

                //Extend to work code and work code categories
                if (workDefaults.AllowWorkCodeOverride != null && !workDefaults.AllowWorkCodeOverride.Value)
                {
                    returnEntity.WorkcodeCategoryId = new IdentityField<Guid?>(workDefaults.WorkCodeCategoryId);
                    returnEntity.WorkCodeId = new IdentityField<Guid?>(workDefaults.WorkCodeId);
                }
                else
                {
                    returnEntity.WorkcodeCategoryId = (returnEntity?.WorkcodeCategoryId?.Id == new Guid().CpToVbString().CpToGuid()) ? new IdentityField<Guid?>(workDefaults.WorkCodeCategoryId) : returnEntity.WorkcodeCategoryId;
                    returnEntity.WorkCodeId = (returnEntity?.WorkCodeId?.Id == new Guid().CpToVbString().CpToGuid()) ? new IdentityField<Guid?>(workDefaults.WorkCodeId) : returnEntity.WorkCodeId;
                }
            }

            return returnEntity;
        }

        /// <summary>
        /// Validates any submitted work loc and work code data, depending on the exposed system options and the resources work default data
        /// </summary>
        public T ValidateWorkLocAndCode(T entity)
        {
            // A null entity returns before any check runs, so BrokenRules keeps whatever the
            // previous call stored.
            if (entity == null) return entity;

            if (typeof(T) == typeof(TimeEntity))
            {
                return ValidateTaskWorkLocAndCode(entity);
            }

            // For any T other than the two supported types, the entity is returned unchanged and
            // BrokenRules is not touched.
            return typeof(T) == typeof(RequestTimeEntity) ? ValidateRequestWorkLocAndCode(entity) : entity;
        }

        /// <summary>
        /// Builds a rule from the message that CPUtilities.ApiErrorCodes holds for the code. An
        /// unknown code yields null, and every caller then skips the Add, so that problem is
        /// dropped without any rule being recorded.
        /// </summary>
        private BrokenRule LogBadRequest(int code)
        {
            return CPUtilities.ApiErrorCodes.ContainsKey(code)
                ? new BrokenRule(CPUtilities.ApiErrorCodes[code], code, string.Empty)
                : null;
        }

        /// <summary>
        /// Checks the fields in a fixed order: group, location, category, code. Each step adds at
        /// most one rule, so a single call records at most four. The checks pass _requestId and
        /// true as the last argument to TimesheetCommand.
        /// </summary>
        private T ValidateRequestWorkLocAndCode(T entity)
        {
            var returnEntity = entity;
            // A fresh collection is made on each call and assigned to BrokenRules at the end, even
            // when it is empty or no defaults were loaded.
            var brokenRules = new BrokenRuleCollection();

            if (workDefaults != null)
            {
                BrokenRule broken;
                //Validate work loc and associated access rights
                if (returnEntity?.WorkLocationGroupId?.Id != null && returnEntity.WorkLocationGroupId.Id != Guid.Empty)
                {
                    // OutputNumeric is read as a status. 0 logs InvalidId, 2 logs a permission
                    // rule, and any other value accepts the id. Group and category checks pass
                    // Guid.Empty as the parent, while location and code checks pass the current
                    // group or category id.
                    var exists = TimesheetCommand.ValidateWorkLocAndCodeForTime(_resourceId, _requestId, "WLG", Guid.Empty, returnEntity.WorkLocationGroupId.Id.Value, true).OutputNumeric;
                    if (exists == 0)
                    {
                        broken = LogBadRequest((int)ApiErrorCode.InvalidId);
                        if (broken != null) brokenRules.Add(broken);
                    }
                    else if (exists == 2)
                    {
                        broken = LogBadRequest((int)ApiErrorCode.ManageWorkLocationGroupPermissionDenied);
                        if (broken != null) brokenRules.Add(broken);
                    }
                    else if (workDefaults.AllowLocOverride != null)
                    {
                        // Replacement happens only after the id passed the check, so a rejected id
                        // stays on the entity. An accepted id that differs from the default is
                        // swapped without adding a rule: with override false, an accepted G1
                        // against default G0 leaves G0 and no rule.
                        if (!workDefaults.AllowLocOverride.Value)
                        {
                            if (returnEntity.WorkLocationGroupId.Id.Value != workDefaults.WorkLocationGroupId)
                            {                                
                                returnEntity.WorkLocationGroupId = new IdentityField<Guid?>(workDefaults.WorkLocationGroupId);
                            }
                        }
                    }
                       
                }
                else
                {
                    // A null or Guid.Empty group logs the missing-group rule, but the location
                    // step below still runs whenever the group Id is non-null.
                    broken = LogBadRequest((int)ApiErrorCode.MissingWorkLocationGroup);
                    if (broken != null) brokenRules.Add(broken);
                }


                // Runs after the group step, so the parent id is the group as it stands then,
                // possibly already swapped to the default. A group Id of Guid.Empty is not null
                // and passes this test, so the location is then checked with that id as its
                // parent.
                if (returnEntity?.WorkLocationId?.Id != null && returnEntity.WorkLocationId.Id != Guid.Empty && returnEntity.WorkLocationGroupId?.Id != null)
                {
                    // Reads WorkLocationGroupId.Id.Value as the parent; this is skipped when the
                    // group is missing, since that rule was already logged above.
                    var exists = TimesheetCommand.ValidateWorkLocAndCodeForTime(_resourceId, _requestId, "WL", returnEntity.WorkLocationGroupId.Id.Value, returnEntity.WorkLocationId.Id.Value, true).OutputNumeric;
                    if (exists == 0)
                    {
                        broken = LogBadRequest((int)ApiErrorCode.InvalidId);
                        if (broken != null) brokenRules.Add(broken);
                    }
                    else if (exists == 2)
                    {
                        broken = LogBadRequest((int)ApiErrorCode.ManageWorkLocationPermissionDenied);
                        if (broken != null) brokenRules.Add(broken);
                    }
                    else if (workDefaults.AllowLocOverride != null)
                    {
                        if (!workDefaults.AllowLocOverride.Value)
                        {
                            if (returnEntity.WorkLocationId.Id.Value != workDefaults.WorkLocationId)
                            {                                
                                returnEntity.WorkLocationId = new IdentityField<Guid?>(workDefaults.WorkLocationId);
                            }
                        }
                    }
                }
                else if (returnEntity?.WorkLocationId?.Id == null || returnEntity.WorkLocationId.Id == Guid.Empty)
                {
                    broken = LogBadRequest((int)ApiErrorCode.MissingWorkLocation);
                    if (broken != null) brokenRules.Add(broken);
                }

                //Validate work code and associated access rights
                if (returnEntity?.WorkcodeCategoryId?.Id != null && returnEntity.WorkcodeCategoryId.Id != Guid.Empty)
                {
                    // Mirrors the group step, with the "WCC" kind and its own permission rule, and
                    // is governed by AllowWorkCodeOverride instead of AllowLocOverride.
                    var exists = TimesheetCommand.ValidateWorkLocAndCodeForTime(_resourceId, _requestId, "WCC", Guid.Empty, returnEntity.WorkcodeCategoryId.Id.Value, true).OutputNumeric;
                    if (exists == 0)
                    {
                        broken = LogBadRequest((int)ApiErrorCode.InvalidId);
                        if (broken != null) brokenRules.Add(broken);
                    }
                    else if (exists == 2)
                    {
                        broken = LogBadRequest((int)ApiErrorCode.ManageWorkCodeGroupPermissionDenied);
                        if (broken != null) brokenRules.Add(broken);
                    }
                    else if (workDefaults.AllowWorkCodeOverride != null)
                    {
                        if (!workDefaults.AllowWorkCodeOverride.Value)
                        {
                            if (returnEntity.WorkcodeCategoryId.Id.Value != workDefaults.WorkCodeCategoryId)
                            {
                                returnEntity.WorkcodeCategoryId = new IdentityField<Guid?>(workDefaults.WorkCodeCategoryId);
                            }
                        }
                    }
                }
                else
                {
                    // The missing-category rule does not stop the code step below, which still
                    // runs unless the category Id is null.
                    broken = LogBadRequest((int)ApiErrorCode.MissingWorkCodeGroup);
                    if (broken != null) brokenRules.Add(broken);
                }

                // Follows the same ordering as the location pair: the code's parent is the
                // category after any replacement made just above.
                if (returnEntity?.WorkCodeId?.Id != null && returnEntity.WorkCodeId.Id != Guid.Empty && returnEntity.WorkcodeCategoryId?.Id != null)
                {
                    var exists = TimesheetCommand.ValidateWorkLocAndCodeForTime(_resourceId, _requestId, "WC", returnEntity.WorkcodeCategoryId.Id.Value, returnEntity.WorkCodeId.Id.Value, true).OutputNumeric;
                    if (exists == 0)
                    {
                        broken = LogBadRequest((int)ApiErrorCode.InvalidId);
                        if (broken != null) brokenRules.Add(broken);
                    }
                    else if (exists == 2)
                    {
                        broken = LogBadRequest((int)ApiErrorCode.ManageWorkCodePermissionDenied);
                        if (broken != null) brokenRules.Add(broken);
                    }
                    else if (workDefaults.AllowWorkCodeOverride != null)
                    {
                        if (!workDefaults.AllowWorkCodeOverride.Value)
                        {
                            if (returnEntity.WorkCodeId.Id.Value != workDefaults.WorkCodeId)
                            {
                                returnEntity.WorkCodeId = new IdentityField<Guid?>(workDefaults.WorkCodeId);
                            }
                        }
                    }
                }
                else if (returnEntity?.WorkCodeId?.Id == null || returnEntity.WorkCodeId.Id == Guid.Empty)
                {
                    broken = LogBadRequest((int)ApiErrorCode.MissingWorkCode);
                    if (broken != null) brokenRules.Add(broken);
                }
            }

            // Overwrites whatever an earlier call stored, which keeps BrokenRules tied to this
            // entity only.
            BrokenRules = brokenRules;

            return returnEntity;
        }

        /// <summary>
        /// Follows the same four steps in the same order as the request validator. The two bodies
        /// differ only in passing _taskId and false to TimesheetCommand, so a change in one is not
        /// reflected in the other.
        /// </summary>
        private T ValidateTaskWorkLocAndCode(T entity)
        {
            var returnEntity = entity;
            var brokenRules = new BrokenRuleCollection();

            if (workDefaults != null)
            {
                BrokenRule broken;
                //Validate work loc and associated access rights
                if (returnEntity?.WorkLocationGroupId?.Id != null && returnEntity.WorkLocationGroupId.Id != Guid.Empty)
                {
                    // Passes false as the last argument where the request validator passes true.
                    // The status values read back are handled identically.
                    var exists = TimesheetCommand.ValidateWorkLocAndCodeForTime(_resourceId, _taskId, "WLG", Guid.Empty, returnEntity.WorkLocationGroupId.Id.Value, false).OutputNumeric;
                    if (exists == 0)
                    {
                        broken = LogBadRequest((int)ApiErrorCode.InvalidId);
                        if (broken != null) brokenRules.Add(broken);
                    }
                    else if (exists == 2)
                    {
                        broken = LogBadRequest((int)ApiErrorCode.ManageWorkLocationGroupPermissionDenied);
                        if (broken != null) brokenRules.Add(broken);
                    }
                    else if (workDefaults.AllowLocOverride != null)
                    {
                        if (!workDefaults.AllowLocOverride.Value)
                        {
                            if (returnEntity.WorkLocationGroupId.Id.Value != workDefaults.WorkLocationGroupId)
                            {
                                returnEntity.WorkLocationGroupId = new IdentityField<Guid?>(workDefaults.WorkLocationGroupId);
                            }
                        }
                    }

                }
                else
                {
                    // The location step below still runs when the group Id is non-null but empty,
                    // using that value as its parent.
                    broken = LogBadRequest((int)ApiErrorCode.MissingWorkLocationGroup);
                    if (broken != null) brokenRules.Add(broken);
                }


                // Uses the group value left by the step above, including a default that was
                // swapped in when overriding is disallowed.
                if (returnEntity?.WorkLocationId?.Id != null && returnEntity.WorkLocationId.Id != Guid.Empty && returnEntity.WorkLocationGroupId?.Id != null)
                {
                    // Depends on WorkLocationGroupId holding a value; skipped when the group is
                    // missing, since the rule above was already logged.
                    var exists = TimesheetCommand.ValidateWorkLocAndCodeForTime(_resourceId, _taskId, "WL", returnEntity.WorkLocationGroupId.Id.Value, returnEntity.WorkLocationId.Id.Value, false).OutputNumeric;
                    if (exists == 0)
                    {
                        broken = LogBadRequest((int)ApiErrorCode.InvalidId);
                        if (broken != null) brokenRules.Add(broken);
                    }
                    else if (exists == 2)
                    {
                        broken = LogBadRequest((int)ApiErrorCode.ManageWorkLocationPermissionDenied);
                        if (broken != null) brokenRules.Add(broken);
                    }
                    else if (workDefaults.AllowLocOverride != null)
                    {
                        if (!workDefaults.AllowLocOverride.Value)
                        {
                            if (returnEntity.WorkLocationId.Id.Value != workDefaults.WorkLocationId)
                            {
                                returnEntity.WorkLocationId = new IdentityField<Guid?>(workDefaults.WorkLocationId);
                            }
                        }
                    }
                }
                else if (returnEntity?.WorkLocationId?.Id == null || returnEntity.WorkLocationId.Id == Guid.Empty)
                {
                    broken = LogBadRequest((int)ApiErrorCode.MissingWorkLocation);
                    if (broken != null) brokenRules.Add(broken);
                }

                //Validate work code and associated access rights
                if (returnEntity?.WorkcodeCategoryId?.Id != null && returnEntity.WorkcodeCategoryId.Id != Guid.Empty)
                {
                    // Category check for tasks. A status of 2 logs the work code group permission
                    // rule rather than a location one.
                    var exists = TimesheetCommand.ValidateWorkLocAndCodeForTime(_resourceId, _taskId, "WCC", Guid.Empty, returnEntity.WorkcodeCategoryId.Id.Value, false).OutputNumeric;
                    if (exists == 0)
                    {
                        broken = LogBadRequest((int)ApiErrorCode.InvalidId);
                        if (broken != null) brokenRules.Add(broken);
                    }
                    else if (exists == 2)
                    {
                        broken = LogBadRequest((int)ApiErrorCode.ManageWorkCodeGroupPermissionDenied);
                        if (broken != null) brokenRules.Add(broken);
                    }
                    else if (workDefaults.AllowWorkCodeOverride != null)
                    {
                        if (!workDefaults.AllowWorkCodeOverride.Value)
                        {
                            if (returnEntity.WorkcodeCategoryId.Id.Value != workDefaults.WorkCodeCategoryId)
                            {
                                returnEntity.WorkcodeCategoryId = new IdentityField<Guid?>(workDefaults.WorkCodeCategoryId);
                            }
                        }
                    }
                }
                else
                {
                    broken = LogBadRequest((int)ApiErrorCode.MissingWorkCodeGroup);
                    if (broken != null) brokenRules.Add(broken);
                }

                // The code is checked against the category as it stands after the category step,
                // not as originally submitted.
                if (returnEntity?.WorkCodeId?.Id != null && returnEntity.WorkCodeId.Id != Guid.Empty && returnEntity.WorkcodeCategoryId?.Id != null)
                {
                    var exists = TimesheetCommand.ValidateWorkLocAndCodeForTime(_resourceId, _taskId, "WC", returnEntity.WorkcodeCategoryId.Id.Value, returnEntity.WorkCodeId.Id.Value, false).OutputNumeric;
                    if (exists == 0)
                    {
                        broken = LogBadRequest((int)ApiErrorCode.InvalidId);
                        if (broken != null) brokenRules.Add(broken);
                    }
                    else if (exists == 2)
                    {
                        broken = LogBadRequest((int)ApiErrorCode.ManageWorkCodePermissionDenied);
                        if (broken != null) brokenRules.Add(broken);
                    }
                    else if (workDefaults.AllowWorkCodeOverride != null)
                    {
                        if (!workDefaults.AllowWorkCodeOverride.Value)
                        {
                            if (returnEntity.WorkCodeId.Id.Value != workDefaults.WorkCodeId)
                            {
                                returnEntity.WorkCodeId = new IdentityField<Guid?>(workDefaults.WorkCodeId);
                            }
                        }
                    }
                }
                else if (returnEntity?.WorkCodeId?.Id == null || returnEntity.WorkCodeId.Id == Guid.Empty)
                {
                    broken = LogBadRequest((int)ApiErrorCode.MissingWorkCode);
                    if (broken != null) brokenRules.Add(broken);
                }
            }

            // Stored even when workDefaults was null, in which case the collection is empty.
            BrokenRules = brokenRules;

            return returnEntity;
        }
    }
}
