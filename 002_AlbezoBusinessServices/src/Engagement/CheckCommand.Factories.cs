/*
 * Gives callers one static entry point for each lookup or yes/no check on billing offices,
 * engagements, resources, fixed fees, SLAs, work codes and work locations, all run through the
 * single CheckCommand type. Each factory first asks CanExecuteCommand and throws a
 * SecurityException if it is refused. It then builds a new command, writes a CommandType string
 * and the inputs for that check into its properties, and calls DataPortal_Execute on it directly.
 * The command is itself the return value, so any answer is read from its properties. Checks share
 * input properties, so CommandType decides which ones matter and what an id in them means.
 */
using System;
using System.Security;
using System.Security.Principal;
using Csla;
using System.Xml.Serialization;
using Albezo.BusinessServices.Invoice;
using Albezo.BusinessServices.Engagement;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.Enumerations;

namespace Albezo.BusinessServices.Engagement
{
    public partial class CheckCommand : CPCommandBase<CheckCommand>
    {

        /// <summary>
        /// Every factory below follows one pattern. It checks permission, creates a fresh command,
        /// sets CommandType and only the inputs that check reads, runs it, then returns the same
        /// instance so the caller reads the result from it.
        /// </summary>
        public static CheckCommand IsBillingOfficeDeleted(Guid billingOfficeId)
        {
            // The permission check runs before any object is created or any input is set, so an
            // unauthorised caller gets a SecurityException and no work is done.
            if (!CanExecuteCommand())
            {
                // The message text is the same in every factory, so a caught SecurityException
                // does not say which check was refused.
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            // CommandType must match the name the execute handler expects character for character.
            // A misspelt value would not select the intended check.
            cmd.CommandType = "IsBillingOfficeDeleted";
            // Only BillingOfficeId is written. A Guid.Empty argument is stored as it is, because
            // no input is checked before the execute call.
            cmd.BillingOfficeId = billingOfficeId;
            // DataPortal_Execute is called directly on this instance rather than through the data
            // portal. The check therefore runs in the caller's process, and its results land on
            // this same object.
            cmd.DataPortal_Execute();
            // There is no try/catch here, so an exception thrown inside DataPortal_Execute leaves
            // this method instead of returning a partly run command.
            return cmd;
        }
        /// <summary>
        /// Sets the same single input as IsBillingOfficeDeleted. A caller that needs both answers
        /// for one office makes two calls and gets back two separate command instances.
        /// </summary>
        public static CheckCommand IsBillingOfficeActive(Guid billingOfficeId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "IsBillingOfficeActive";
            cmd.BillingOfficeId = billingOfficeId;
            cmd.DataPortal_Execute();
            return cmd;
        }       

        /// <summary>
        /// Takes only a billing office id. Whatever the check yields is left on the returned
        /// command's properties rather than being returned as a plain value.
        /// </summary>
        public static CheckCommand CostRateToUse(Guid billingOfficeId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "CostRateToUse";
            cmd.BillingOfficeId = billingOfficeId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// The effective date is passed as a SmartDate, so an empty date reaches the check as
        /// SmartDate's own empty value rather than as a null.
        /// </summary>
        public static CheckCommand HasHistoryExists(Guid engagementId, Guid billingRoleId, SmartDate effectiveDate)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "HasHistoryExists";
            cmd.EngagementId = engagementId;
            cmd.BillingRoleId = billingRoleId;
            // EffectiveDate is a SmartDate property that GetBillingRateHistoryId and
            // IsBillingRateOverflow also write, so these three checks read their date from the
            // same field.
            cmd.EffectiveDate = effectiveDate;
            cmd.DataPortal_Execute();
            return cmd;
        }
        
        /// <summary>
        /// Only EngagementId is set here. Every other input on the new command keeps the value it
        /// had after construction.
        /// </summary>
        public static CheckCommand HasServicesRates(Guid engagementId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "HasServicesRates";
            cmd.EngagementId = engagementId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        
        /// <summary>
        /// Like HasServicesRates, this passes just the engagement id and differs from it only in
        /// its CommandType string.
        /// </summary>
        public static CheckCommand HasProjectedResources(Guid engagementId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "HasProjectedResources";
            cmd.EngagementId = engagementId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Pairs an engagement with a resource. Both arguments are Guids, so a call that swaps them
        /// still compiles and is not caught here.
        /// </summary>
        public static CheckCommand HasOriginateRequest(Guid engagementId, Guid resourceId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "HasOriginateRequest";
            cmd.EngagementId = engagementId;
            cmd.ResourceId = resourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        
        /// <summary>
        /// Sets the same BillingOfficeId input as CostRateToUse. The two are separate checks, told
        /// apart only by their CommandType strings.
        /// </summary>
        public static CheckCommand GetUseResourceCostRate(Guid billingOfficeId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetUseResourceCostRate";
            cmd.BillingOfficeId = billingOfficeId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        
        /// <summary>
        /// Only the office id is passed in. No engagement or resource id is set for this check.
        /// </summary>
        public static CheckCommand AllowSoftBooking(Guid billingOfficeId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "AllowSoftBooking";
            cmd.BillingOfficeId = billingOfficeId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        
        /// <summary>
        /// Another office-only check. A caller that needs several office settings makes one call
        /// per setting, and each call runs its own permission check.
        /// </summary>
        public static CheckCommand TaskRestrict(Guid billingOfficeId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "TaskRestrict";
            cmd.BillingOfficeId = billingOfficeId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// checkViewEdit is forwarded as it is. Its meaning is decided by the handler, not here.
        /// </summary>
        public static CheckCommand IsBudgetAllowViewEdit(Guid budgetId, Guid resourceId, bool checkViewEdit)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "IsBudgetAllowViewEdit";
            // BudgetId is written only by this factory in this file. All other checks leave it at
            // its constructed value.
            cmd.BudgetId = budgetId;
            cmd.ResourceId = resourceId;
            // CheckViewEdit is the only bool input that any factory in this file sets.
            cmd.CheckViewEdit = checkViewEdit;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Forwards the billing office id unchanged. Nothing here looks the office up, so an
        /// unknown id is not told apart from a known one before the execute call.
        /// </summary>
        public static CheckCommand IsBOHasDailyRateSetup(Guid billingOfficeId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "IsBOHasDailyRateSetup";
            cmd.BillingOfficeId = billingOfficeId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// In every factory here the CommandType string is spelled exactly like the factory's name.
        /// Renaming a factory does not rename its string, so the two must be kept in step by hand.
        /// </summary>
        public static CheckCommand GetQuickProjectWorkLocationGroupAndCodeForWorkFlow(Guid engagementId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetQuickProjectWorkLocationGroupAndCodeForWorkFlow";
            cmd.EngagementId = engagementId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// The user id is stored in ResourceId. No separate user field is set for this check.
        /// </summary>
        public static CheckCommand IsResourceUnassigned(Guid userId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "IsResourceUnassigned";
            cmd.ResourceId = userId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// statusId is a string, not a Guid, and is passed through unchanged. Null or empty strings
        /// are not rejected here.
        /// </summary>
        public static CheckCommand CheckStatus(string statusId, Guid resourceId,Guid billingOfficeId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "CheckStatus";
            // ResourceId and BillingOfficeId are set together here, as in GetBillingRateId, but
            // with a status string in place of an engagement and a billing role.
            cmd.ResourceId = resourceId;
            cmd.BillingOfficeId = billingOfficeId;
            cmd.StatusId = statusId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Uses FixedFeeId, the field that CheckTaskByFixedFeeId, CheckFixedFeeItemIsUsed,
        /// GetParentBillingAmount and GetEngagementByFixedFeeId also set. In GetFixedFeeItemId the
        /// same field holds a parent id instead.
        /// </summary>
        public static CheckCommand CheckBilled(Guid fixedFeeId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "CheckBilled";
            cmd.FixedFeeId = fixedFeeId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// The manager id goes into ResourceId. Handlers for this check must read the manager from
        /// ResourceId, not from a manager-specific field.
        /// </summary>
        public static CheckCommand ValidateManagerAccess(Guid managerId, Guid customerId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "ValidateManagerAccess";
            // No billing office is set, unlike in EngagementManagerHasBillingOfficeAccess, so only
            // the manager and the customer reach this check.
            cmd.CustomerId = customerId;
            cmd.ResourceId = managerId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// iType is forwarded without range checking. Any int value reaches the handler.
        /// </summary>
        public static CheckCommand HasReqBRule(Guid engagementId, int iType)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "HasReqBRule";
            cmd.EngagementId = engagementId;
            // iType is the only int input that any factory here sets. Only HasReqBRule and
            // CheckTask write it.
            cmd.iType = iType;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Same inputs as HasReqBRule. Only CommandType differs, so the two checks are told apart
        /// by name alone.
        /// </summary>
        public static CheckCommand CheckTask(Guid engagementId, int iType)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "CheckTask";
            cmd.EngagementId = engagementId;
            // iType reaches this check exactly as HasReqBRule would receive it, with no conversion
            // or default applied.
            cmd.iType = iType;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Keyed by a fixed fee rather than by the engagement and iType pair that CheckTask takes.
        /// Only FixedFeeId is written.
        /// </summary>
        public static CheckCommand CheckTaskByFixedFeeId(Guid FixedFeeId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "CheckTaskByFixedFeeId";
            cmd.FixedFeeId = FixedFeeId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Takes the same single FixedFeeId input as CheckTaskByFixedFeeId and CheckBilled. Which
        /// question is answered depends only on CommandType.
        /// </summary>
        public static CheckCommand CheckFixedFeeItemIsUsed(Guid FixedFeeId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "CheckFixedFeeItemIsUsed";
            cmd.FixedFeeId = FixedFeeId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Three ids are set here. An argument passed as the wrong one of these is not caught here,
        /// because all three are Guids.
        /// </summary>
        public static CheckCommand IsTask(Guid engagementId,Guid BillingRoleId,Guid ResourceId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "IsTask";
            cmd.EngagementId = engagementId;
            cmd.BillingRoleId = BillingRoleId;
            // These three ids are also inputs to GetBillingRateId, which adds a billing office.
            // IsTask leaves BillingOfficeId at its constructed value.
            cmd.ResourceId = ResourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }


        /// <summary>
        /// level is a free string and is not validated here.
        /// </summary>
        public static CheckCommand HasResourceMgr(Guid resourceId, Guid engagementId, String level)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "HasResourceMgr";
            cmd.ResourceId = resourceId;
            cmd.EngagementId = engagementId;
            // Level is a string property that GetResourceRequestType also writes, and there it is
            // the only input.
            cmd.Level = level;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Sets the same resource and engagement ids as HasResourceMgr but no Level, so Level keeps
        /// its constructed value for this check.
        /// </summary>
        public static CheckCommand IsEngResourceMgr(Guid resourceId, Guid engagementId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "IsEngResourceMgr";
            cmd.ResourceId = resourceId;
            cmd.EngagementId = engagementId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        
        /// <summary>
        /// No id is passed at all. The lookup rests on the level string alone, and a null level is
        /// stored as null.
        /// </summary>
        public static CheckCommand GetResourceRequestType(String level)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetResourceRequestType";
            cmd.Level = level;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Engagement-only check. No resource, date or expense id is set, so the handler has only
        /// the engagement to go on.
        /// </summary>
        public static CheckCommand CheckPendingExpense(Guid EngagementId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "CheckPendingExpense";
            cmd.EngagementId = EngagementId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Only the engagement id is set. No date input is written, so the caller cannot limit this
        /// check to a period.
        /// </summary>
        public static CheckCommand CheckIfRecognized(Guid engagementId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "CheckIfRecognized";
            cmd.EngagementId = engagementId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// EngagementSLAId is included alongside the matching keys. This lets the handler tell an
        /// existing SLA record apart from a real duplicate.
        /// </summary>
        public static CheckCommand CheckDuplicateSLA(Guid EngagementId, Guid ProductId, Guid PriorityId, String RequestType, Guid EngagementSLAId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "CheckDuplicateSLA";
            cmd.EngagementId = EngagementId;
            cmd.ProductId = ProductId;
            cmd.PriorityId = PriorityId;
            // RequestType is a string shared with GetRequestSLAId, GetRequestProcessingRuleId and
            // CanChangeRequestType. Its casing and spacing reach the handler unchanged.
            cmd.RequestType = RequestType;
            cmd.EngagementSLAId = EngagementSLAId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Duplicate detection keys on engagement, resource and billing role together. All three
        /// must be supplied.
        /// </summary>
        public static CheckCommand CheckDuplicateBillingRates(Guid EngagementId, Guid ResourceId, Guid BillingRoleId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "CheckDuplicateBillingRates";
            cmd.EngagementId = EngagementId;
            cmd.ResourceId = ResourceId;
            // IsTask takes the same three ids, but it expects the billing role before the
            // resource, while this factory takes the resource second. Keep the argument order
            // straight when passing one set of ids to both.
            cmd.BillingRoleId = BillingRoleId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Only EngagementSLAId is set. It is the same field that CheckDuplicateSLA carries as its
        /// fifth input.
        /// </summary>
        public static CheckCommand HasSLAInvoiced(Guid engagementSLAId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "HasSLAInvoiced";
            cmd.EngagementSLAId = engagementSLAId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Unlike ValidateManagerAccess, the manager id here goes into ResourceId1, not ResourceId.
        /// The two checks read the manager from different fields.
        /// </summary>
        public static CheckCommand EngagementManagerHasBillingOfficeAccess(Guid managerId, Guid customerId, Guid billingOfficeId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "EngagementManagerHasBillingOfficeAccess";
            cmd.ResourceId1 = managerId;
            cmd.CustomerId = customerId;
            // BillingOfficeId adds an office to the manager and customer pair. That is the input
            // ValidateManagerAccess does not set.
            cmd.BillingOfficeId = billingOfficeId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Engagement-level counterpart of HasSLAInvoiced. It sets EngagementId instead of
        /// EngagementSLAId, so the two checks never share an input field.
        /// </summary>
        public static CheckCommand HasEngagementInvoiced(Guid engagementId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "HasEngagementInvoiced";
            cmd.EngagementId = engagementId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// This lookup uses the same first four inputs as CheckDuplicateSLA, minus EngagementSLAId.
        /// </summary>
        public static CheckCommand GetRequestSLAId
            (
            Guid EngagementId,
            Guid ProductId,
            Guid PriorityId,
            String RequestType
            )
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetRequestSLAId";

            cmd.EngagementId = EngagementId;
            cmd.ProductId = ProductId;
            cmd.PriorityId = PriorityId;
            // Request type is passed as text, so two type strings that differ only in case are
            // different inputs at this point.
            cmd.RequestType = RequestType;

            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// The four ids go into fields shared with other checks. Each call starts from a new
        /// instance, so values never carry over between calls.
        /// </summary>
        public static CheckCommand GetBillingRateId
            (
            Guid EngagementId,
            Guid ResourceId,
            Guid BillingOfficeId,
            Guid BillingRoleId
            )
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetBillingRateId";

            cmd.EngagementId = EngagementId;
            cmd.ResourceId = ResourceId;
            cmd.BillingOfficeId = BillingOfficeId;
            // The engagement, resource and billing role ids match the keys of
            // CheckDuplicateBillingRates. BillingOfficeId is the extra input this lookup adds.
            cmd.BillingRoleId = BillingRoleId;

            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// This lookup needs the BillingRateId, which GetBillingRateId can supply, plus the date
        /// the history entry applies from.
        /// </summary>
        public static CheckCommand GetBillingRateHistoryId
            (
            Guid BillingRateId,
            SmartDate EffectiveDate
            )
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetBillingRateHistoryId";

            // BillingRateId is written only by this factory in this file.
            cmd.BillingRateId = BillingRateId;
            cmd.EffectiveDate = EffectiveDate;

            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Looks up by engagement and request type only. Unlike GetRequestSLAId, no product or
        /// priority is set.
        /// </summary>
        public static CheckCommand GetRequestProcessingRuleId
            (
            Guid EngagementId,
            String RequestType
            )
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetRequestProcessingRuleId";

            cmd.EngagementId = EngagementId;
            cmd.RequestType = RequestType;

            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// StartDate and FinishDate are plain DateTime values and are not compared here. A finish
        /// before the start is passed through unchanged.
        /// </summary>
        public static CheckCommand GetProjectedResourceId
            (
            Guid EngagementId,
            Guid BillingRoleId,
            DateTime StartDate,
            DateTime FinishDate,
            Guid ResourceId,
            Guid FunctionId
            )
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetProjectedResourceId";

            cmd.EngagementId = EngagementId;
            cmd.BillingRoleId = BillingRoleId;
            // These dates are DateTime rather than SmartDate, so they cannot carry SmartDate's
            // empty value. A default DateTime is forwarded as an ordinary date.
            cmd.StartDate = StartDate;
            cmd.FinishDate = FinishDate;
            cmd.ResourceId = ResourceId;
            // FunctionId is written only by this factory in this file.
            cmd.FunctionId = FunctionId;

            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Pairs an engagement with a customer. GetFFSplitEngagementId, GetProSplitEngagementId and
        /// GetProjectSplitEngagementId set the same CustomerId but put another id field in place of
        /// the engagement.
        /// </summary>
        public static CheckCommand GetSplitEngagementId(
            Guid EngagementId
           ,Guid CustomerId
           )
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetSplitEngagementId";

            cmd.EngagementId = EngagementId;
            cmd.CustomerId = CustomerId;


            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Matching uses both the text fields and the amount and date. A decimal amount differing
        /// only in scale, for example 100 vs 100.00, is still passed as given.
        /// </summary>
        public static CheckCommand GetFixedFeeId(
             Guid EngagementId,
             String UserDefinedID,
             String Deliverable,
             Decimal BillingAmount,
             DateTime BillingDate
           )
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }


            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetFixedFeeId";

            // EngagementId sets the scope of this lookup. GetFixedFeeItemId takes the same four
            // remaining inputs under a parent fixed fee instead.
            cmd.EngagementId = EngagementId;
            cmd.UserDefinedID = UserDefinedID;
            cmd.Deliverable = Deliverable;
            cmd.BillingAmount = BillingAmount;
            // BillingDate is a DateTime, so any time-of-day part the caller leaves on it is
            // forwarded along with the date.
            cmd.BillingDate = BillingDate;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// The user-defined id and the name are both forwarded as they are. Neither is trimmed or
        /// case-normalised here.
        /// </summary>
        public static CheckCommand GetWorkCodeCategoryId(
                      String UserDefinedID,
                      String Name)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }


            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetWorkCodeCategoryId";

            cmd.UserDefinedID = UserDefinedID;
            // Name is the same property that GetWorkCodeId, GetWorkLocationGroupId and
            // GetWorkLocationId write their names into.
            cmd.Name = Name;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// The category id lets the same code or name exist under different categories.
        /// </summary>
        public static CheckCommand GetWorkCodeId(
                      String UserDefinedID,
                      String Name,
                      Guid WorkCodeCategoryId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }


            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetWorkCodeId";

            cmd.UserDefinedID = UserDefinedID;
            cmd.Name = Name;
            // WorkCodeCategoryId can come from an earlier GetWorkCodeCategoryId call, read from
            // the command that call returned.
            cmd.WorkCodeCategoryId = WorkCodeCategoryId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// GetResourceNameByResourceId below sets exactly the same input. The two differ only by
        /// CommandType.
        /// </summary>
        public static CheckCommand GetResourceName(Guid resourceId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetResourceName";

            cmd.ResourceId = resourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Only BillingRoleId is set. The same field carries the role in HasHistoryExists, IsTask,
        /// CheckDuplicateBillingRates, GetBillingRateId, GetProjectedResourceId and
        /// CheckDefaultBillingRole.
        /// </summary>
        public static CheckCommand GetBillingRoleName(Guid billingRoleId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetBillingRoleName";

            cmd.BillingRoleId = billingRoleId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        
        /// <summary>
        /// The parent fixed fee id is stored in FixedFeeId. Within this check, that field means the
        /// parent, not the item itself.
        /// </summary>
        public static CheckCommand GetFixedFeeItemId(
             Guid ParentFixedFeeId,
             String UserDefinedID,
             String Deliverable,
             Decimal BillingAmount,
             DateTime BillingDate
           )
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }


            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetFixedFeeItemId";

            cmd.FixedFeeId = ParentFixedFeeId;
            cmd.UserDefinedID = UserDefinedID;
            cmd.Deliverable = Deliverable;
            // BillingAmount is a decimal, so amounts pass through without the binary rounding that
            // a floating-point type would add.
            cmd.BillingAmount = BillingAmount;
            cmd.BillingDate = BillingDate;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Sets FixedFeeId alone, as CheckBilled does. The amount the caller is after is read from
        /// the returned command.
        /// </summary>
        public static CheckCommand GetParentBillingAmount(Guid FixedFeeId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetParentBillingAmount";

            cmd.FixedFeeId = FixedFeeId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// The fixed fee id is the input and an engagement is what the check is named for, which is
        /// the reverse of the engagement-scoped fixed fee lookups.
        /// </summary>
        public static CheckCommand GetEngagementByFixedFeeId(Guid FixedFeeId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetEngagementByFixedFeeId";

            cmd.FixedFeeId = FixedFeeId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        public static CheckCommand GetResourceNameByResourceId(Guid resourceId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetResourceNameByResourceId";

            cmd.ResourceId = resourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Office name lookup, parallel to GetBillingRoleName and GetResourceName. Only
        /// BillingOfficeId is set.
        /// </summary>
        public static CheckCommand GetBillingOfficeName(Guid billingOfficeId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetBillingOfficeName";

            cmd.BillingOfficeId = billingOfficeId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// ProductDate is written only by this factory in this file. ProductId is also set by
        /// CheckDuplicateSLA and GetRequestSLAId.
        /// </summary>
        public static CheckCommand GetProductId
           (
            Guid EngagementId,
            Guid ProductId,
            DateTime ProductDate
           )
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetProductId";

            cmd.EngagementId = EngagementId;
            cmd.ProductId = ProductId;
            cmd.ProductDate = ProductDate;

            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Work location group lookups reuse the UserDefinedID and Name fields that the work code
        /// lookups also use.
        /// </summary>
        public static CheckCommand GetWorkLocationGroupId(
                      string UserDefinedWLGId,
                      string WorkLocationGroupName)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }


            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetWorkLocationGroupId";

            cmd.UserDefinedID = UserDefinedWLGId;
            cmd.Name = WorkLocationGroupName;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// The group id goes into WorklocationGroupId; note the lowercase l in that property name.
        /// </summary>
        public static CheckCommand GetWorkLocationId(
                      string UserDefinedWLId,
                      string WorkLocationName,
                      Guid WorkLocationGroupId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }


            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetWorkLocationId";

            cmd.UserDefinedID = UserDefinedWLId;
            cmd.Name = WorkLocationName;
            cmd.WorklocationGroupId = WorkLocationGroupId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// All six inputs are forwarded to the overflow check. discount is a decimal and is not
        /// range-checked here.
        /// </summary>
        public static CheckCommand IsBillingRateOverflow
            (
             Guid billingOfficeId,
             String billingType,
             String currency,
             SmartDate effectiveDate,
             Guid costCenterId,
             decimal discount)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "IsBillingRateOverflow";
            cmd.BillingOfficeId = billingOfficeId;      
            cmd.BillingType = billingType;
            // BillingType and Currency are strings that only this factory in this file writes.
            // Their text is forwarded without trimming or case changes.
            cmd.Currency = currency;     
            cmd.EffectiveDate = effectiveDate;            
            // CostCenterId and Discount are likewise written by no other factory here.
            cmd.CostCenterId = costCenterId;
            cmd.Discount = discount;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Customer-only check. CustomerId is the sole input, and no engagement or office id is
        /// set.
        /// </summary>
        public static CheckCommand IsCustomerAllowEngagement(Guid customerId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "IsCustomerAllowEngagement";
            cmd.CustomerId = customerId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Pairs an engagement with one billing role. Which role counts as the default is decided
        /// in the handler, not here.
        /// </summary>
        public static CheckCommand CheckDefaultBillingRole(Guid EngagementId, Guid BillingRoleId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "CheckDefaultBillingRole";
            cmd.EngagementId = EngagementId;
            cmd.BillingRoleId = BillingRoleId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Sets an engagement and a resource, the same pair that HasOriginateRequest uses. Only
        /// CommandType differs between these two calls.
        /// </summary>
        public static CheckCommand IsAllowCreateInvoice(Guid engagementId, Guid resourceId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "IsAllowCreateInvoice";
            cmd.EngagementId = engagementId;
            cmd.ResourceId = resourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// The fixed fee id goes into EngFixedFeeId, which is separate from the FixedFeeId field
        /// used by the other fixed-fee checks.
        /// </summary>
        public static CheckCommand GetFFSplitEngagementId(
                 Guid EngFixedFeeId,
                 Guid CustomerId
             )
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetFFSplitEngagementId";
            cmd.EngFixedFeeId = EngFixedFeeId;
            cmd.CustomerId = CustomerId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Sets EngProductId and CustomerId only. EngProductId is written by no factory outside the
        /// split engagement lookups.
        /// </summary>
        public static CheckCommand GetProSplitEngagementId(
               Guid EngProductId,
               Guid CustomerId
           )
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetProSplitEngagementId";
            cmd.EngProductId = EngProductId;
            cmd.CustomerId = CustomerId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// The project id is stored in EngProductId, the same field GetProSplitEngagementId uses
        /// for a product. The CommandType alone tells the handler which one it holds.
        /// </summary>
        public static CheckCommand GetProjectSplitEngagementId(
               Guid ProjectId,
               Guid CustomerId
           )
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetProjectSplitEngagementId";
            cmd.EngProductId = ProjectId;
            cmd.CustomerId = CustomerId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// RequestType is passed as it is. Whether the change is allowed is decided entirely by the
        /// handler.
        /// </summary>
        public static CheckCommand CanChangeRequestType(Guid EngagementId, String RequestType)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "CanChangeRequestType";
            cmd.EngagementId = EngagementId;
            // RequestType uses the same field as the SLA and processing rule lookups, so one
            // request type string can be passed unchanged to all of them.
            cmd.RequestType = RequestType;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Only the engagement id is set and no project id, so the caller cannot name a single
        /// project for this check.
        /// </summary>
        public static CheckCommand IsAnyActiveProjectLocked(Guid EngagementId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "IsAnyActiveProjectLocked";
            cmd.EngagementId = EngagementId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Like every factory here, this runs the permission check again on each call, so looping
        /// over many engagements repeats CanExecuteCommand each time.
        /// </summary>
        public static CheckCommand GetContractApprovers(Guid engagementId)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            CheckCommand cmd = new CheckCommand();
            cmd.CommandType = "GetContractApprovers";
            cmd.EngagementId = engagementId;
            cmd.DataPortal_Execute();
            return cmd;
        }
    }
}
