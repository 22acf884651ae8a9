/*
 * Builds the layout description for the request profile page: a summary card plus two ordered
 * columns of cards, each card listing its fields, Pcid labels, visibility settings and actions.
 * The constructor builds four cards once and keeps them in read-only fields, so every Get call
 * hands back those same instances. The general, resource demand, related-request and task cards
 * are rebuilt on every call. Get mixes all of these with cards from base-class helpers, drops null
 * entries and wraps the result. The execution context given to the constructor is read only when
 * Get builds the resource demand table, to choose its planning-unit column.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Albezo.BusinessServices.PlanningUnits;
using Albezo.WebApi.Models.Shell;
using Albezo.CommonServices.Framework;

namespace Albezo.CommonServices.ProfileConfiguration
{
    /// <summary>
    /// Every card this class builds or requests from the base-class helpers is tied to
    /// Container.Request, except the resource demand card, which sets no Container. An instance can
    /// only be created with a non-null execution context.
    /// </summary>
    public class RequestProfileConfiguration : BaseProfileConfiguration, IProfileConfiguration
    {
        private const Container ParentContainer = Container.Request;
        /// <summary>
        /// Built once per instance and returned by reference from every Get call, so a caller that
        /// changes this object changes what later calls return as well.
        /// </summary>
        private readonly StandardCardConfigModel _additionalDescriptionCard;
        /// <summary>
        /// Shared across Get calls in the same way as the other constructor-built cards; it holds
        /// the item layout and actions for each attachment row.
        /// </summary>
        private readonly ListCardConfigModel _attachmentsCard;
        /// <summary>
        /// Holds the context that ResourceDemandCard passes to ProfileConfigurationHelper on each
        /// Get call to choose the planning-unit label and field names. It is never null once the
        /// constructor has returned, because the constructor throws first.
        /// </summary>
        private readonly IExecutionContext _executionContext;
        /// <summary>
        /// Built once in the constructor; its launch action and its four created and updated rows
        /// do not depend on the execution context, so a single shared instance serves every call.
        /// </summary>
        private readonly StandardCardConfigModel _recordHistoryInformationCard;
        /// <summary>
        /// Placed in the result's Summary property by Get rather than in either card column, so it
        /// is handled apart from the column lists.
        /// </summary>
        private readonly SummaryCardConfigModel _summaryCard;


        /// <summary>
        /// Builds the four fixed cards first and checks the argument last. Nothing built here reads
        /// the context, so this order changes nothing except that a null argument throws only after
        /// the card objects have already been created.
        /// </summary>
        public RequestProfileConfiguration(IExecutionContext executionContext)
        {
            // The card starts minimized and has no child cards. Its three text rows all keep line
            // breaks. Only the details row limits its height, and only the details row is set to
            // ShowAlways; reason and resolution use FilterCardsOnly.
            _additionalDescriptionCard = new StandardCardConfigModel
            {
                Name = "AdditionalDescription",
                Container = Container.Request,
                LabelConfig = new ContentModel { Pcid = 66546 }, // Additional Descriptions
                Minimized = true,
                Rows = new[]
                {
                    new StandardCardFieldConfigModel
                    {
                        // MaxLines = 6 applies to this row alone. MaxLinesLimit takes a
                        // CardColumnVisibilityEnum value here, so any change to it must use that
                        // enum and not a number.
                        MetadataField = "Details",
                        FieldName = "details",
                        FieldType = FieldTypeEnum.Text,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 66547 // Details
                        },
                        SupportLineBreak = true,
                        MaxLines = 6,
                        MaxLinesLimit = CardColumnVisibilityEnum.ShowSpan,
                        CardColumnVisibility = CardColumnVisibilityEnum.ShowAlways
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "Reason",
                        FieldName = "reason",
                        FieldType = FieldTypeEnum.Text,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 66548 // Reason
                        },
                        SupportLineBreak = true,
                        CardColumnVisibility = CardColumnVisibilityEnum.FilterCardsOnly
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "Resolution",
                        FieldName = "resolution",
                        FieldType = FieldTypeEnum.Text,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 66549 // Resolution
                        },
                        SupportLineBreak = true,
                        CardColumnVisibility = CardColumnVisibilityEnum.FilterCardsOnly
                    }
                },
                Children = Array.Empty<StandardCardConfigModel>()
            };

            // Among the cards this class builds, this is the only one with Reactive = true.
            // RequiredFeatures is set to an empty string, whereas most other cards built here
            // require "VRQ". Each list item has two actions. The main action launches a legacy
            // page in the focus bar, passing the item's primaryId and attachmentId under the names
            // EntityId and tAttachId. The alternate action deletes the attachment by attachmentId,
            // and its availability is taken from the accessible override because
            // UseAccessibleOverride is true.
            _attachmentsCard = new ListCardConfigModel
            {
                Name = "Attachments",
                Container = Container.Request,
                Reactive = true,
                RequiredFeatures = string.Empty,
                LabelConfig = new ContentModel { Pcid = 73510 }, // Attachments
                Minimized = true,
                Item = new ListCardItemConfigModel
                {
                    AlternateAction = new ActionConfigModel
                    {
                        AccessibleOverride = "mockCanDeleteAttachment",
                        ActionType = ActionType.DeleteAttachment,
                        Args = new Dictionary<string, string>
                        {
                            {"attachmentId", "attachmentId"}
                        },
                        Icon = Icons.DeleteAction,
                        Name = "deleteAttachment",
                        UseAccessibleOverride = true
                    },
                    Action = new ActionConfigModel
                    {
                        ActionType = ActionType.Launch,
                        Args = new Dictionary<string, string>
                        {
                            { "EntityId", "primaryId" },
                            { "tAttachId", "attachmentId" }
                        },
                        Link = new MenuItemModel
                        {
                            Id = Guid.Parse("B60579B4-E274-44CD-90D0-F5B207527AE2"),
                            Key = "AttachmentAction",
                            Name = "",
                            Order = -1,
                            RenderTarget = Shared.NameValueLists.RenderTarget.FocusBar,
                            Path = "/Helpdesk/dlOppAttach.aspx",
                            Legacy = true,
                            Section = ""
                        }
                    },
                    Cells = new[]
                    {
                        new[]
                        {
                            new ListCardCellConfigModel
                            {
                                // Cells are laid out as two rows of two. The left cell in each row
                                // (fileName, then description) has an empty literal label, so only
                                // its value carries text. The right cells (createdBy, createdOn)
                                // take their label from a Pcid.
                                FieldName = "fileName",
                                FieldType = FieldTypeEnum.Text,
                                LabelConfig = new LiteralModel
                                {
                                    Value = string.Empty
                                },
                            },
                            new ListCardCellConfigModel
                            {
                                FieldName = "createdBy",
                                FieldType = FieldTypeEnum.Identity,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 73058 // Attached By
                                },
                            }
                        },
                        new[]
                        {
                            new ListCardCellConfigModel
                            {
                                // Here createdOn uses the short date format, while the record
                                // history card shows the same field name with ShortAndTime.
                                FieldName = "description",
                                FieldType = FieldTypeEnum.Text,
                                LabelConfig =new LiteralModel
                                {
                                    Value = string.Empty
                                },
                            },
                            new ListCardCellConfigModel
                            {
                                FieldName = "createdOn",
                                FieldType = FieldTypeEnum.DateTime,
                                LabelConfig =new ContentModel
                                {
                                    Pcid = 66121 // Attachment Date
                                },
                                DateFormat = DateFormatEnum.Short
                            }
                        }
                    }
                }
            };

            // The card starts minimized and has no child cards. One header action opens the
            // request history, and four rows show who last updated and created the record and
            // when.
            _recordHistoryInformationCard = new StandardCardConfigModel
            {
                Name = "RecordHistory",
                Container = Container.Request,
                LabelConfig = new ContentModel { Pcid = 66075 }, // Record History
                Minimized = true,
                Actions = new[]
                {
                    new ActionConfigModel
                    {
                        // The launch passes two arguments: req from the dotted path request.id and
                        // reqNum from requestNumber. Like the attachment link, the target is a
                        // legacy page in the focus bar with Order -1 and empty Name and Section.
                        // This link also sets LaunchInNewWindow and CloseNavDrawer to false
                        // explicitly.
                        ActionType = ActionType.Launch,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 66076 // Request History
                        },
                        Args = new Dictionary<string, string>
                        {
                            {"req", "request.id"},
                            {"reqNum", "requestNumber"}
                        },
                        Link = new MenuItemModel
                        {
                            Id = Guid.Parse("99E6B5AD-B09E-4378-93C1-BFB671A5F121"),
                            Key = "REQUESTHISTORY",
                            LaunchInNewWindow = false,
                            Name = "",
                            Order = -1,
                            CloseNavDrawer = false,
                            RenderTarget = Shared.NameValueLists.RenderTarget.FocusBar,
                            Path = "/HelpDesk/rpRequestHistory.asp",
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
                        // The rows come in identity and date pairs, updated first and then
                        // created. In all four rows MetadataField equals FieldName exactly, unlike
                        // most other cards here, where the two differ in case or wording. Both
                        // dates use ShortAndTime.
                        MetadataField = "updatedBy",
                        FieldName = "updatedBy",
                        FieldType = FieldTypeEnum.Identity,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 64475 // Record Updated By
                        }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "updatedOn",
                        FieldName = "updatedOn",
                        FieldType = FieldTypeEnum.DateTime,
                        DateFormat = DateFormatEnum.ShortAndTime,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 70272 // Record Updated Date
                        }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "createdBy",
                        FieldName = "createdBy",
                        FieldType = FieldTypeEnum.Identity,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 64466 // Record Created By

                        }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "createdOn",
                        FieldName = "createdOn",
                        FieldType = FieldTypeEnum.DateTime,
                        DateFormat = DateFormatEnum.ShortAndTime,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 76112 // Record Created Date
                        }
                    }
                },
                Children = Array.Empty<StandardCardConfigModel>()
            };

            // Sets only a Name and Rows, with no Container, label or Minimized flag. It holds
            // three rows of three items each, nine items in all, and Get puts it in the result's
            // Summary property instead of a card column.
            _summaryCard = new SummaryCardConfigModel
            {
                Name = "Summary",
                Rows = new[]
                {
                    new SummaryCardRowModel
                    {
                        // Only the first item in this row has a FieldName and MetadataField. The
                        // second and third items have just a Material-style icon (IsMdIcon = true)
                        // and a Pcid label, with no field bound to them.
                        Items = new[]
                        {
                            new SummaryCardItemModel
                            {
                                // The priority name sits next to a circle icon and has no
                                // LabelConfig, so it has no caption text of its own.
                                FieldName = "priority.name",
                                FieldType = FieldTypeEnum.Text,
                                MetadataField = "RequestPriority",
                                Image = new ImageInfoModel
                                {
                                    IsMdIcon = true,
                                    Path = Icons.Circle
                                }
                            },
                            new SummaryCardItemModel
                            {
                                FieldType = FieldTypeEnum.Text,
                                Image = new ImageInfoModel
                                {
                                    IsMdIcon = true,
                                    Path = Icons.TextBox
                                },
                                LabelConfig = new ContentModel { Pcid = 66554 } // Description
                            },
                            new SummaryCardItemModel
                            {
                                FieldType = FieldTypeEnum.Text,
                                Image = new ImageInfoModel
                                {
                                    IsMdIcon = true,
                                    Path = Icons.Request
                                },
                                LabelConfig = new ContentModel { Pcid = 66555 } // Additional Description
                            }
                        }
                    },
                    new SummaryCardRowModel
                    {
                        Items = new[]
                        {
                            new SummaryCardItemModel
                            {
                                // The first item of this row and of the next row (requestNumber,
                                // type.name) has no LabelConfig. The other two items in each of
                                // these rows take their caption from a Pcid. createdOn appears
                                // here under the metadata name ReportedOn.
                                FieldName = "requestNumber",
                                FieldType = FieldTypeEnum.Text,
                                MetadataField = "RequestNumber"
                            },
                            new SummaryCardItemModel
                            {
                                FieldName = "workflowStatus.name",
                                FieldType = FieldTypeEnum.Text,
                                LabelConfig = new ContentModel { Pcid = 66120 }, // Request Status
                                MetadataField = "Status"
                            },
                            new SummaryCardItemModel
                            {
                                FieldName = "createdOn",
                                FieldType = FieldTypeEnum.DateTime,
                                LabelConfig = new ContentModel { Pcid = 66557 }, // Reported On
                                MetadataField = "ReportedOn"
                            }
                        }
                    },
                    new SummaryCardRowModel
                    {
                        Items = new[]
                        {
                            new SummaryCardItemModel
                            {
                                // In this row, type.name uses MetadataField "Type", while
                                // billingType.name uses "BillingType" under the Pcid whose comment
                                // reads Request Type. When changing either item, keep its
                                // FieldName and MetadataField together.
                                FieldName = "type.name",
                                FieldType = FieldTypeEnum.Text,
                                MetadataField = "Type"
                            },
                            new SummaryCardItemModel
                            {
                                FieldName = "billingType.name",
                                FieldType = FieldTypeEnum.Text,
                                LabelConfig = new ContentModel { Pcid = 66556 }, // Request Type
                                MetadataField = "BillingType"
                            },
                            new SummaryCardItemModel
                            {
                                FieldName = "initiator",
                                FieldType = FieldTypeEnum.Identity,
                                LabelConfig = new ContentModel { Pcid = 66558 }, // Reported By
                                MetadataField = "Initiator"
                            }
                        }
                    }
                }
            };

            // Throws ArgumentNullException for a null context, so ResourceDemandCard can later
            // pass _executionContext to the helper without a null check.
            _executionContext = executionContext ?? throw new ArgumentNullException(nameof(executionContext));
        }

        /// <summary>
        /// Builds the page model again on each call. The four shared cards are reused, GeneralCard,
        /// ResourceDemandCard and RelatedTasks return new objects each time, and the Get...Card and
        /// GetProfile... calls are base-class helpers, all given Container.Request here. Null
        /// entries are removed before the columns are stored. For example, if every helper returned
        /// a card, the first column would hold 4 cards and the second 11.
        /// </summary>
        public ProfileConfigurationModel Get()
        {
            // The list order is the display order of the first column: the general card,
            // additional descriptions, the configurable fields card for section code "REQPCON",
            // and then record history.
            var firstColumnCards = new List<CardConfigModel>
            {
                GeneralCard(),
                _additionalDescriptionCard,
                GetConfigurableFieldsCard(Container.Request, "REQPCON"),
                _recordHistoryInformationCard
            };

            // The attachments card and the resource demand card come first. They are followed by
            // RelatedTasks, this class's own related-requests card, and the base-class related
            // cards in the order listed. To move a card, change its position in this list, because
            // the Where filter below keeps the order of the entries that are not null.
            var secondColumnCards = new List<CardConfigModel>
            {
                _attachmentsCard,
                ResourceDemandCard(),
                GetProfileRelatedWorkflow(Container.Request),
                GetProfileRelatedRequestsFromRequest(Container.Request),
                GetProfileRelatedOpportunitiesCard(Container.Request),
                GetProfileRelatedContractsCard(Container.Request),
                GetProfileRelatedProjectsCard(Container.Request),
                RelatedTasks(),
                GetProfileRelatedKnowledgeCard(Container.Request),
                GetProfileTeamFoldersCard(Container.Request),
                GetProfileRelatedReports(Container.Request)
            };

            // Cards is a two-element array with one array per column, first column first. Each
            // column is filtered separately, so a null in one column never shifts cards into the
            // other. If every entry in a column is null, that column becomes an empty array and
            // does not disappear.
            return new ProfileConfigurationModel
            {
                LabelConfig = new ContentModel { Pcid = 66545 }, // Request Profile
                Cards = new[]
                    {
                        firstColumnCards.Where(x => x != null).ToArray(),
                        secondColumnCards.Where(x => x != null).ToArray()
                    },
                    Summary = _summaryCard
            };
        }

        /// <summary>
        /// Protected and takes the container as a parameter, so a derived class can build the same
        /// related-requests card for another container. Get passes Container.Request. The method
        /// returns a new card on every call and never returns null.
        /// </summary>
        protected ListCardConfigModel GetProfileRelatedRequestsFromRequest(Container container)
        {
            // Requires the "VRQ" feature and starts expanded (Minimized = false). Clicking an item
            // runs a Preview action. Its single argument pairs identity with request, and its link
            // names the entity abbreviation "req" without a page path.
            return new ListCardConfigModel
            {
                Name = "RelatedRequests",
                Container = container,
                RequiredFeatures = "VRQ",
                LabelConfig = new ContentModel { Pcid = 66081 }, //Related Requests and Trouble Tickets
                Minimized = false,
                Item = new ListCardItemConfigModel
                {
                    Action = new ActionConfigModel
                    {
                        ActionType = ActionType.Preview,
                        Args = new Dictionary<string, string>
                        {
                            { "identity", "request" }
                        },
                        Link = new MenuItemModel
                        {
                            EntityAbbreviation = "req"
                        }
                    },
                    Cells = new[]
                    {
                        new[]
                        {
                            new ListCardCellConfigModel
                            {
                                // Cells are laid out as two rows of three. The left cell in each
                                // row (request.name, description) has an empty literal label. The
                                // other four cells take Pcid labels, and all six are text fields.
                                FieldName = "request.name",
                                FieldType = FieldTypeEnum.Text,
                                LabelConfig = new LiteralModel
                                {
                                    Value = string.Empty
                                },
                            },
                            new ListCardCellConfigModel
                            {
                                FieldName = "priority.name",
                                FieldType = FieldTypeEnum.Text,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66118 // Request Priority
                                }
                            },
                            new ListCardCellConfigModel
                            {
                                FieldName = "assignee.name",
                                FieldType = FieldTypeEnum.Text,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66119 // Primary Assignee
                                }
                            }
                        },
                        new[]
                        {
                            new ListCardCellConfigModel
                            {
                                // The second row shows description, status.name and type.name.
                                // type.name here is labelled with the Pcid commented as Support
                                // Type, whereas the summary card shows its type.name without a
                                // label.
                                FieldName = "description",
                                FieldType = FieldTypeEnum.Text,
                                LabelConfig = new LiteralModel
                                {
                                    Value = string.Empty
                                }
                            },
                            new ListCardCellConfigModel
                            {
                                FieldName = "status.name",
                                FieldType = FieldTypeEnum.Text,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66120 // Request Status
                                }
                            },
                            new ListCardCellConfigModel
                            {
                                FieldName = "type.name",
                                FieldType = FieldTypeEnum.Text,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66122 // Support Type
                                }
                            }
                        }
                    }
                }
            };
        }

        /// <summary>
        /// Returns a new General card on every Get call. Besides its top-level rows, it has two
        /// child cards: one for all details and one for estimates.
        /// </summary>
        private StandardCardConfigModel GeneralCard()
        {
            // Requires "VRQ", starts expanded and sets UdfSectionId to "REQPDEF", which is
            // separate from the "REQPCON" code that Get passes for the configurable fields card.
            return new StandardCardConfigModel
            {
                Name = "General",
                RequiredFeatures = "VRQ",
                Container = Container.Request,
                LabelConfig = new ContentModel { Pcid = 60161 }, // General
                Minimized = false,
                Rows = new[]
                {
                    new StandardCardFieldConfigModel
                    {
                        // ParentRequest, Product and Quantity are FilterCardsOnly, while
                        // Assignment and SupportDesk are ShowSpan. The same two fields appear
                        // again in the All Details child with FilterCardsOnly, so each one has two
                        // entries whose visibility settings differ.
                        MetadataField = "ParentRequest",
                        FieldName = "parentRequest",
                        FieldType = FieldTypeEnum.Identity,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 66525 // Parent Request
                        },
                        CardColumnVisibility = CardColumnVisibilityEnum.FilterCardsOnly
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "ShortDescription",
                        FieldName = "description",
                        FieldType = FieldTypeEnum.Text,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 66526 // Short Description
                        }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "Initiator",
                        FieldName = "initiator",
                        FieldType = FieldTypeEnum.Identity,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 66527 // Initiator
                        }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "Customer",
                        FieldName = "customer",
                        FieldType = FieldTypeEnum.Identity,
                        LabelConfig = new FormatModel
                        {
                            Pcid = 90898, // {{Customer}} or Client
                            Substitutions = new LabelModel[]
                            {
                                new DefinitionModel
                                {
                                    // The Customer label is a FormatModel: Pcid 90898 is combined
                                    // with a substitution that supplies the singular title of the
                                    // Customer definition.
                                    TitleDefinitionType = "SingularTitle",
                                    Item = "Customer"
                                }
                            }
                        }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "Engagement",
                        FieldName = "engagement",
                        FieldType = FieldTypeEnum.Identity,
                        LabelConfig = new FormatModel
                        {
                            Pcid = 90898, // {{Engagement: Singular}} or Opportunitty
                            Substitutions = new LabelModel[]
                            {
                                new DefinitionModel
                                {
                                    // Uses the same Pcid, 90898, as the Customer row. The two
                                    // labels differ only in the substituted definition item, here
                                    // Engagement, so changing that Pcid changes both labels.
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
                        FieldType = FieldTypeEnum.Identity,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 66530 // Project
                        }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "Product",
                        FieldName = "product",
                        FieldType = FieldTypeEnum.Identity,
                        LabelConfig = new DefinitionModel
                        {
                            TitleDefinitionType = "SingularTitle",
                            Item = "Product"
                        },
                        CardColumnVisibility = CardColumnVisibilityEnum.FilterCardsOnly
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "Quantity",
                        FieldName = "quantity",
                        FieldType = FieldTypeEnum.Numeric,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 64957 // Quantity
                        },
                        CardColumnVisibility = CardColumnVisibilityEnum.FilterCardsOnly
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "DateRequired",
                        FieldName = "dateRequired",
                        FieldType = FieldTypeEnum.DateTime,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 66531 // Date Required
                        }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "Assignment",
                        FieldName = "assignee",
                        FieldType = FieldTypeEnum.Identity,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 66533 // Primary Assignee
                        },
                        CardColumnVisibility = CardColumnVisibilityEnum.ShowSpan
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "SupportDesk",
                        FieldName = "helpDesk",
                        FieldType = FieldTypeEnum.Identity,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 66536 // Support Desk
                        },
                        CardColumnVisibility = CardColumnVisibilityEnum.ShowSpan
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "Suspended",
                        FieldName = "suspended",
                        FieldType = FieldTypeEnum.Boolean,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 66544, // Suspended
                        },
                        ImageMap = new ImageMapModel
                        {
                            True = new ImageInfoModel
                            {
                                IsMdIcon = true,
                                Path = Icons.BoxAlert,
                                TextColor = Colors.Warning
                            }
                        }
                    }
                },
                Children = new[]
                {
                    new StandardCardConfigModel
                    {
                        // The child cards set only a LabelConfig and Rows, with no Name, Container
                        // or Minimized flag. This first child repeats Assignment and SupportDesk
                        // with FilterCardsOnly and adds category, sub-category, responsible, SLA
                        // and reference fields, plus three numeric hour fields: response,
                        // resolution and escalation.
                        LabelConfig = new ContentModel { Pcid = 66532 }, // All Details
                        Rows = new[]
                        {
                            new StandardCardFieldConfigModel
                            {
                                // This row matches the top-level Assignment row in MetadataField,
                                // FieldName and Pcid, and differs only in CardColumnVisibility
                                // (FilterCardsOnly here, ShowSpan above). Keep both entries in
                                // step when changing the field.
                                MetadataField = "Assignment",
                                FieldName = "assignee",
                                FieldType = FieldTypeEnum.Identity,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66533 // Primary Assignee
                                },
                                CardColumnVisibility = CardColumnVisibilityEnum.FilterCardsOnly
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "Category",
                                FieldName = "category.name",
                                FieldType = FieldTypeEnum.Text,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66534 // Request Category
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "SubCategory",
                                FieldName = "subCategory.name",
                                FieldType = FieldTypeEnum.Text,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66535 // Request Sub Category
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "SupportDesk",
                                FieldName = "helpDesk",
                                FieldType = FieldTypeEnum.Identity,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66536 // Support Desk
                                },
                                CardColumnVisibility = CardColumnVisibilityEnum.FilterCardsOnly
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "Responsible",
                                FieldName = "responsible",
                                FieldType = FieldTypeEnum.Identity,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66537 // Responsible
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "SLA",
                                FieldName = "serviceLevelAgreement",
                                FieldType = FieldTypeEnum.Text,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66538 // SLA
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "SuppResponse",
                                FieldName = "responseHours",
                                FieldType = FieldTypeEnum.Numeric,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66539 // Support Response
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "SuppResolution",
                                FieldName = "resolutionHours",
                                FieldType = FieldTypeEnum.Numeric,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66540 // Support Resolution
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "SuppEscalation",
                                FieldName = "escalationHours",
                                FieldType = FieldTypeEnum.Numeric,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66541 // Support Escalation
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "RefeNumber",
                                FieldName = "referenceNumber",
                                FieldType = FieldTypeEnum.Text,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66543 // Reference Number
                                }
                            }
                        }
                    },
                    new StandardCardConfigModel
                    {
                        LabelConfig = new ContentModel { Pcid = 97043 }, // Estimates
                        Rows = new []
                        {
                            new StandardCardFieldConfigModel
                            {
                                // All four estimate rows are numeric and read from the nested
                                // estimates object. The metadata and field names do not correspond
                                // one to one: EstSystemCost maps to estimates.expenseCost and
                                // EstOtherCosts to estimates.productCost.
                                MetadataField = "EstEffortHrs",
                                FieldName = "estimates.hours",
                                FieldType = FieldTypeEnum.Numeric,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 97055 // Estimated Consulting Hours
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "EstServCosts",
                                FieldName = "estimates.serviceCost",
                                FieldType = FieldTypeEnum.Numeric,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 97057 // Estimated Consulting Costs
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "EstSystemCost",
                                FieldName = "estimates.expenseCost",
                                FieldType = FieldTypeEnum.Numeric,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 97056 // Estimated Expenses
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "EstOtherCosts",
                                FieldName = "estimates.productCost",
                                FieldType = FieldTypeEnum.Numeric,
                                LabelConfig = new FormatModel
                                {
                                    Pcid = 97058, // Estimated {{Product}} Costs
                                    Substitutions = new LabelModel[]
                                    {
                                        new DefinitionModel
                                        {
                                            // The product-cost label is a FormatModel that places
                                            // the singular Product title into Pcid 97058. The
                                            // Product row of the parent card uses the same
                                            // definition directly as its whole label.
                                            TitleDefinitionType = "SingularTitle",
                                            Item = "Product"
                                        }
                                    }
                                }
                            }
                        }
                    }
                },
                UdfSectionId = "REQPDEF"
            };
        }

        /// <summary>
        /// Returns a new linked-tasks card on every Get call. It requires "VRQ" and starts
        /// expanded, like the related-requests card.
        /// </summary>
        private ListCardConfigModel RelatedTasks()
        {
            // The Preview action on each task row passes identity as project and uses the entity
            // abbreviation "prj", so clicking a task previews its project rather than the task
            // record.
            return new ListCardConfigModel
            {
                Name = "RelatedTasks",
                Container = Container.Request,
                RequiredFeatures = "VRQ",
                LabelConfig = new ContentModel { Pcid = 66563 }, // Tasks Linked
                Minimized = false,
                Item = new ListCardItemConfigModel
                {
                    Action = new ActionConfigModel
                    {
                        ActionType = ActionType.Preview,
                        Args = new Dictionary<string, string>
                        {
                            { "identity", "project" }
                        },
                        Link = new MenuItemModel
                        {
                            EntityAbbreviation = "prj"
                        }
                    },
                    Cells = new[]
                    {
                        new[]
                        {
                            new ListCardCellConfigModel
                            {
                                // Cells are laid out as two rows of three. The first cell in each
                                // row (task.name, project.name) has no LabelConfig at all, not
                                // even the empty literal label used in the other list cards. The
                                // date and project manager cells add a TooltipConfig.
                                FieldName = "task.name",
                                FieldType = FieldTypeEnum.Text
                            },
                            new ListCardCellConfigModel
                            {
                                FieldName = "plannedFinish",
                                FieldType = FieldTypeEnum.DateTime,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66564 // Task Finish Date
                                },
                                TooltipConfig = new ContentModel
                                {
                                    Pcid = 66565 // Finish Tooltip
                                },
                                DateFormat = DateFormatEnum.Short
                            },
                            new ListCardCellConfigModel
                            {
                                FieldName = "plannedHours",
                                FieldType = FieldTypeEnum.Numeric,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 75150 // Task Hours
                                }
                            }
                        },
                        new[]
                        {
                            new ListCardCellConfigModel
                            {
                                // The second row pairs project.name with plannedStart and
                                // manager.name. plannedStart, like plannedFinish, uses the short
                                // date format.
                                FieldName = "project.name",
                                FieldType = FieldTypeEnum.Text,
                            },
                            new ListCardCellConfigModel
                            {
                                FieldName = "plannedStart",
                                FieldType = FieldTypeEnum.DateTime,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66566 // Task Start Date
                                },
                                TooltipConfig = new ContentModel
                                {
                                    Pcid = 66567 // Start Tooltip
                                },
                                DateFormat = DateFormatEnum.Short
                            },
                            new ListCardCellConfigModel
                            {
                                FieldName = "manager.name",
                                FieldType = FieldTypeEnum.Text,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66050 // Project Manager
                                },
                                TooltipConfig = new ContentModel
                                {
                                    Pcid = 66106 // Project Manager Tooltip
                                }
                            }
                        }
                    }
                }
            };
        }

        /// <summary>
        /// Returns a new card on every Get call, because its effort column depends on
        /// _executionContext. It therefore cannot be built in the constructor like the four fixed
        /// cards unless the context is read there instead.
        /// </summary>
        private StandardCardConfigModel ResourceDemandCard()
        {
            // Unlike the other cards built here, it sets no Container and no RequiredFeatures. It
            // starts minimized and has a single row holding a data table.
            return new StandardCardConfigModel
            {
                Name = "ResourceDemand",
                LabelConfig = new ContentModel { Pcid = 95153 }, // "Resource Demand",
                Minimized = true,
                Children = Array.Empty<StandardCardConfigModel>(),
                Rows = new[]
                {
                    new StandardCardFieldConfigModel
                    {
                        // The row reuses the card's own Pcid as its label. Its field type is
                        // DataTable, so its content comes from the DataTableModel below, fed by
                        // the data source named "ResourceDemandData".
                        LabelConfig = new ContentModel
                        {
                            Pcid = 95153 // "Resource Demand"
                        },
                        FieldType = FieldTypeEnum.DataTable,
                        DataTable = new DataTableModel
                        {
                            DataSource = "ResourceDemandData",
                            Headers = new[]
                            {
                                new DataTableHeaderModel
                                {
                                    // The table has nine columns. Resource, workgroup and role are
                                    // left-aligned text-or-link columns. Effort, start date and
                                    // end date are right-aligned. The three indicator columns at
                                    // the end are centred and have PrimaryColumn = false. The
                                    // effort column calls ProfileConfigurationHelper three times:
                                    // for its label, its MetadataField and its Value key. All
                                    // three calls list the alternatives in the same order, so one
                                    // planning unit gives a matching label, metadata field and
                                    // key; for example, the second choice gives Pcid 61874,
                                    // "EffortFTE" and "fte".
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.TextOrLink,
                                    LabelConfig = new DefinitionModel {TitleDefinitionType = "SingularTitle", Item = "Resource"},
                                    MetadataField = "Resource",
                                    Value = "resource"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.TextOrLink,
                                    LabelConfig = new DefinitionModel {TitleDefinitionType = "SingularTitle", Item = "Workgroup"},
                                    MetadataField = "Workgroup",
                                    Value = "workgroup"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.TextOrLink,
                                    LabelConfig = new ContentModel {Pcid = 40564}, // Role
                                    MetadataField = "RDFunction",
                                    Value = "function"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Number,
                                    LabelConfig = new ContentModel {Pcid = ProfileConfigurationHelper.GetPlanningUnitPcid(_executionContext, PlanningEntities.Demand, 61873, 61874, 95602) }, // Days/FTE/Hours
                                    MetadataField = ProfileConfigurationHelper.GetPlanningUnitField(_executionContext, PlanningEntities.Demand, "EffortDays", "EffortFTE", "Effort"),
                                    Value = ProfileConfigurationHelper.GetPlanningUnitField(_executionContext, PlanningEntities.Demand, "days", "fte", "hours")
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Date,
                                    LabelConfig = new ContentModel {Pcid = 97621}, // Start Date
                                    MetadataField = "StartDate",
                                    Value = "startDate"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Date,
                                    LabelConfig = new ContentModel {Pcid = 93654}, // End Date
                                    MetadataField = "EndDate",
                                    Value = "endDate"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Center,
                                    DataType = DataTableColumnDataTypeEnum.Indicator,
                                    LabelConfig = new ContentModel {Pcid = 70783}, // Resource Availability
                                    MetadataField = "Softbooked",
                                    Value = "softbooked",
                                    PrimaryColumn = false
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Center,
                                    DataType = DataTableColumnDataTypeEnum.Indicator,
                                    LabelConfig = new ContentModel {Pcid = 70784}, // Updated Resource Availability
                                    MetadataField = "UpdateAvailability",
                                    Value = "addToCalendar",
                                    PrimaryColumn = false
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Center,
                                    DataType = DataTableColumnDataTypeEnum.Indicator,
                                    LabelConfig = new ContentModel {Pcid = 70785}, // Resource Assigned on Timesheets
                                    MetadataField = "ShowOnTimesheet",
                                    Value = "showOnTimesheet",
                                    PrimaryColumn = false
                                }
                            }
                        }
                    }
                }
            };
        }
    }
}
