/*
 * Defines the criteria objects that carry the inputs for creating or loading a request or a
 * request template, one class per way of doing so. Each class registers its fields as CSLA managed
 * properties and reads and writes them with ReadProperty and LoadProperty, which skip
 * authorization checks, so constructors can fill them without running rules. The classes are
 * marked Serializable so their values can travel through the data portal. Each parameterized
 * constructor only copies its arguments into the matching properties. The parameterless
 * constructors leave every field at its type default: Guid.Empty, null or false.
 */
using System;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Linq.Expressions;

#region Albezo Using Statements

using Albezo.BusinessServices.Project;
using Albezo.CommonServices.BackgroundJobs;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.DbCache;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Locking;
using Albezo.CommonServices.MetaDataV2;
using Csla;
using Csla.Core;
using Csla.Data;
using Csla.Rules;
using Csla.Rules.CommonRules;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

#endregion

namespace Albezo.BusinessServices.Request
{
    #region RequestEntity
    /// <summary>
    /// RequestEntity Business Object Class
    /// </summary>
    public partial class RequestEntity : CPBusinessBase<RequestEntity>, IRecordLock, 
        Albezo.CommonServices.BO.IChangeTracking, IPropertyTracking,
        Albezo.CommonServices.BO.IMetadata
    {
        #region Criteria

        /// <summary>
        /// Used for Copy Request/Import Template/New from template
        /// Creates a request suitable for operating on based on a customer id
        /// Works for unsaved requests
        /// </summary>
        [Serializable()]
        protected internal class CriteriaCreateFromCustomer : CPCriteriaBase<CriteriaCreateFromCustomer>
        {
            /// <summary>
            /// Registered through a lambda, so the managed property name is taken from NewRequestId
            /// itself and stays in step if the property is renamed.
            /// </summary>
            public static readonly PropertyInfo<Guid> NewRequestIdProperty = RegisterProperty<Guid>(c => c.NewRequestId);
            internal Guid NewRequestId
            {
                get { return ReadProperty(NewRequestIdProperty); }
                set { LoadProperty(NewRequestIdProperty, value); }
            }

            /// <summary>
            /// Stays Guid.Empty if the parameterless constructor was used and nothing sets it
            /// afterwards.
            /// </summary>
            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            internal Guid CustomerId
            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }

            /// <summary>
            /// Default Constructor
            /// </summary>
            internal CriteriaCreateFromCustomer() { }

            internal CriteriaCreateFromCustomer(Guid newRequestId,Guid customerId)
            {
                NewRequestId = newRequestId;
                CustomerId = customerId;
            }
        }

        /// <summary>
        /// Used for New from Budget
        /// Creates a request suitable for operating on based on an engagement id
        /// Does not work for unsaved requests
        /// </summary>
        [Serializable()]
        protected internal class CriteriaCreateFromBudget : CPCriteriaBase<CriteriaCreateFromBudget>
        {
            internal static PropertyInfo<Guid> NewRequestIdProperty = RegisterProperty<Guid>(c => c.NewRequestId);
            internal Guid NewRequestId
            {
                get { return ReadProperty(NewRequestIdProperty); }
                set { LoadProperty(NewRequestIdProperty, value); }
            }

            internal static PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            internal Guid ProjectId
            {
                get { return ReadProperty(ProjectIdProperty); }
                set { LoadProperty(ProjectIdProperty, value); }
            }

            internal static PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            /// <summary>
            /// Default Constructor
            /// </summary>
            internal CriteriaCreateFromBudget() { }

            /// <summary>
            /// Arguments come in the order new request id, engagement id, project id, which differs
            /// from the order the properties are declared in. All three are Guid, so swapping the
            /// engagement and project ids still compiles but stores them in the wrong fields.
            /// </summary>
            internal CriteriaCreateFromBudget(Guid newRequestId, Guid engagementId, Guid projectId)
            {
                NewRequestId = newRequestId;
                ProjectId = projectId;
                EngagementId = engagementId;
            }
        }

        /// <summary>
        /// Carries what is needed to load one existing request: an id and a request number, plus
        /// three boolean switches. Built with the parameterless constructor, it holds a null id, a
        /// null number and all three flags false.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetRequest : CPCriteriaBase<CriteriaGetRequest>
        {
            public static readonly PropertyInfo<Boolean> BypassAccessCheckProperty = RegisterProperty<Boolean>(c => c.BypassAccessCheck);
            internal Boolean BypassAccessCheck
            {
                get { return ReadProperty(BypassAccessCheckProperty); }
                set { LoadProperty(BypassAccessCheckProperty, value); }
            }

            /// <summary>
            /// Nullable, unlike the Guid ids in the other criteria classes, so this criteria can be
            /// built with no id and only RequestNum set.
            /// </summary>
            public static readonly PropertyInfo<Guid?> RequestIdProperty = RegisterProperty<Guid?>(c => c.RequestId);
            internal Guid? RequestId
            {
                get { return ReadProperty(RequestIdProperty); }
                set { LoadProperty(RequestIdProperty, value); }
            }

            public static readonly PropertyInfo<string> RequestNumProperty = RegisterProperty<string>(c => c.RequestNum);
            internal string RequestNum
            {
                get { return ReadProperty(RequestNumProperty); }
                set { LoadProperty(RequestNumProperty, value); }
            }

            public static readonly PropertyInfo<Boolean> ForCopyRequestProperty = RegisterProperty<Boolean>(c => c.ForCopyRequest);
            internal Boolean ForCopyRequest
            {
                get { return ReadProperty(ForCopyRequestProperty); }
                set { LoadProperty(ForCopyRequestProperty, value); }
            }

            /// <summary>
            /// Registered as bool while the property is declared Boolean; both name the same
            /// System.Boolean type, so the registration matches the property.
            /// </summary>
            public static readonly PropertyInfo<bool> LoadAttachmentProperty = RegisterProperty<bool>(c => c.LoadAttachment);
            internal Boolean LoadAttachment
            {
                get { return ReadProperty(LoadAttachmentProperty); }
                set { LoadProperty(LoadAttachmentProperty, value); }
            }

            internal CriteriaGetRequest() { }

            /// <summary>
            /// BypassAccessCheck is declared first but passed last, and the three bool parameters
            /// are positional. For example, (id, null, false, true, false) sets only
            /// LoadAttachment, while swapping the last two values would set BypassAccessCheck
            /// instead, and it would still compile.
            /// </summary>
            internal CriteriaGetRequest(Guid? requestId, string requestNum, bool forCopyRequest, bool loadAttachment, bool bypassAccessCheck)
            {
                RequestId = requestId;
                RequestNum = requestNum;
                ForCopyRequest = forCopyRequest;
                LoadAttachment = loadAttachment;
                BypassAccessCheck = bypassAccessCheck;
            }
        }


        /// <summary>
        /// Holds only the id for a template being created, in the same single-Guid pattern as the
        /// other criteria classes.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaNewRequestTemplate : CPCriteriaBase<CriteriaNewRequestTemplate>
        {
            public static readonly PropertyInfo<Guid> NewTemplateIdProperty = RegisterProperty<Guid>(c => c.NewTemplateId);
            internal Guid NewTemplateId
            {
                get { return ReadProperty(NewTemplateIdProperty); }
                set { LoadProperty(NewTemplateIdProperty, value); }
            }

            /// <summary>
            /// Default Constructor
            /// </summary>
            internal CriteriaNewRequestTemplate() { }

            internal CriteriaNewRequestTemplate(Guid newTemplateId)
            {
                NewTemplateId = newTemplateId;
            }
        }

        /// <summary>
        /// Holds the id of an existing template to load; it is Guid.Empty when built through the
        /// parameterless constructor.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetRequestTemplate : CPCriteriaBase<CriteriaGetRequestTemplate>
        {
            public static readonly PropertyInfo<Guid> TemplateIdProperty = RegisterProperty<Guid>(c => c.TemplateId);
            internal Guid TemplateId
            {
                get { return ReadProperty(TemplateIdProperty); }
                set { LoadProperty(TemplateIdProperty, value); }
            }

            /// <summary>
            /// Default Constructor
            /// </summary>
            internal CriteriaGetRequestTemplate() { }

            internal CriteriaGetRequestTemplate(Guid templateId)
            {
                TemplateId = templateId;
            }
        }

        #endregion
    }
    #endregion
}
