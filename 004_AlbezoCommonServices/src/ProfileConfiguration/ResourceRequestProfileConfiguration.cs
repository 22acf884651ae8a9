/*
 * Builds the profile layout for a resource request: a summary card plus cards arranged in a top
 * group and a bottom group. The constructor builds the record history, summary and qualifications
 * cards once and keeps them in readonly fields. Get adds a freshly built general card and cards
 * from the base-class helpers on every call. Null entries are dropped from each group, so a helper
 * that returns null just removes its card. Labels are referenced by numeric Pcid content
 * identifiers. The stored cards are the same objects on every call, so changing them through one
 * returned model affects later calls on this instance.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Albezo.CommonServices.ProfileConfiguration.Metadata;
using Albezo.WebApi.Models.Shell;
using static Albezo.CommonServices.CrossCutting.EnumHelpers<Albezo.WebApi.Models.Shell.CardColumnVisibilityEnum>;
using static Albezo.CommonServices.ProfileConfiguration.Metadata.Request.RequestedResource;
using static Albezo.CommonServices.ProfileConfiguration.Metadata.RecordHistory;
using static Albezo.CommonServices.ProfileConfiguration.Metadata.ResourceRequest;
using static Albezo.CommonServices.ProfileConfiguration.Metadata.Resource.ResourceManager;
using static Albezo.CommonServices.ProfileConfiguration.Metadata.RsqpCon;
using static Albezo.CommonServices.ProfileConfiguration.Metadata.Staffing.Assignment;
using static Albezo.CommonServices.ProfileConfiguration.Metadata.Shared;
using static Albezo.WebApi.Models.Shell.Container;
using static Albezo.WebApi.Models.Shell.DataTableColumnAlignmentEnum;
using static Albezo.CommonServices.ProfileConfiguration.Metadata.CustomerManager;
using static Albezo.WebApi.Models.Shell.DataTableColumnDataTypeEnum;
using static Albezo.CommonServices.ProfileConfiguration.Metadata.ResourceManager;
using static Albezo.CommonServices.ProfileConfiguration.Metadata.Workgroup;
using static Albezo.WebApi.Models.Shell.DateFormatEnum;
using static Albezo.WebApi.Models.Shell.FieldTypeEnum;
using static Albezo.CommonServices.ProfileConfiguration.Metadata.SkillCategory;
using static Albezo.CommonServices.ProfileConfiguration.Metadata.CompetencyType;
using static Albezo.CommonServices.ProfileConfiguration.Metadata.CompetencyMeasure;
using static Albezo.WebApi.Models.Shell.ReloadConditionTypeEnum;

namespace Albezo.CommonServices.ProfileConfiguration
{
    /// <summary>
    /// Get is the only public method besides the constructor. The configurable-fields, workflow,
    /// knowledge and report cards come from BaseProfileConfiguration helpers.
    /// </summary>
    public class ResourceRequestProfileConfiguration : BaseProfileConfiguration, IProfileConfiguration
    {
        /// <summary>
        /// This value is used as the Container of the general, record history and qualifications
        /// cards. Get passes Container.ResourceRequest to the base helpers directly, so changing
        /// this constant alone would not move those helper cards.
        /// </summary>
        private const Container ParentContainer = Container.ResourceRequest;

        /// <summary>
        /// Set only in the constructor and reused by every Get call on this instance.
        /// </summary>
        private readonly StandardCardConfigModel _recordHistoryInformationCard;
        private readonly SummaryCardConfigModel _summaryCard;

        /// <summary>
        /// Placed in the bottom group, unlike the other stored card, which goes in the top group.
        /// </summary>
        private readonly StandardCardConfigModel _qualificationsCard;

        /// <summary>
        /// Returns a new model and new outer arrays each call, but the stored card objects inside
        /// them are shared. The general card and the helper cards are rebuilt every time.
        /// </summary>
        public ProfileConfigurationModel Get()
        {
            // The list order is the display order within the top group: general, configurable
            // fields, then record history. The "RSQPCON" string is passed to the base helper
            // unchanged.
            var topCards = new List<CardConfigModel>
            {
                GeneralCard(),
                GetConfigurableFieldsCard(Container.ResourceRequest, "RSQPCON"),
                _recordHistoryInformationCard
            };

            // The list order is the display order within the bottom group: qualifications, then
            // workflow, knowledge and reports.
            var bottomCards = new List<CardConfigModel>
            {
                _qualificationsCard,
                GetProfileRelatedWorkflow(Container.ResourceRequest),
                GetProfileRelatedKnowledgeCard(Container.ResourceRequest),
                GetProfileRelatedReports(Container.ResourceRequest)
            };

            // Cards is a jagged array of exactly two rows, top then bottom. Summary is assigned
            // directly and is not null-filtered like the card lists.
            return new ProfileConfigurationModel
            {
                LabelConfig = new ContentModel {Pcid = 66559},
                Cards = new[] {topCards.Where(x => x != null).ToArray(), bottomCards.Where(x => x != null).ToArray()},
                Summary = _summaryCard
            };
        }

        /// <summary>
        /// Builds a new general card on each call, so callers never share its instance. There are
        /// thirteen rows. The first six leave CardColumnVisibility unset, and the remaining seven,
        /// from Function onward, set it to Details.
        /// </summary>
        private StandardCardConfigModel GeneralCard()
        {
            return new StandardCardConfigModel
            {
                Name = "General",
                Container = ParentContainer,
                LabelConfig = new ContentModel {Pcid = 66358},
                Minimized = false,
                Rows = new[]
                {
                    new StandardCardFieldConfigModel
                    {
                        // MetadataField and FieldName are independent strings, not case variants
                        // of each other. PlannedHours maps to "hours" and ManagerWorkgroup to
                        // "workgroup", so each pair must be kept in step by hand.
                        MetadataField = "Engagement",
                        FieldName = "engagement",
                        FieldType = AssociatedRequest,
                        LabelConfig = new FormatModel
                        {
                            Pcid = 66529,
                            Substitutions = new LabelModel[]
                            {
                                new DefinitionModel
                                {
                                    // This label is a FormatModel, so Pcid 66529 is filled with a
                                    // substitution taken from the SingularTitle definition of the
                                    // Engagement item. That differs from the plain ContentModel
                                    // labels on Project and Task.
                                    TitleDefinitionType = "SingularTitle",
                                    Item = "Engagement"
                                }
                            }
                        }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "Project",
                        FieldName = "project",
                        FieldType = AssociatedRequest,
                        LabelConfig = new ContentModel {Pcid = 66530}
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "Task",
                        FieldName = "task",
                        FieldType = AssociatedRequest,
                        LabelConfig = new ContentModel {Pcid = 70087}
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "StartDate",
                        FieldName = "startDate",
                        FieldType = FieldTypeEnum.Date,
                        LabelConfig = new ContentModel {Pcid = 96538}
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "EndDate",
                        FieldName = "endDate",
                        FieldType = FieldTypeEnum.Date,
                        LabelConfig = new ContentModel {Pcid = 96539}
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "PlannedHours",
                        FieldName = "hours",
                        FieldType = FieldTypeEnum.Hours,
                        LabelConfig = new ContentModel {Pcid = 96731}
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "Function",
                        FieldName = "function",
                        FieldType = AssociatedRequest,
                        LabelConfig = new ContentModel {Pcid = 96540},
                        CardColumnVisibility = Details
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "BillingOffice",
                        FieldName = "billingOffice",
                        FieldType = AssociatedRequest,
                        LabelConfig = new ContentModel {Pcid = 96729},
                        CardColumnVisibility = Details
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "BillingRole",
                        FieldName = "billingRole",
                        FieldType = AssociatedRequest,
                        LabelConfig = new ContentModel {Pcid = 96730},
                        CardColumnVisibility = Details
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "RequestedResource",
                        FieldName = "requestedResource",
                        FieldType = AssociatedRequest,
                        LabelConfig = new FormatModel
                        {

                            Pcid = 66550,
                            Substitutions = new LabelModel[]
                            {
                                new DefinitionModel
                                {
                                    // RequestedResource, AssignedResource and ResourceManager all
                                    // substitute the Resource SingularTitle. They differ only by
                                    // Pcid (66550, 66551, 66552) and by field keys.
                                    TitleDefinitionType = "SingularTitle",
                                    Item = "Resource"
                                }
                            }
                        },
                        CardColumnVisibility = Details
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "ManagerWorkgroup",
                        FieldName = "workgroup",
                        FieldType = AssociatedRequest,
                        LabelConfig = new FormatModel
                        {
                            Pcid = 66553,
                            Substitutions = new LabelModel[]
                            {
                                new DefinitionModel
                                {
                                    // The workgroup row substitutes the Workgroup SingularTitle
                                    // into Pcid 66553, while its field keys stay ManagerWorkgroup
                                    // and "workgroup".
                                    TitleDefinitionType = "SingularTitle",
                                    Item = "Workgroup"
                                }
                            }
                        },
                        CardColumnVisibility = Details
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "AssignedResource",
                        FieldName = "assignedResource",
                        FieldType = AssociatedRequest,
                        LabelConfig = new FormatModel
                        {
                            Pcid = 66551,
                            Substitutions = new LabelModel[]
                            {
                                new DefinitionModel
                                {
                                    TitleDefinitionType = "SingularTitle",
                                    Item = "Resource"
                                }
                            }
                        },
                        CardColumnVisibility = Details
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "ResourceManager",
                        FieldName = "resourceManager",
                        FieldType = AssociatedRequest,
                        LabelConfig = new FormatModel
                        {
                            Pcid = 66552,
                            Substitutions = new LabelModel[]
                            {
                                new DefinitionModel
                                {
                                    TitleDefinitionType = "SingularTitle",
                                    Item = "Resource"
                                }
                            }
                        },
                        CardColumnVisibility = Details
                    }
                },
                Children = Array.Empty<StandardCardConfigModel>(),
                UdfSectionId = "RSQPRQD"
            };
        }

        /// <summary>
        /// Builds the three cards that are shared across Get calls. Shared label constants come
        /// from the statically imported metadata classes.
        /// </summary>
        public ResourceRequestProfileConfiguration()
        {
            // Starts minimized, unlike the general and qualifications cards. It has one navigation
            // action and four date-and-user rows.
            _recordHistoryInformationCard = new StandardCardConfigModel
            {
                Name = "RecordHistory",
                Container = ParentContainer,
                LabelConfig = new ContentModel {Pcid = RecordHistoryPcid},
                Minimized = true,
                Actions = new[]
                {
                    new ActionConfigModel
                    {
                        // The navigation action passes two arguments: ResourceRequestIdParam
                        // mapped to ResourceRequestCamel, and TypeParam. Its Link is a fixed menu
                        // item with a hard-coded Guid, the key REQUESTHISTORY, Order -1, Legacy
                        // set to true and a path to an .asp page.
                        ActionType = ActionType.Navigation,
                        LabelConfig = new ContentModel {Pcid = ViewHistoryPcid},
                        Args = new Dictionary<string, string>
                        {
                            {ResourceRequestIdParam, ResourceRequestCamel},
                            {TypeParam, "mockType"},
                        },
                        Link = new MenuItemModel
                        {
                            Id = new Guid("b7c80a06-4632-4a87-8352-108a3781e3e7"),
                            Key = "REQUESTHISTORY",
                            LaunchInNewWindow = false,
                            Name = "",
                            Order = -1,
                            CloseNavDrawer = false,
                            RenderTarget = Shared.NameValueLists.RenderTarget.NewDashboard,
                            Path = "/Core/Customer/rpCustomerHistory.asp",
                            RequiresCognos = false,
                            RequiredFeatures = "",
                            Legacy = true,
                            Section = ""
                        }
                    }
                },
                Rows = new[]
                {
                    new StandardCardFieldConfigModel
                    {
                        // Rows come in updated-then-created order. Each pair has a person field of
                        // type AssociatedRequest followed by a Date field formatted with
                        // DateTimeLong.
                        MetadataField = UpdatedBy,
                        FieldName = "updatedBy",
                        FieldType = AssociatedRequest,
                        LabelConfig = new ContentModel {Pcid = UpdatedByPcid}
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = UpdatedOnUtc,
                        FieldName = "updatedOn",
                        FieldType = FieldTypeEnum.Date,
                        DateFormat = DateTimeLong,
                        LabelConfig = new ContentModel {Pcid = UpdatedOnPcid}
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = CreatedBy,
                        FieldName = "createdBy",
                        FieldType = AssociatedRequest,
                        LabelConfig = new ContentModel {Pcid = CreatedByPcid}
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = CreatedOnUtc,
                        FieldName = "createdOn",
                        FieldType = FieldTypeEnum.Date,
                        DateFormat = DateTimeLong,
                        LabelConfig = new ContentModel {Pcid = CreatedOnPcid}
                    }
                },
                Children = Array.Empty<StandardCardConfigModel>()
            };

            // The summary card has three rows of two items each. Items without a LabelConfig, such
            // as the status and name items, show only their bound value.
            _summaryCard = new SummaryCardConfigModel
            {
                Name = "Summary",
                Rows = new[]
                {
                    new SummaryCardRowModel
                    {
                        Items = new[]
                        {
                            new SummaryCardItemModel
                            {
                                // FieldName uses a dotted path, so the value is read from the name
                                // inside workflowStatus. The second item in this row has no
                                // FieldName and shows a label and an icon instead.
                                FieldName = "workflowStatus.name",
                                FieldType = WorkflowStatusDecoration,
                                Image = new ImageInfoModel {IsMdIcon = true, Path = Icons.Circle},
                                MetadataField = RecordHistory.Status
                            },
                            new SummaryCardItemModel
                            {
                                FieldType = WorkflowStatusDecoration,
                                Image = new ImageInfoModel {IsMdIcon = true, Path = Icons.Request},
                                LabelConfig = new ContentModel {Pcid = ResourceRequestSubmittedPcid}
                            }
                        }
                    },

                    new SummaryCardRowModel
                    {
                        Items = new[]
                        {
                            new SummaryCardItemModel
                            {
                                // This item is rendered as Bold with no label or metadata key.
                                FieldName = "resourceRequest.name",
                                FieldType = Bold,
                            },
                            new SummaryCardItemModel
                            {
                                FieldName = "createdOn",
                                FieldType = FieldTypeEnum.Date,
                                LabelConfig = new ContentModel {Pcid = SubmittedOnPcid},
                                MetadataField = Metadata.ResourceRequest.CreatedOn
                            }
                        }
                    },

                    new SummaryCardRowModel
                    {
                        Items = new[]
                        {
                            new SummaryCardItemModel
                            {
                                // The customer item has no LabelConfig, so only the associated
                                // value appears. The initiator item beside it carries the
                                // RequestInitiatorPcid label.
                                FieldName = "customer",
                                FieldType = AssociatedRequest,
                                MetadataField = Metadata.ResourceRequest.Customer
                            },
                            new SummaryCardItemModel
                            {
                                FieldName = "initiator",
                                FieldType = AssociatedRequest,
                                LabelConfig = new ContentModel {Pcid = RequestInitiatorPcid},
                                MetadataField = Metadata.Staffing.Assignment.InitiatorName
                            }
                        }
                    }
                }
            };
            // Holds a single row whose field is a table. The same QualificationPcid labels both
            // the card and that row.
            _qualificationsCard = new StandardCardConfigModel
            {
                Name = "Qualifications",
                Container = ParentContainer,
                LabelConfig = new ContentModel {Pcid = QualificationPcid},
                Minimized = false,
                Children = Array.Empty<StandardCardConfigModel>(),
                Rows = new[]
                {
                    new StandardCardFieldConfigModel
                    {
                        // The table reads its rows from QualificationsData. Each header's Value is
                        // the key of the column it displays: SkillCategoryName, SkillName and
                        // CompetencyTypeName.
                        LabelConfig = new ContentModel {Pcid = QualificationPcid},
                        DataTable = new DataTableModel
                        {
                            DataSource = QualificationsData,
                            Headers = new DataTableHeaderModel[]
                            {
                                new DataTableHeaderModel
                                {
                                    // The column widths are 34%, 33% and 33%, which sum to 100%.
                                    // Adding or removing a column means rebalancing these strings
                                    // by hand.
                                    Alignment = Left,
                                    DataType = TextType,
                                    LabelConfig = new ContentModel {Pcid = SkillCategoryPcid},
                                    Value = SkillCategoryName,
                                    Width = "34%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = Left,
                                    DataType = TextType,
                                    LabelConfig = new ContentModel {Pcid = SkillPcid},
                                    Value = SkillName,
                                    Width = "33%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = Left,
                                    DataType = TextType,
                                    LabelConfig = new ContentModel {Pcid = CompetencyPcid},
                                    Value = CompetencyTypeName,
                                    Width = "33%"
                                }
                            }
                        },
                        FieldType = FieldTypeEnum.Table
                    }
                },
                UdfSectionId = ResourceRequestQualifications
            };
        }
    }
}
