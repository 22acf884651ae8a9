/*
 * Builds the layout description for the contract (engagement) profile page. Get gathers a main
 * column and a sidebar column of cards, removes null entries from each and wraps them with a title
 * label and the summary card. Most cards come from fields of this class or from shared helper
 * methods that take Container.Engagement. ProjectedResourcesCard is the only card assembled here:
 * a data table of projected resources plus a nested card with three Boolean settings. Each call to
 * Get builds new lists and a new projected resources card, while field-backed cards are placed
 * into the lists as they are.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Albezo.BusinessServices.PlanningUnits;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.Shell;

namespace Albezo.CommonServices.ProfileConfiguration
{
    #pragma warning disable CS0618 // Disable warning: type or member is obsolete
    public partial class ContractProfileConfiguration : BaseProfileConfiguration, IProfileConfiguration
    {
        /// <summary>
        /// Returns the whole page model in one pass and has no inputs. The result's Cards is a
        /// jagged array with exactly two inner arrays: index 0 is the main column and index 1 is
        /// the sidebar.
        /// </summary>
        public ProfileConfigurationModel Get()
        {
            // The ten main column entries keep their written order, because the Where filter below
            // keeps order. Moving an entry here moves its card on the page. The configurable
            // fields card is requested for the engagement container with the "ENGPCON" key.
            var card = new List<CardConfigModel>
            {
                _generalCard,
                _timeExpenseCard,
                _billingInfoCard,
                _splitBillingCard,
                _contractLimitsCard,
                _workLocationAndWorkCodesCard,
                _revenueRecognitionCard,
                _productsCard,
                GetConfigurableFieldsCard(Container.Engagement, "ENGPCON"),
                _recordHistoryInformationCard
            };

            // The twelve sidebar entries mix helper results, fields and the locally built
            // projected resources card. The filter below drops any entry that is null, so the
            // remaining entries keep their order without gaps.
            var sidebarCard = new List<CardConfigModel>
            {
                GetProfileRelatedProjectsCard(Container.Engagement),
                _relatedProjectsUdf,
                GetProfileRelatedInvoices(Container.Engagement),
                _billingRolesAndRatesCard,
                GetProfileRelatedBudgetRevisions(Container.Engagement),
                ProjectedResourcesCard(),
                _fixedFeesCard,
                _requestProcessingRulesCard,
                _requestSlaCard,
                GetProfileRelatedKnowledgeCard(Container.Engagement),
                GetProfileTeamFoldersCard(Container.Engagement),
                GetProfileRelatedReports(Container.Engagement)
            };

            // Nulls are filtered only when the two arrays are built, so the lists above may hold
            // null entries. For example, if the configurable fields helper returned null, the main
            // column would hold nine cards instead of ten. Summary is passed through as the
            // _summaryCard field value and is not filtered.
            return new ProfileConfigurationModel
            {
                LabelConfig = new FormatModel
                {
                    Pcid = 66144,
                    Substitutions = new LabelModel[]
                    {
                        new DefinitionModel
                        {
                            // The page title is a formatted label, Pcid 66144, with one
                            // substitution that asks for the singular title of the Engagement
                            // definition.
                            TitleDefinitionType = Definitions.SingularTitle,
                            Item = Definitions.Engagement
                        }
                    }
                },
                Cards = new[]
                {
                    card.Where(x => x != null).ToArray(),
                    sidebarCard.Where(x => x != null).ToArray()
                },
                Summary = _summaryCard
            };
        }

        /// <summary>
        /// Creates a fresh card each time it is called and never returns null, so this sidebar slot
        /// always survives the null filter in Get. The card has one row holding a data table and
        /// one child card holding settings. The child is attached after the object initializer, so
        /// it is always set before the card is returned.
        /// </summary>
        private StandardCardConfigModel ProjectedResourcesCard()
        {
            // The card itself and its single row both use Pcid 97419 for their labels. The card is
            // named "ProjectedResources", belongs to the engagement container and is created with
            // Minimized set to false.
            var card = new StandardCardConfigModel
            {
                Name = "ProjectedResources",
                Container = Container.Engagement,
                LabelConfig = new ContentModel {Pcid = 97419},
                Minimized = false,
                Rows = new[]
                {
                    new StandardCardFieldConfigModel
                    {
                        // The row is a card-type field whose content is the data table. DataSource
                        // "ProjectedResourcesData" names the data set the table binds to. Each
                        // header's Value is the column key string, and DataType and Alignment are
                        // set per column.
                        LabelConfig = new ContentModel {Pcid = 97419},
                        DataTable = new DataTableModel {
                            DataSource = "ProjectedResourcesData",
                            Headers = new []
                            {
                                new DataTableHeaderModel()
                                {
                                    // There are fourteen headers. Boolean columns are centered,
                                    // dates and the planning-unit number are right-aligned, and
                                    // the rest are left-aligned. Only some headers set
                                    // PrimaryColumn to false explicitly; the others keep the
                                    // model's default.
                                    Alignment = DataTableColumnAlignmentEnum.center,
                                    DataType = DataTableColumnDataTypeEnum.Boolean,
                                    LabelConfig = new ContentModel {Pcid = 91645},
                                    Value = "taskCreated"
                                },
                                new DataTableHeaderModel()
                                {
                                    Alignment = DataTableColumnAlignmentEnum.left,
                                    DataType = DataTableColumnDataTypeEnum.Link,
                                    LabelConfig = new FormatModel
                                    {
                                        Pcid = 61726,
                                        Substitutions = new LabelModel[]
                                        {
                                            new DefinitionModel
                                            {
                                                // The "resource" column label, Pcid 61726, gets the
                                                // singular Resource title substituted in.
                                                TitleDefinitionType = Definitions.SingularTitle,
                                                Item = Definitions.Resource
                                            }
                                        }
                                    },
                                    Value = "resource"
                                },
                                new DataTableHeaderModel()
                                {
                                    Alignment = DataTableColumnAlignmentEnum.left,
                                    DataType = DataTableColumnDataTypeEnum.Link,
                                    LabelConfig = new FormatModel
                                    {
                                        Pcid = 61727,
                                        Substitutions = new LabelModel[]
                                        {
                                            new DefinitionModel
                                            {
                                                // The "requestedResource" column uses a different
                                                // format, Pcid 61727, with the same singular
                                                // Resource substitution. The number column that
                                                // follows asks the helpers for both its label Pcid
                                                // and its field key. Both calls get the same
                                                // execution context and
                                                // PlanningEntities.ProjectSchedule, with
                                                // alternatives in matching order: 61728 with
                                                // estimatedDays, 61729 with estimatedFTE, and 62369
                                                // with estimatedHours. Keep the two lists in step
                                                // when editing, or the label and the value could
                                                // describe different units. The request status
                                                // column carries an Open action with "identity" and
                                                // "entityType" args and a link whose
                                                // EntityAbbreviation is "rsq".
                                                TitleDefinitionType = Definitions.SingularTitle,
                                                Item = Definitions.Resource
                                            }
                                        }
                                    },
                                    Value = "requestedResource"
                                },
                                new DataTableHeaderModel()
                                {
                                    Alignment = DataTableColumnAlignmentEnum.left,
                                    DataType = DataTableColumnDataTypeEnum.Link,
                                    LabelConfig = new ContentModel {Pcid = 92854},
                                    PrimaryColumn = false,
                                    Value = "function"
                                },
                                new DataTableHeaderModel()
                                {
                                    Alignment = DataTableColumnAlignmentEnum.left,
                                    DataType = DataTableColumnDataTypeEnum.Link,
                                    LabelConfig = new ContentModel {Pcid = 95033},
                                    PrimaryColumn = false,
                                    Value = "billingOffice"
                                },
                                new DataTableHeaderModel()
                                {
                                    Alignment = DataTableColumnAlignmentEnum.left,
                                    DataType = DataTableColumnDataTypeEnum.Link,
                                    LabelConfig = new ContentModel {Pcid = 64218},
                                    PrimaryColumn = false,
                                    Value = "billingRole"
                                },
                                new DataTableHeaderModel()
                                {
                                    Alignment = DataTableColumnAlignmentEnum.right,
                                    DataType = DataTableColumnDataTypeEnum.Number,
                                    LabelConfig = new ContentModel
                                    {
                                        Pcid = ProfileConfigurationHelper.GetPlanningUnitPcid(
                                            _executionContext,
                                            PlanningEntities.ProjectSchedule, 
                                            61728, 61729, 62369)
                                    },
                                    PrimaryColumn = false,
                                    Value = ProfileConfigurationHelper.GetPlanningUnitField(
                                        _executionContext,
                                        PlanningEntities.ProjectSchedule,
                                        "estimatedDays",
                                        "estimatedFTE",
                                        "estimatedHours"
                                    ) 
                                },
                                new DataTableHeaderModel()
                                {
                                    Alignment = DataTableColumnAlignmentEnum.right,
                                    DataType = DataTableColumnDataTypeEnum.Date,
                                    LabelConfig = new ContentModel {Pcid = 73876},
                                    Value = "startDate"
                                },
                                new DataTableHeaderModel()
                                {
                                    Alignment = DataTableColumnAlignmentEnum.right,
                                    DataType = DataTableColumnDataTypeEnum.Date,
                                    LabelConfig = new ContentModel {Pcid = 62370},
                                    Value = "finishDate"
                                },
                                new DataTableHeaderModel
                                {
                                    Action = new ActionConfigModel
                                    {
                                        ActionType = ActionType.Open,
                                        Args = new Dictionary<string, string>
                                        {
                                            {"identity","mockRequestStatus"},
                                            {"entityType","mockEntityType"}
                                        },
                                        Link = new MenuItemModel
                                        {
                                            EntityAbbreviation = "rsq"
                                        }
                                    },
                                    Alignment = DataTableColumnAlignmentEnum.left,
                                    DataType = DataTableColumnDataTypeEnum.Link,
                                    LabelConfig = new ContentModel {Pcid = 93261},
                                    PrimaryColumn = false,
                                    Value = "mockRequestStatus"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.left,
                                    DataType = DataTableColumnDataTypeEnum.Comment,
                                    LabelConfig = new ContentModel {Pcid = 76053},
                                    PrimaryColumn = false,
                                    Value = "comments"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.center,
                                    DataType = DataTableColumnDataTypeEnum.Boolean,
                                    LabelConfig = new ContentModel { Pcid = 98283 },
                                    PrimaryColumn = false,
                                    Value = "capital"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.center,
                                    DataType = DataTableColumnDataTypeEnum.Boolean,
                                    LabelConfig = new ContentModel { Pcid = 95705 },
                                    PrimaryColumn = false,
                                    Value = "softBooked"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.left,
                                    DataType = DataTableColumnDataTypeEnum.Comment,
                                    LabelConfig = new ContentModel { Pcid = 97458 },
                                    Value = "mockQualifications"
                                }
                            }

                        },
                        FieldType = FieldTypeEnum.Card
                    }
                }
            };

            // The child array holds one card whose rows are three Boolean settings. Each row pairs
            // a MetadataField name with the FieldName key the value is read and written under.
            card.Children = new[]
            {
                new StandardCardConfigModel
                {
                    // The child's label is a literal empty string rather than a Pcid. Its Children
                    // is set to an empty array instead of being left unset, so anything walking
                    // the card tree finds an empty collection at this level.
                    LabelConfig = new LiteralModel { Value = string.Empty },
                    Children = Array.Empty<StandardCardConfigModel>(),
                    Rows = new[]
                    {
                        new StandardCardFieldConfigModel()
                        {
                            // The first setting maps TaskRestriction metadata to
                            // "overrideTaskRestriction". The next two map AllowPrjResourceRequest
                            // and AllowTaskResourceRequest to the project-level and task-level
                            // resource request flags, with plain labels Pcid 66221 and 66222.
                            MetadataField = "TaskRestriction",
                            FieldName = "overrideTaskRestriction",
                            FieldType = FieldTypeEnum.Boolean,
                            LabelConfig = new FormatModel
                            {
                                Pcid = 66220,
                                Substitutions = new LabelModel[]
                                {
                                    new DefinitionModel
                                    {
                                        // The first setting's label, Pcid 66220, substitutes the
                                        // singular Resource title, the same substitution used by
                                        // the resource columns above.
                                        TitleDefinitionType = Definitions.SingularTitle,
                                        Item = Definitions.Resource
                                    }
                                }
                            }
                        },
                        new StandardCardFieldConfigModel
                        {
                            MetadataField = "AllowPrjResourceRequest",
                            FieldName = "enableResourceRequestProjectLevel",
                            FieldType = FieldTypeEnum.Boolean,
                            LabelConfig = new ContentModel {Pcid = 66221}
                        },
                        new StandardCardFieldConfigModel
                        {
                            MetadataField = "AllowTaskResourceRequest",
                            FieldName = "enableResourceRequestTaskLevel",
                            FieldType = FieldTypeEnum.Boolean,
                            LabelConfig = new ContentModel {Pcid = 66222}
                        }
                    }
                }
            };

            // The returned card is used in Get's sidebar list between the budget revisions card
            // and the fixed fees card.
            return card;
        }
    }
    #pragma warning restore CS0618 // Restore warning
}
