/*
 * Builds the configuration model for a project profile page: which cards it shows, which fields
 * and table columns each card holds, and how labels, links and icons are set. Get is the public
 * entry point. It gathers nine cards into a first group and nine into a second, drops null
 * entries, and adds a summary card. Some cards are fixed object graphs held in readonly fields.
 * The rest are built by private methods on each call, because their planning-unit columns and
 * labels depend on the injected execution context, and C# field initializers cannot read that
 * instance field.
 */
using Albezo.BusinessServices.PlanningUnits;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Shared.NameValueLists;
using Albezo.WebApi.Models.Shell;
using SystemArray = System.Array;
using SystemLinq = System.Linq.Enumerable;

namespace Albezo.CommonServices.ProfileConfiguration
{
    /// <summary>
    /// Implements IProfileConfiguration on top of BaseProfileConfiguration. The inherited helpers
    /// GetConfigurableFieldsCard, GetProfileRelated..., and GetProfileTeamFoldersCard supply half
    /// of the cards Get lists. Field-based cards are created once per instance, so repeated Get
    /// calls on the same object return the very same card objects for them. Cards produced by the
    /// private builder methods are new on every call.
    /// </summary>
    public class ProjectProfileConfiguration : BaseProfileConfiguration, IProfileConfiguration
    {
        /// <summary>
        /// Every card built in this class is tagged with this container, and Get also passes it to
        /// each inherited card helper. Because it is const rather than an instance field, the
        /// readonly field initializers below may refer to it; they cannot reference
        /// _executionContext.
        /// </summary>
        private const Container ParentContainer = Container.Project;
        /// <summary>
        /// Read only by the planning-unit helper calls inside FiscalYearBreakDownCard, GeneralCard,
        /// ProjectProfileStatus, ProjectTeamCard and SummaryCard, all of which run only from Get.
        /// It is assigned once in the constructor, which rejects null, so those calls never receive
        /// a null context.
        /// </summary>
        private readonly IExecutionContext _executionContext;
        /// <summary>
        /// Finance card. Its seven top-level rows are all marked for the left column, and every one
        /// of them appears again inside the four child sections, where rows carry no column
        /// setting. A change to one copy of a field (metadata key, field path or label id) does not
        /// reach its twin, so both have to be edited together. Each child closes the nesting with
        /// an empty Children array. UdfSectionId ties this card to the section key PRJPBUI.
        /// </summary>
        private readonly StandardCardConfigModel _financeCard = new()
        {
            Name = "FinanceInfo",
            LabelConfig = new ContentModel { Pcid = 66402 },
            RequiredFeatures = "VPJ",
            Container = ParentContainer,
            Minimized = false,
            Rows = new[]
            {
                new StandardCardFieldConfigModel
                {
                    // Each row pairs a MetadataField key with a camel-case FieldName. The two
                    // often differ in more than case, for example ProjTimeApp and
                    // primaryTimeApprover, so one cannot be derived from the other. Both must be
                    // spelled exactly. The Billable row below adds an ImageMap that gives the true
                    // and false values different svg images and text colours.
                    MetadataField = "BillingContact",
                    FieldName = "billingContact",
                    FieldType = FieldTypeEnum.Name,
                    LabelConfig = new ContentModel { Pcid = 91710 },
                    CardColumnVisibility = CardColumnVisibilityEnum.LeftColumn
                },
                new StandardCardFieldConfigModel
                {
                    MetadataField = "FPBillingOffice",
                    FieldName = "fpBillingOffice",
                    FieldType = FieldTypeEnum.Name,
                    LabelConfig = new ContentModel { Pcid = 66217 },
                    CardColumnVisibility = CardColumnVisibilityEnum.LeftColumn
                },
                new StandardCardFieldConfigModel
                {
                    MetadataField = "CostCenter",
                    FieldName = "costCenter",
                    FieldType = FieldTypeEnum.Name,
                    LabelConfig = new ContentModel { Pcid = 92494 },
                    CardColumnVisibility = CardColumnVisibilityEnum.LeftColumn
                },
                new StandardCardFieldConfigModel
                {
                    MetadataField = "Billable",
                    FieldName = "billable",
                    FieldType = FieldTypeEnum.Boolean,
                    LabelConfig = new ContentModel { Pcid = 66067 },
                    CardColumnVisibility = CardColumnVisibilityEnum.LeftColumn,
                    ImageMap = new ImageMapModel
                    {
                        True = new ImageInfoModel { Path = "/Images/prism/billable.svg", TextColor = Colors.Active },
                        False = new ImageInfoModel { Path = "/Images/prism/non-billable.svg", TextColor = Colors.Label }
                    }
                },
                new StandardCardFieldConfigModel
                {
                    MetadataField = "ProjTimeApp",
                    FieldName = "primaryTimeApprover",
                    FieldType = FieldTypeEnum.Name,
                    LabelConfig = new ContentModel { Pcid = 65237 },
                    CardColumnVisibility = CardColumnVisibilityEnum.LeftColumn
                },
                new StandardCardFieldConfigModel
                {
                    MetadataField = "ExpApp",
                    FieldName = "contractExpenseApprover",
                    FieldType = FieldTypeEnum.Name,
                    LabelConfig = new ContentModel { Pcid = 66129 },
                    CardColumnVisibility = CardColumnVisibilityEnum.LeftColumn
                },
                new StandardCardFieldConfigModel
                {
                    MetadataField = "Value",
                    FieldName = "projectValue",
                    FieldType = FieldTypeEnum.Number,
                    LabelConfig = new ContentModel { Pcid = 91502 },
                    PostFixFieldName = "currency.id",
                    CardColumnVisibility = CardColumnVisibilityEnum.LeftColumn
                }
            },
            Children = new[]
            {
                new StandardCardConfigModel
                {
                    // First child section: the four billing fields repeated from the top rows,
                    // including the Billable image map, which is rebuilt here as separate
                    // ImageMapModel and ImageInfoModel instances rather than shared with the top
                    // row.
                    LabelConfig = new ContentModel { Pcid = 66130 },
                    Rows = new[]
                    {
                        new StandardCardFieldConfigModel
                        {
                            // Same MetadataField, FieldName, FieldType and label Pcid as the
                            // top-level BillingContact row. Only CardColumnVisibility is left out.
                            MetadataField = "BillingContact",
                            FieldName = "billingContact",
                            FieldType = FieldTypeEnum.Name,
                            LabelConfig = new ContentModel { Pcid = 91710 }
                        },
                        new StandardCardFieldConfigModel
                        {
                            MetadataField = "FPBillingOffice",
                            FieldName = "fpBillingOffice",
                            FieldType = FieldTypeEnum.Name,
                            LabelConfig = new ContentModel { Pcid = 66217 }
                        },
                        new StandardCardFieldConfigModel
                        {
                            MetadataField = "CostCenter",
                            FieldName = "costCenter",
                            FieldType = FieldTypeEnum.Name,
                            LabelConfig = new ContentModel { Pcid = 92494 }
                        },
                        new StandardCardFieldConfigModel
                        {
                            MetadataField = "Billable",
                            FieldName = "billable",
                            FieldType = FieldTypeEnum.Boolean,
                            LabelConfig = new ContentModel { Pcid = 66067 },
                            ImageMap = new ImageMapModel
                            {
                                True = new ImageInfoModel { Path = "/Images/prism/billable.svg", TextColor = Colors.Active },
                                False = new ImageInfoModel { Path = "/Images/prism/non-billable.svg", TextColor = Colors.Label }
                            }
                        }
                    },
                    Children = SystemArray.Empty<StandardCardConfigModel>()
                },
                new StandardCardConfigModel
                {
                    LabelConfig = new ContentModel { Pcid = 66138 },
                    Rows = new[]
                    {
                        new StandardCardFieldConfigModel
                        {
                            // Time approval section. The primary approver row repeats a top-level
                            // row, while the secondary approver and the AllowProjTimeApp flag
                            // appear only here. The trailing commas after LabelConfig are allowed
                            // in C# object initializers and change nothing.
                            MetadataField = "ProjTimeApp",
                            FieldName = "primaryTimeApprover",
                            FieldType = FieldTypeEnum.Name,
                            LabelConfig = new ContentModel { Pcid = 65237 },
                        },
                        new StandardCardFieldConfigModel
                        {
                            MetadataField = "SecondProjTimeApp",
                            FieldName = "secondaryTimeApprover",
                            FieldType = FieldTypeEnum.Name,
                            LabelConfig = new ContentModel { Pcid = 66137 },
                        },
                        new StandardCardFieldConfigModel
                        {
                            MetadataField = "AllowProjTimeApp",
                            FieldName = "timeApprovalEnabled",
                            FieldType = FieldTypeEnum.Boolean,
                            LabelConfig = new ContentModel { Pcid = 90107 },
                        }
                    },
                    Children = SystemArray.Empty<StandardCardConfigModel>()
                },
                new StandardCardConfigModel
                {
                    LabelConfig = new ContentModel { Pcid = 92883 },
                    Rows = new[]
                    {
                        new StandardCardFieldConfigModel
                        {
                            // Expense section with four rows. The approver row repeats a top-level
                            // row. The three rows after it use FormatModel labels: a Pcid plus a
                            // substitution list holding one DefinitionModel that asks for the
                            // PluralTitle of Resource. Their label text is composed from two parts
                            // instead of coming from a single content id.
                            MetadataField = "ExpApp",
                            FieldName = "contractExpenseApprover",
                            FieldType = FieldTypeEnum.Name,
                            LabelConfig = new ContentModel { Pcid = 66129 },
                        },
                        new StandardCardFieldConfigModel
                        {
                            MetadataField = "ExpenseOnlyUsers",
                            FieldName = "expenseResources",
                            FieldType = FieldTypeEnum.BusinessEntityCollection,
                            LabelConfig = new FormatModel
                            {
                                Pcid = 66131,
                                Substitutions = new LabelModel[]
                                {
                                    new DefinitionModel
                                    {
                                        // The same PluralTitle/Resource substitution is used by
                                        // all three FormatModel labels in this section. Each label
                                        // creates its own DefinitionModel and LabelModel array, so
                                        // editing one leaves the others untouched.
                                        TitleDefinitionType = "PluralTitle",
                                        Item = "Resource",
                                    },
                                }
                            },
                        },
                        new StandardCardFieldConfigModel
                        {
                            MetadataField = "AllowTaskExpenses",
                            FieldName = "allowTaskExpenses",
                            FieldType = FieldTypeEnum.Boolean,
                            LabelConfig = new FormatModel
                            {
                                Pcid = 66132,
                                Substitutions = new LabelModel[]
                                {
                                    new DefinitionModel
                                    {
                                        // AllowTaskExpenses and AllowExpOver are Boolean rows.
                                        // Only their Pcid (66132, 66133) separates their labels
                                        // from each other and from the collection row above.
                                        TitleDefinitionType = "PluralTitle",
                                        Item = "Resource",
                                    },
                                }
                            },
                        },
                        new StandardCardFieldConfigModel
                        {
                            MetadataField = "AllowExpOver",
                            FieldName = "allowExpenseOverride",
                            FieldType = FieldTypeEnum.Boolean,
                            LabelConfig = new FormatModel
                            {
                                Pcid = 66133,
                                Substitutions = new LabelModel[]
                                {
                                    new DefinitionModel
                                    {
                                        // Last substitution in this section. After this, the
                                        // child's Children array is empty like every other finance
                                        // subsection.
                                        TitleDefinitionType = "PluralTitle",
                                        Item = "Resource",
                                    },
                                }
                            },
                        }
                    },
                    Children = SystemArray.Empty<StandardCardConfigModel>()
                },
                new StandardCardConfigModel
                {
                    LabelConfig = new ContentModel { Pcid = 85114 },
                    Rows = new[] {
                        new StandardCardFieldConfigModel
                        {
                            // Value and budget section: four Number rows, each suffixed through
                            // PostFixFieldName by the value at the path currency.id. The first row
                            // repeats the top-level projectValue row with its properties in a
                            // different order, which has no effect in an object initializer.
                            MetadataField = "Value",
                            FieldName = "projectValue",
                            FieldType = FieldTypeEnum.Number,
                            PostFixFieldName = "currency.id",
                            LabelConfig = new ContentModel { Pcid = 91502 }
                        },
                        new StandardCardFieldConfigModel
                        {
                            MetadataField = "LabourBudget",
                            FieldName = "laborValue",
                            FieldType = FieldTypeEnum.Number,
                            PostFixFieldName = "currency.id",
                            LabelConfig = new ContentModel { Pcid = 66134 }
                        },
                        new StandardCardFieldConfigModel
                        {
                            MetadataField = "ExpBudget",
                            FieldName = "expensesValue",
                            FieldType = FieldTypeEnum.Number,
                            PostFixFieldName = "currency.id",
                            LabelConfig = new ContentModel { Pcid = 66135 }
                        },
                        new StandardCardFieldConfigModel
                        {
                            MetadataField = "OtherBudget",
                            FieldName = "otherExpensesValue",
                            FieldType = FieldTypeEnum.Number,
                            PostFixFieldName = "currency.id",
                            LabelConfig = new ContentModel { Pcid = 66136 }
                        }
                    },
                    Children = SystemArray.Empty<StandardCardConfigModel>()
                }
            },
            UdfSectionId = "PRJPBUI"
        };

        /// <summary>
        /// Materials card. It starts minimized, carries the feature string VM, and holds a single
        /// row of FieldType DataTable. That row renders a table fed from the data source named
        /// ProjectMaterialData rather than one value. The card label and the row label share Pcid
        /// 92015. The row has no MetadataField.
        /// </summary>
        private readonly StandardCardConfigModel _materialsCard = new()
        {
            Name = "ProjectMaterials",
            RequiredFeatures = "VM",
            Container = ParentContainer,
            LabelConfig = new ContentModel { Pcid = 92015 },
            Minimized = true,
            Children = SystemArray.Empty<StandardCardConfigModel>(),
            Rows = new[]
            {
                new StandardCardFieldConfigModel
                {
                    // The table has four columns: product (link), date, amount and
                    // negotiatedCurrency. Each header's Value names the property read from a row
                    // of the data source. Text columns are left-aligned; date and number columns
                    // are right-aligned.
                    LabelConfig = new ContentModel { Pcid = 92015 },
                    DataTable = new DataTableModel
                    {
                        DataSource = "ProjectMaterialData",
                        Headers = new[]
                        {
                            new DataTableHeaderModel
                            {
                                // The product column takes its label from a DefinitionModel
                                // (SingularTitle of Product) instead of a Pcid. Its Link action
                                // pairs the argument names mId and pId with the row paths
                                // materialId and project.id. The menu item has a fixed Guid and
                                // the key PROJECTMATERIALS, points at a legacy page with
                                // layout=TABBED, and opens through WindowOpen with a resizable 650
                                // by 600 window. The link carries its own feature string MM,
                                // separate from the card's VM.
                                Alignment = DataTableColumnAlignmentEnum.Left,
                                LabelConfig = new DefinitionModel
                                {
                                    TitleDefinitionType = "SingularTitle",
                                    Item = "Product",
                                },
                                DataType = DataTableColumnDataTypeEnum.Link,
                                Value = "product",
                                Action = new ActionConfigModel
                                {
                                    ActionType = ActionType.Link,
                                    Args = new System.Collections.Generic.Dictionary<string, string>()
                                    {
                                        ["mId"] = "materialId",
                                        ["pId"] = "project.id"
                                    },
                                    Link = new MenuItemModel
                                    {
                                        Id = new System.Guid("0b2f45e5-4c2c-476a-b759-69b47320ec38"),
                                        Key = "PROJECTMATERIALS",
                                        LaunchInNewWindow = true,
                                        Name = string.Empty,
                                        Order = -1,
                                        CloseNavDrawer = false,
                                        RenderTarget = RenderTarget.WindowOpen,
                                        Path = "/Finance/Materials/dcMaterials.aspx?layout=TABBED",
                                        RequiresCognos = false,
                                        RequiredFeatures = "MM",
                                        Legacy = true,
                                        Section = string.Empty,
                                        WindowFeatures = new WindowFeatures()
                                        {
                                            Resizable = true,
                                            Width = 650,
                                            Height = 600,
                                        },
                                    },
                                }
                            },
                            new DataTableHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Right,
                                DataType = DataTableColumnDataTypeEnum.Date,
                                LabelConfig = new ContentModel { Pcid = 92017 },
                                Value = "date"
                            },
                            new DataTableHeaderModel
                            {
                             Alignment = DataTableColumnAlignmentEnum.Right,
                             DataType = DataTableColumnDataTypeEnum.Number,
                             LabelConfig = new ContentModel { Pcid = 92018 },
                             Value = "amount"
                            },
                            new DataTableHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Left,
                                DataType = DataTableColumnDataTypeEnum.String,
                                LabelConfig = new ContentModel { Pcid = 92019 },
                                Value = "negotiatedCurrency"
                            }
                        },
                    },
                    FieldType = FieldTypeEnum.DataTable
                }
            },
        };

        private readonly ListCardConfigModel _portfolioCard = new()
        {
            Name = "Portfolio",
            Container = ParentContainer,
            RequiredFeatures = "VPJ&PFV",
            LabelConfig = new ContentModel { Pcid = 98610 },
            Minimized = true,
            Item = new ListCardItemConfigModel
            {
                Action = new ActionConfigModel
                {
                    ActionType = ActionType.RelatedEntity,
                    Args = new System.Collections.Generic.Dictionary<string, string>()
                    {
                        ["identity"] = "portfolio"
                    },
                    Link = new MenuItemModel
                    {
                        EntityAbbreviation = "por"
                    }
                },
                Cells = new ListCardCellConfigModel[][] {
                    new  ListCardCellConfigModel[] {
                        new ListCardCellConfigModel
                        {
                            // portfolio.name takes a LiteralModel label instead of a content id.
                            // manager.name on the same line has a Pcid label plus a separate
                            // tooltip Pcid. These are the only list cells here with a tooltip.
                            FieldName = "portfolio.name",
                            FieldType = FieldTypeEnum.String,
                            LabelConfig = new LiteralModel
                            {
                                Value = string.Empty,
                            }
                        },
                        new ListCardCellConfigModel
                        {
                            FieldName = "manager.name",
                            FieldType = FieldTypeEnum.String,
                            LabelConfig = new ContentModel
                            {
                                Pcid = 86250
                            },
                            TooltipConfig = new ContentModel { Pcid = 98612 }
                        }
                    },
                    new  ListCardCellConfigModel[] {
                        new ListCardCellConfigModel
                        {
                            // Second line of the item: the description alone, again with a
                            // LiteralModel label, as a String field.
                            FieldName = "description",
                            FieldType = FieldTypeEnum.String,
                            LabelConfig = new LiteralModel
                            {
                                Value = string.Empty,
                            }
                        }
                    }
                },
            }
        };

        /// <summary>
        /// Project access card. It is minimized and has the feature string VPJ. Its two top rows
        /// are entity collections, viewers and editors. Its five child sections hold Boolean flags
        /// only, 4 + 3 + 3 + 3 + 1 = 14 in all, and none of them sets a column.
        /// </summary>
        private readonly StandardCardConfigModel _projectAccessCard = new()
        {
            Name = "ProjectAccess",
            RequiredFeatures = "VPJ",
            Container = ParentContainer,
            LabelConfig = new ContentModel { Pcid = 77211 },
            Minimized = true,
            Rows = new[] {
                new StandardCardFieldConfigModel
                {
                    // BusinessEntityCollection rows map a metadata key to a field that holds
                    // several entities. Here ViewProject maps to viewers and EditProjectPlan to
                    // editors.
                    MetadataField = "ViewProject",
                    FieldName = "viewers",
                    FieldType = FieldTypeEnum.BusinessEntityCollection,
                    LabelConfig = new ContentModel { Pcid = 77192 }
                },
                new StandardCardFieldConfigModel
                {
                    MetadataField = "EditProjectPlan",
                    FieldName = "editors",
                    FieldType = FieldTypeEnum.BusinessEntityCollection,
                    LabelConfig = new ContentModel { Pcid = 77193 }

                }
            },
            Children = new[] {
                new StandardCardConfigModel
                {
                    // Editor permission section. The CoMgr metadata prefix maps to the allowEditor
                    // field prefix for three flags. AllowTransfer keeps the same spelling in both
                    // keys apart from the first letter's case.
                    LabelConfig = new ContentModel { Pcid = 77194 },
                    Rows = new[] {
                        new StandardCardFieldConfigModel
                        {
                            // Each flag's label is a plain Pcid. Within this card the label ids
                            // run in sequence from 77192 upward, but nothing in the code depends
                            // on that sequence.
                            MetadataField = "CoMgrAssignSumTask",
                            FieldName = "allowEditorAssignSummaryTask",
                            FieldType = FieldTypeEnum.Boolean,
                            LabelConfig = new ContentModel { Pcid = 77195 }
                        },
                        new StandardCardFieldConfigModel
                        {
                            MetadataField = "CoMgrAddNewTask",
                            FieldName = "allowEditorAddNewTask",
                            FieldType = FieldTypeEnum.Boolean,
                            LabelConfig = new ContentModel { Pcid = 77196 }
                        },
                        new StandardCardFieldConfigModel
                        {
                            MetadataField = "CoMgrDeleteTask",
                            FieldName = "allowEditorDeleteTask",
                            FieldType = FieldTypeEnum.Boolean,
                            LabelConfig = new ContentModel { Pcid = 77197 }
                        },
                        new StandardCardFieldConfigModel
                        {
                            MetadataField = "AllowTransfer",
                            FieldName = "allowTransfer",
                            FieldType = FieldTypeEnum.Boolean,
                            LabelConfig = new ContentModel { Pcid = 77198 }
                        }
                    },
                    Children = SystemArray.Empty<StandardCardConfigModel>()
                },
                new StandardCardConfigModel
                {
                    LabelConfig = new ContentModel { Pcid = 77199 },
                    Rows = new[] {
                        new StandardCardFieldConfigModel
                        {
                            // Summary task manager section. The SumMgr metadata prefix maps to the
                            // allowSummaryTskMgr field prefix. The field names keep the
                            // abbreviated Tsk spelling exactly as written, and the metadata verbs
                            // differ from the field verbs (AddNew to Create).
                            MetadataField = "SumMgrEditTask",
                            FieldName = "allowSummaryTskMgrEditTask",
                            FieldType = FieldTypeEnum.Boolean,
                            LabelConfig = new ContentModel { Pcid = 77200 }
                        },
                        new StandardCardFieldConfigModel
                        {
                            MetadataField = "SumMgrAddNewTask",
                            FieldName = "allowSummaryTskMgrCreateTask",
                            FieldType = FieldTypeEnum.Boolean,
                            LabelConfig = new ContentModel { Pcid = 77201 }
                        },
                        new StandardCardFieldConfigModel
                        {
                            MetadataField = "SumMgrDeleteTask",
                            FieldName = "allowSummaryTskMgrDeleteTask",
                            FieldType = FieldTypeEnum.Boolean,
                            LabelConfig = new ContentModel { Pcid = 77202 }
                        }
                    },
                    Children = SystemArray.Empty<StandardCardConfigModel>()
                },
                new StandardCardConfigModel
                {
                    LabelConfig = new ContentModel { Pcid = 77203 },
                    Rows = new[] {
                        new StandardCardFieldConfigModel
                        {
                            // Sub-project section. All three flags use a FieldName that differs
                            // from the MetadataField only in the case of the first letter.
                            MetadataField = "AllowCreateSubProject",
                            FieldName = "allowCreateSubProject",
                            FieldType = FieldTypeEnum.Boolean,
                            LabelConfig = new ContentModel { Pcid = 77204 }
                        },
                        new StandardCardFieldConfigModel
                        {
                            MetadataField = "InheritProjectManager",
                            FieldName = "inheritProjectManager",
                            FieldType = FieldTypeEnum.Boolean,
                            LabelConfig = new ContentModel { Pcid = 77205 }
                        },
                        new StandardCardFieldConfigModel
                        {
                            MetadataField = "IncludePlannedInRollup",
                            FieldName = "includePlannedInRollup",
                            FieldType = FieldTypeEnum.Boolean,
                            LabelConfig = new ContentModel { Pcid = 77206 }
                        }
                    },
                    Children = SystemArray.Empty<StandardCardConfigModel>()
                },
                new StandardCardConfigModel
                {
                    LabelConfig = new ContentModel { Pcid = 77207 },
                    Rows = new[] {
                        new StandardCardFieldConfigModel
                        {
                            // Baseline section. AllowSBLWOUppTSK is kept as-is in both keys apart
                            // from the leading letter. The two other flags map the CoMgr and
                            // SumMgr words onto the Editor and SummaryTskMgr names used in the
                            // sections above.
                            MetadataField = "AllowCoMgrSaveBaselines",
                            FieldName = "allowEditorSaveBaselines",
                            FieldType = FieldTypeEnum.Boolean,
                            LabelConfig = new ContentModel { Pcid = 77208 }
                        },
                        new StandardCardFieldConfigModel
                        {
                            MetadataField = "AllowSumMgrSaveBaselines",
                            FieldName = "allowSummaryTskMgrSaveBaselines",
                            FieldType = FieldTypeEnum.Boolean,
                            LabelConfig = new ContentModel { Pcid = 77209 }
                        },
                        new StandardCardFieldConfigModel
                        {
                            MetadataField = "AllowSBLWOUppTSK",
                            FieldName = "allowSBLWOUppTSK",
                            FieldType = FieldTypeEnum.Boolean,
                            LabelConfig = new ContentModel { Pcid = 77210 }
                        }
                    },
                    Children = SystemArray.Empty<StandardCardConfigModel>()
                },
                new StandardCardConfigModel
                {
                    LabelConfig = new ContentModel { Pcid = 66560 },
                    Rows = new[] {
                        new StandardCardFieldConfigModel
                        {
                            // A single-flag section is still wrapped in its own child card with
                            // its own label and an empty Children array, matching the shape of the
                            // other sections.
                            MetadataField = "DisableRequestRestriction",
                            FieldName = "disableRequestRestriction",
                            FieldType = FieldTypeEnum.Boolean,
                            LabelConfig = new ContentModel { Pcid = 66561 }
                        }
                    },
                    Children = SystemArray.Empty<StandardCardConfigModel>()
                }
            }
        };

        /// <summary>
        /// Record history card. It is the only card among the fields here that fills Actions: one
        /// Link action to a legacy history page. Its rows are the audit fields, and both date rows
        /// use DateFormat DateTime. The card sets no RequiredFeatures of its own; the feature
        /// string VPO sits on the link.
        /// </summary>
        private readonly StandardCardConfigModel _recordHistoryInformationCard = new()
        {
            Name = "RecordHistory",
            Container = ParentContainer,
            LabelConfig = new ContentModel { Pcid = 66075 },
            Minimized = true,
            Actions = new[] {
                new ActionConfigModel
                {
                    // The action has its own label Pcid. Args maps referenceId to the row path
                    // project.id. The link opens in the current window (WindowCurrent,
                    // LaunchInNewWindow false) with a fixed query string on the path and, unlike
                    // the materials link, no WindowFeatures.
                    ActionType = ActionType.Link,
                    LabelConfig = new ContentModel { Pcid = 66076 },
                    Args = new System.Collections.Generic.Dictionary<string, string>
                    {
                        ["referenceId"] = "project.id"
                    },
                    Link = new MenuItemModel
                    {
                        Id = new System.Guid("8a768b15-663a-4ee3-8d8b-0b4c94dad319"),
                        Key = "PROJECTHISTORY",
                        LaunchInNewWindow = false,
                        Name = string.Empty,
                        Order = -1,
                        CloseNavDrawer = false,
                        RenderTarget = RenderTarget.WindowCurrent,
                        Path = "/Core/Customer/rpCustomerHistory.asp?type=project&refCode=10",
                        RequiresCognos = false,
                        RequiredFeatures = "VPO",
                        Legacy = true,
                        Section = string.Empty,
                    }
                }
            },
            Rows = new[] {
                new StandardCardFieldConfigModel
                {
                    // In this card MetadataField is the same lower camel-case text as FieldName,
                    // unlike the capitalized metadata keys in the other cards.
                    MetadataField = "updatedBy",
                    FieldName = "updatedBy",
                    FieldType = FieldTypeEnum.Name,
                    LabelConfig = new ContentModel { Pcid = 64475 }
                },
                new StandardCardFieldConfigModel
                {
                    MetadataField = "updatedOn",
                    FieldName = "updatedOn",
                    FieldType = FieldTypeEnum.Date,
                    DateFormat = DateFormatEnum.DateTime,
                    LabelConfig = new ContentModel { Pcid = 70272 }
                },
                new StandardCardFieldConfigModel
                {
                    MetadataField = "createdBy",
                    FieldName = "createdBy",
                    FieldType = FieldTypeEnum.Name,
                    LabelConfig = new ContentModel { Pcid = 64466 }
                },
                new StandardCardFieldConfigModel
                {
                    MetadataField = "createdOn",
                    FieldName = "createdOn",
                    FieldType = FieldTypeEnum.Date,
                    DateFormat = DateFormatEnum.DateTime,
                    LabelConfig = new ContentModel { Pcid = 76112 }
                },
            },
            Children = SystemArray.Empty<StandardCardConfigModel>()
        };

        /// <summary>
        /// Related requests UDF card. It has no rows and no children, so its only content source
        /// named here is the section key PRJPRER. It is not minimized and sets no RequiredFeatures.
        /// Get places it directly after the card from GetProfileRelatedRequests.
        /// </summary>
        private readonly StandardCardConfigModel _relatedRequestsUdf = new()
        {
            Name = "RelatedRequestsUdf",
            Container = ParentContainer,
            LabelConfig = new ContentModel { Pcid = 66082 },
            Minimized = false,
            Rows = SystemArray.Empty<StandardCardFieldConfigModel>(),
            Children = SystemArray.Empty<StandardCardConfigModel>(),
            UdfSectionId = "PRJPRER"
        };

        /// <summary>
        /// Work location and work code card, named WorkTaxationInfo. Selected lists are collection
        /// rows. Defaults and override flags use dotted paths under workEntityDefault, so they read
        /// nested values of one object. Only the two override flags are pinned to the right column.
        /// </summary>
        private readonly StandardCardConfigModel _workLocationAndWorkCodesCard = new()
        {
            Name = "WorkTaxationInfo",
            Container = ParentContainer,
            LabelConfig = new ContentModel { Pcid = 66072 },
            Minimized = false,
            RequiredFeatures = "VPJ",
            Rows = new[]
            {
                new StandardCardFieldConfigModel
                {
                    // Row order alternates between locations and codes: the location collection,
                    // the default location, two location flags, then the code collection and the
                    // default code.
                    MetadataField = "SelectedWorkLocations",
                    FieldName = "workLocations",
                    FieldType = FieldTypeEnum.BusinessEntityCollection,
                    LabelConfig = new ContentModel { Pcid = 66073 }
                },
                new StandardCardFieldConfigModel
                {
                    MetadataField = "DefWorkLoc",
                    FieldName = "workEntityDefault.workLocation",
                    FieldType = FieldTypeEnum.Name,
                    LabelConfig = new ContentModel { Pcid = 93416 }
                },
                new StandardCardFieldConfigModel
                {
                    MetadataField = "AllowLocOver",
                    FieldName = "workEntityDefault.allowExpenseLocOverride",
                    FieldType = FieldTypeEnum.Boolean,
                    LabelConfig = new ContentModel { Pcid = 93441 },
                    CardColumnVisibility = CardColumnVisibilityEnum.RightColumn
                },
                new StandardCardFieldConfigModel
                {
                    MetadataField = "AllowNonLoc",
                    FieldName = "workEntityDefault.allowNonProjectLocations",
                    FieldType = FieldTypeEnum.Boolean,
                    LabelConfig = new ContentModel { Pcid = 93442 },
                    CardColumnVisibility = CardColumnVisibilityEnum.RightColumn
                },
                new StandardCardFieldConfigModel
                {
                    MetadataField = "SelectedWorkCodes",
                    FieldName = "workCodes",
                    FieldType = FieldTypeEnum.BusinessEntityCollection,
                    LabelConfig = new ContentModel { Pcid = 66074 }
                },
                new StandardCardFieldConfigModel
                {
                    MetadataField = "DefWorkCode",
                    FieldName = "workEntityDefault.workCode",
                    FieldType = FieldTypeEnum.Name,
                    LabelConfig = new ContentModel { Pcid = 93413 }
                },
            },
            Children = SystemArray.Empty<StandardCardConfigModel>()
        };

        /// <summary>
        /// Takes the execution context, which is the only dependency. The planning-unit helper
        /// calls use it to choose effort fields and label ids.
        /// </summary>
        public ProjectProfileConfiguration(IExecutionContext executionContext)
        {
            // Rejecting null here, with ArgumentNullException naming executionContext, means no
            // builder method later passes a null context to ProfileConfigurationHelper.
            _executionContext = executionContext ?? throw new System.ArgumentNullException(nameof(executionContext));
        }
        /// <summary>
        /// Each call builds two fresh lists and a fresh ProfileConfigurationModel. GeneralCard,
        /// ProjectProfileStatus, FiscalYearBreakDownCard, ProjectTeamCard and SummaryCard are
        /// rebuilt on every call, so their context-dependent columns reflect the context at that
        /// moment. Field cards are the same instances every time. The page label comes from Pcid
        /// 72172.
        /// </summary>
        public ProfileConfigurationModel Get()
        {
            // First group, in display order: general, status, finance, fiscal year breakdown,
            // configurable fields (section key PRJPCON), materials, work locations, access and
            // record history.
            var firstGroupCards = new System.Collections.Generic.List<CardConfigModel>
            {
                GeneralCard(),
                ProjectProfileStatus(),
                _financeCard,
                FiscalYearBreakDownCard(),
                GetConfigurableFieldsCard(ParentContainer, "PRJPCON"),
                _materialsCard,
                _workLocationAndWorkCodesCard,
                _projectAccessCard,
                _recordHistoryInformationCard
            };
            // Second group, nine entries: budget revisions, workflow, project team, knowledge,
            // related requests, the related-requests UDF card, portfolio, team folders and
            // reports. Six of them come from inherited helpers.
            var secondGroupCards = new System.Collections.Generic.List<CardConfigModel>
                           {
                               GetProfileRelatedBudgetRevisions(ParentContainer),
                               GetProfileRelatedWorkflow(ParentContainer),
                               ProjectTeamCard(),
                               GetProfileRelatedKnowledgeCard(ParentContainer),
                               GetProfileRelatedRequests(ParentContainer),
                               _relatedRequestsUdf,
                               _portfolioCard,
                               GetProfileTeamFoldersCard(ParentContainer),
                               GetProfileRelatedReports(ParentContainer)
                           };
            // Cards is an array of two arrays: index 0 is the first group and index 1 the second.
            // Where removes null entries while keeping the order of the rest, and ToArray
            // materializes the result. The fields and local builders here always yield objects, so
            // only the inherited helpers can contribute nulls. For example, if two of them
            // returned null in the second group, index 1 would hold 7 cards. The SystemLinq alias
            // calls Enumerable.Where and ToArray as plain static methods.
            return new ProfileConfigurationModel
            {
                LabelConfig = new ContentModel { Pcid = 72172 },
                Cards = new[] {
                    SystemLinq.ToArray(SystemLinq.Where(firstGroupCards, x => x != null)),
                    SystemLinq.ToArray(SystemLinq.Where(secondGroupCards, x => x != null))
                },
                Summary = SummaryCard()
            };
        }

        /// <summary>
        /// Fiscal year breakdown card. It is a method because three column fields and labels depend
        /// on the execution context. It holds one DataTable row whose body comes from
        /// ProjectFiscalYearData and whose footer comes from ProjectFiscalYearSummaryData. The card
        /// and the row share Pcid 99049.
        /// </summary>
        private StandardCardConfigModel FiscalYearBreakDownCard()
        {
            // Minimized, with no RequiredFeatures and no UDF section. A new object graph is
            // created on each call.
            return new StandardCardConfigModel
            {
                Name = "ProjectFiscalYearBreakDown",
                Container = ParentContainer,
                LabelConfig = new ContentModel { Pcid = 99049 },
                Minimized = true,
                Children = SystemArray.Empty<StandardCardConfigModel>(),
                Rows = new[]{
                    new StandardCardFieldConfigModel
                    {
                        // Four header columns at 25% each add up to 100%. The three numeric
                        // columns use Precision 3 and call the helpers with
                        // PlanningEntities.InitialEstimate. The field-name candidates are listed
                        // in days, FTE, hours order, and the three Pcids of each label are passed
                        // in the same positions. The helper's result for this context becomes the
                        // column's Value and label id.
                        LabelConfig = new ContentModel { Pcid = 99049 },
                        FieldType = FieldTypeEnum.DataTable,
                        DataTable = new DataTableModel
                        {
                            DataSource = "ProjectFiscalYearData",
                            FooterDataSource = "ProjectFiscalYearSummaryData",
                            Headers = new[]
                            {
                                new DataTableHeaderModel
                                {
                                    // The $ prefix has no placeholders, so the value is the
                                    // literal path fiscalYear.name. The first column shows the
                                    // fiscal year name as left-aligned text.
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.String,
                                    LabelConfig = new ContentModel { Pcid = 99050 },
                                    Value = $"fiscalYear.name",
                                    Width = "25%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Number,
                                    LabelConfig = new ContentModel {
                                        Pcid = ProfileConfigurationHelper.GetPlanningUnitPcid(_executionContext, PlanningEntities.InitialEstimate, 62198, 62199, 75150)
                                    },
                                    Precision = 3,
                                    Value = ProfileConfigurationHelper.GetPlanningUnitField
                                        (_executionContext, PlanningEntities.InitialEstimate, "plannedDays", "plannedFTE", "plannedHours"),
                                    Width = "25%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Number,
                                    LabelConfig = new ContentModel {
                                        Pcid = ProfileConfigurationHelper.GetPlanningUnitPcid(_executionContext, PlanningEntities.InitialEstimate, 62183, 62189, 90667)
                                    },
                                    Precision = 3,
                                    Value = ProfileConfigurationHelper.GetPlanningUnitField
                                    (_executionContext, PlanningEntities.InitialEstimate, "actualDays", "actualFTE", "actualHours"),
                                    Width = "25%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Number,
                                    LabelConfig = new ContentModel {
                                        Pcid = ProfileConfigurationHelper.GetPlanningUnitPcid(_executionContext, PlanningEntities.InitialEstimate, 62194, 62197, 99108)
                                    },
                                    Precision = 3,
                                    Value = ProfileConfigurationHelper.GetPlanningUnitField
                                    (_executionContext, PlanningEntities.InitialEstimate, "remainingDays", "remainingFTE", "remainingHours"),
                                    Width = "25%"
                                }
                            },
                            Footers = new[]
                            {
                                new DataTableFooterModel
                                {
                                    // Footers match headers by position: year name, then planned,
                                    // actual and remaining. Each footer calls the helper with the
                                    // same arguments as its header, so footer and column resolve
                                    // to the same field. Footers set no label, alignment or width.
                                    DataType = DataTableColumnDataTypeEnum.String,
                                    Value = $"fiscalYear.name"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Number,
                                    Precision = 3,
                                    Value = ProfileConfigurationHelper.GetPlanningUnitField
                                    (_executionContext, PlanningEntities.InitialEstimate, "plannedDays", "plannedFTE", "plannedHours")
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Number,
                                    Precision = 3,
                                    Value = ProfileConfigurationHelper.GetPlanningUnitField
                                    (_executionContext, PlanningEntities.InitialEstimate, "actualDays", "actualFTE", "actualHours")
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Number,
                                    Precision = 3,
                                    Value = ProfileConfigurationHelper.GetPlanningUnitField
                                    (_executionContext, PlanningEntities.InitialEstimate, "remainingDays", "remainingFTE", "remainingHours")
                                }
                            },
                        },
                    },
                }
            };
        }

        /// <summary>
        /// General card. It is a method because the planned effort row uses the execution context.
        /// It has nine top rows, two child sections and the UDF section key PRJPPRI. It is not
        /// minimized and carries no feature string.
        /// </summary>
        private StandardCardConfigModel GeneralCard()
        {
            // A new instance on every Get call, so the two helper results for the planned row are
            // computed again each time.
            return new StandardCardConfigModel
            {
                Name = "General",
                Container = ParentContainer,
                LabelConfig = new ContentModel { Pcid = 60163 },
                Minimized = false,
                Rows = new[] {
                    new StandardCardFieldConfigModel
                    {
                        // Top rows: user-defined id, manager, contact, engagement, planned start
                        // and finish, and planned effort. In the effort row, MetadataField and
                        // FieldName come from separate helper calls, one with capitalized
                        // candidates (PlannedDays, PlannedFTE, PlannedHours) and one with
                        // camel-case candidates. The label Pcid comes from a third call. The last
                        // two rows are the scheduler and MSP flags; the MSP image map defines only
                        // the True image.
                        MetadataField = "ProjectID",
                        FieldName = "userDefinedProjectId",
                        FieldType = FieldTypeEnum.String,
                        LabelConfig = new ContentModel { Pcid = 60168 },
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField =  "MockIdentity" /* Do not get this setting from metadata, specifically set here */,
                        FieldName = "manager",
                        FieldType = FieldTypeEnum.Name,
                        LabelConfig = new ContentModel { Pcid = 65163 },
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "ProjectContact",
                        FieldName = "projectContact",
                        FieldType = FieldTypeEnum.Name,
                        LabelConfig = new FormatModel
                        {
                            Pcid =66066,
                            Substitutions =  new LabelModel[]
                            {
                                new DefinitionModel
                                {
                                    // The contact label is format Pcid 66066 with the
                                    // SingularTitle of Customer substituted. The engagement label
                                    // below uses Pcid 90898, which appears again in the child
                                    // sections with other substitutions. The same format id then
                                    // produces different labels depending on what is substituted.
                                    TitleDefinitionType = "SingularTitle",
                                    Item = "Customer",
                                },
                            }
                        },
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "Engagement",
                        FieldName = "engagement",
                        FieldType = FieldTypeEnum.Name,
                        LabelConfig = new FormatModel
                        {
                            Pcid =90898,
                            Substitutions =  new LabelModel[]
                            {
                                new DefinitionModel
                                {
                                    // Engagement substitution: SingularTitle of Engagement.
                                    // Compare the CPProjectType and ProjectType substitutions
                                    // further down, which reuse Pcid 90898.
                                    TitleDefinitionType = "SingularTitle",
                                    Item = "Engagement",
                                },
                            }
                        },
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "PlannedStart",
                        FieldName = "plannedStart",
                        FieldType = FieldTypeEnum.Date,
                        LabelConfig = new ContentModel { Pcid = 64222 }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "PlannedFinish",
                        FieldName = "plannedFinish",
                        FieldType = FieldTypeEnum.Date,
                        LabelConfig = new ContentModel { Pcid = 64223 }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = ProfileConfigurationHelper.GetPlanningUnitField(_executionContext, PlanningEntities.InitialEstimate, "PlannedDays", "PlannedFTE", "PlannedHours"),
                        FieldName = ProfileConfigurationHelper.GetPlanningUnitField(_executionContext, PlanningEntities.InitialEstimate, "plannedDays", "plannedFTE", "plannedHours"),
                        FieldType = FieldTypeEnum.Number,
                        LabelConfig = new ContentModel
                        {
                            Pcid = ProfileConfigurationHelper.GetPlanningUnitPcid(_executionContext, PlanningEntities.InitialEstimate, 61785, 61786, 64245)
                        }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "ServiceSchedulerEnabled",
                        FieldName = "serviceSchedulerEnabled",
                        FieldType = FieldTypeEnum.Boolean,
                        LabelConfig = new ContentModel { Pcid = 68423 }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "MSPLinked",
                        FieldName = "mspLinked",
                        FieldType = FieldTypeEnum.Boolean,
                        LabelConfig = new ContentModel { Pcid = 66562 },
                        ImageMap= new ImageMapModel
                        {
                            True=new ImageInfoModel
                            {
                                Path="/Images/prism/microsoft-project.svg",
                                TextColor = Colors.FieldValue
                            }
                        }
                    }
                },
                Children = new[] {
                    new StandardCardConfigModel
                    {
                        // First child section, twelve rows: related entities (opportunity, work
                        // performed for, CP project type, proposed phase, originating request),
                        // description and phase, five flags and a workspace link string. Only the
                        // originating request row sets a column. Description and phase allow line
                        // breaks.
                        LabelConfig = new ContentModel { Pcid = 66069 },
                        Rows = new[] {
                            new StandardCardFieldConfigModel
                            {
                                // Name rows such as opportunity and workPerformedFor hold one
                                // related entity each. MetadataField WorkPerffor is spelled as
                                // written and must be matched exactly.
                                MetadataField = "Opportunity",
                                FieldName = "opportunity",
                                FieldType = FieldTypeEnum.Name,
                                LabelConfig = new ContentModel { Pcid = 66068 }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "WorkPerffor",
                                FieldName = "workPerformedFor",
                                FieldType = FieldTypeEnum.Name,
                                LabelConfig = new ContentModel { Pcid = 93253 }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "CPProjectType",
                                FieldName = "cpProjectType",
                                FieldType = FieldTypeEnum.Name,
                                LabelConfig = new FormatModel
                                {
                                    Pcid = 90898,
                                    Substitutions = new LabelModel[]
                                    {
                                        new DefinitionModel
                                        {
                                            // Here TitleDefinitionType and Item are both
                                            // CPProjectType rather than SingularTitle. This is a
                                            // second variation on format Pcid 90898.
                                            TitleDefinitionType = "CPProjectType",
                                            Item = "CPProjectType"
                                        }
                                    }
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "ProposedPhase",
                                FieldName = "proposedPhase",
                                FieldType = FieldTypeEnum.Name,
                                LabelConfig=new ContentModel { Pcid = 90202 }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "RequestId",
                                FieldName = "originatingRequest",
                                FieldType = FieldTypeEnum.Name,
                                LabelConfig = new ContentModel { Pcid = 66294 },
                                CardColumnVisibility = CardColumnVisibilityEnum.LeftColumn,
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "Comments",
                                FieldName = "description",
                                FieldType = FieldTypeEnum.String,
                                SupportLineBreak= true,
                                LabelConfig = new ContentModel { Pcid = 65135 }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField =  "MockIdentity" /* Do not get this setting from metadata, specifically set here */,
                                FieldName = "phase",
                                FieldType = FieldTypeEnum.Name,
                                SupportLineBreak= true,
                                LabelConfig = new ContentModel { Pcid = 66568 }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "AvailToGuest",
                                FieldName = "availableToGuest",
                                FieldType = FieldTypeEnum.Boolean,
                                LabelConfig = new ContentModel { Pcid = 96956 }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "MSPWBS",
                                FieldName = "displayMSPWBS",
                                FieldType = FieldTypeEnum.Boolean,
                                LabelConfig = new ContentModel { Pcid = 92223 }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "CriticalPath",
                                FieldName = "enableCalculateCriticalPath",
                                FieldType = FieldTypeEnum.Boolean,
                                LabelConfig = new ContentModel { Pcid = 62824 }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "SyncProjectPlace",
                                FieldName = "syncProjectPlace",
                                FieldType = FieldTypeEnum.Boolean,
                                LabelConfig = new ContentModel { Pcid = 77188 }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "PPWorkspaceLink",
                                FieldName = "ppWorkspaceLink",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new ContentModel { Pcid = 77212 }
                            }
                        },
                        Children = SystemArray.Empty<StandardCardConfigModel>()
                    },
                    new StandardCardConfigModel
                    {
                        LabelConfig = new ContentModel
                        {
                            Pcid = 66070
                        },
                        Rows = new[] {
                            new StandardCardFieldConfigModel
                            {
                                // Second child section: project type, status frequency as a Number
                                // with Precision 0, and the first status date.
                                MetadataField = "Type",
                                FieldName = "type",
                                FieldType = FieldTypeEnum.Name,
                                LabelConfig = new FormatModel
                                {
                                    Pcid = 90898,
                                    Substitutions = new LabelModel[]
                                    {
                                        new DefinitionModel
                                        {
                                            // Third variation on Pcid 90898: TitleDefinitionType
                                            // Project with Item ProjectType.
                                            TitleDefinitionType = "Project",
                                            Item = "ProjectType"
                                        }
                                    }
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "StatusFreq",
                                FieldName = "statusFrequency",
                                FieldType = FieldTypeEnum.Number,
                                LabelConfig = new ContentModel { Pcid = 66071 },
                                Precision = 0
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "FirstStatus",
                                FieldName = "firstStatus",
                                FieldType = FieldTypeEnum.Date,
                                LabelConfig = new ContentModel { Pcid = 60112 }
                            },
                        },
                        Children = SystemArray.Empty<StandardCardConfigModel>()
                    }
                },
                UdfSectionId = "PRJPPRI"
            };
        }

        /// <summary>
        /// Project status card. It is a method because its last table column uses the execution
        /// context. It has two rows: a rollup timestamp and a status table fed from
        /// ProjectStatusData. The card and the table row share Pcid 60172. It is minimized and uses
        /// the UDF section key PRJPSTI.
        /// </summary>
        private StandardCardConfigModel ProjectProfileStatus()
        {
            return new StandardCardConfigModel
            {
                Name = "ProjectStatus",
                Container = ParentContainer,
                LabelConfig = new ContentModel { Pcid = 60172 },
                Minimized = true,
                Children = SystemArray.Empty<StandardCardConfigModel>(),
                Rows = new[] {
                    new StandardCardFieldConfigModel
                    {
                        // The rollup row shows rollupLastDate as a date-time. Its label is format
                        // Pcid 98806 with one LiteralModel substitution instead of a definition.
                        MetadataField = "rollupLastDate",
                        FieldName = "rollupLastDate",
                        FieldType = FieldTypeEnum.Date,
                        DateFormat = DateFormatEnum.DateTime,
                        LabelConfig = new FormatModel
                        {
                            Pcid = 98806,
                            Substitutions = new LabelModel[]
                            {
                                 new LiteralModel
                                 {
                                     Value= string.Empty
                                 }
                            }
                        }
                    },
                    new StandardCardFieldConfigModel
                    {
                        LabelConfig = new ContentModel { Pcid = 60172 },
                        FieldType = FieldTypeEnum.DataTable,
                        DataTable = new DataTableModel
                        {
                            DataSource = "ProjectStatusData",
                            Headers = new[]
                            {
                                new DataTableHeaderModel
                                {
                                    // Four columns: a label column with a literal header, start
                                    // and finish dates, and an effort column. The effort column's
                                    // field comes from the short candidates days, ftes and hours,
                                    // which are not the planned/actual names used in the other
                                    // tables. It uses Precision 3. No widths are set.
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.String,
                                    LabelConfig = new LiteralModel
                                    {
                                        Value = string.Empty,
                                    },
                                    Value = "label"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Date,
                                    LabelConfig = new ContentModel { Pcid = 96252 },
                                    Value = "start"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Date,
                                    LabelConfig = new ContentModel { Pcid = 60731 },
                                    Value = "finish"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Number,
                                    LabelConfig = new ContentModel {
                                        Pcid = ProfileConfigurationHelper.GetPlanningUnitPcid(_executionContext, PlanningEntities.InitialEstimate, 61791, 61909, 60732)
                                    },
                                    Precision = 3,
                                    Value = ProfileConfigurationHelper.GetPlanningUnitField(_executionContext, PlanningEntities.InitialEstimate, "days", "ftes", "hours")
                                }
                            },
                        },
                    }
                },
                UdfSectionId = "PRJPSTI"
            };
        }

        /// <summary>
        /// Project team card. It is a method because the estimate column uses the execution
        /// context. It renders one table of twelve columns from ProjectTeamData and is not
        /// minimized. The request status column carries a RelatedEntity action with the entity
        /// abbreviation rsq and the args identity=requestStatus and entityType=mockEntityType.
        /// </summary>
        private StandardCardConfigModel ProjectTeamCard()
        {
            return new StandardCardConfigModel
            {
                Name = "ProjectTeam",
                Container = ParentContainer,
                LabelConfig = new ContentModel { Pcid = 90127 },
                Minimized = false,
                Children = SystemArray.Empty<StandardCardConfigModel>(),
                Rows = new[]{
                    new StandardCardFieldConfigModel
                    {
                        // Widths are given for six columns only: function 20%, billingRole 20%,
                        // estimate 10%, start 15%, finish 15% and requestStatus 20%, which totals
                        // 100%. The other six columns have no width. The row itself has no
                        // MetadataField.
                        LabelConfig=new ContentModel { Pcid = 90127 },
                        FieldType = FieldTypeEnum.DataTable,
                        DataTable = new DataTableModel
                        {
                            DataSource = "ProjectTeamData",
                            Headers = new[]
                            {
                                new DataTableHeaderModel
                                {
                                    // Resource and requested resource are Link columns without an
                                    // Action. Their labels are format Pcids 61754 and 61755 with
                                    // the SingularTitle of Resource substituted. Several columns
                                    // set PrimaryColumn to false explicitly, while function,
                                    // billingRole, the estimate, start, finish and requestStatus
                                    // leave it unset.
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.Link,
                                    LabelConfig = new FormatModel()
                                    {
                                        Pcid=61754,
                                        Substitutions= new LabelModel[]
                                        {
                                            new DefinitionModel
                                            {
                                                // Both resource column labels create their own
                                                // DefinitionModel with identical content. Only their
                                                // Pcid tells them apart.
                                                TitleDefinitionType = "SingularTitle",
                                                Item = "Resource",
                                            },
                                        }
                                    },
                                    PrimaryColumn=false,
                                    Value = "resource"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.Link,
                                    LabelConfig = new FormatModel()
                                    {
                                        Pcid=61755,
                                        Substitutions= new LabelModel[]
                                        {
                                            new DefinitionModel
                                            {
                                                // After the two resource columns come the link
                                                // columns function, billingOffice and billingRole,
                                                // the context-dependent estimate column, the date
                                                // columns and request status, then two centred
                                                // Boolean columns (softbooked, updateAvailability)
                                                // and a comments string.
                                                TitleDefinitionType = "SingularTitle",
                                                Item = "Resource",
                                            },
                                        }
                                    },
                                    PrimaryColumn=false,
                                    Value = "requestedResource"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.Link,
                                    LabelConfig = new ContentModel { Pcid = 92905 },
                                    Value = "function",
                                    Width = "20%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.Link,
                                    LabelConfig = new ContentModel { Pcid = 95039 },
                                    PrimaryColumn = false,
                                    Value = "billingOffice"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.Link,
                                    LabelConfig = new ContentModel { Pcid = 64218 },
                                    Value = "billingRole",
                                    Width = "20%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Number,
                                    LabelConfig = new ContentModel
                                    {
                                        Pcid = ProfileConfigurationHelper.GetPlanningUnitPcid(_executionContext, PlanningEntities.InitialEstimate, 61771, 61772, 62369)
                                    },
                                    Value = ProfileConfigurationHelper.GetPlanningUnitField(_executionContext, PlanningEntities.InitialEstimate, "estimatedDays", "estimatedFTE", "estimatedHours"),
                                    Width = "10%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Date,
                                    LabelConfig = new ContentModel { Pcid = 93612 },
                                    Value = "start",
                                    Width = "15%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Date,
                                    LabelConfig = new ContentModel { Pcid = 62370 },
                                    Value = "finish",
                                    Width = "15%"
                                },
                                new DataTableHeaderModel
                                {
                                    Action = new ActionConfigModel
                                    {
                                        Link = new MenuItemModel { EntityAbbreviation = "rsq"},
                                        ActionType = ActionType.RelatedEntity,
                                        Args = new System.Collections.Generic.Dictionary<string, string>{
                                            {"identity", "requestStatus"},
                                            {"entityType", "mockEntityType"}
                                        }
                                    },
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.Link,
                                    LabelConfig = new ContentModel { Pcid = 93261 },
                                    Value = "requestStatus",
                                    Width = "20%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Center,
                                    DataType = DataTableColumnDataTypeEnum.Boolean,
                                    LabelConfig = new ContentModel { Pcid = 99949 },
                                    PrimaryColumn = false,
                                    Value = "softbooked",
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Center,
                                    DataType = DataTableColumnDataTypeEnum.Boolean,
                                    LabelConfig = new ContentModel { Pcid = 95075 },
                                    PrimaryColumn = false,
                                    Value = "updateAvailability",
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.String,
                                    LabelConfig = new ContentModel { Pcid = 97677 },
                                    PrimaryColumn = false,
                                    Value = "comments",
                                }
                            }
                        }
                    },
                }
            };
        }

        /// <summary>
        /// Summary card. It is a method because two items use the execution context. It has three
        /// rows of five items each. In the first row, the status item is the only one with a
        /// FieldName and MetadataField; the other four carry only an icon and a label. Every
        /// numeric item uses Precision 0.
        /// </summary>
        private SummaryCardConfigModel SummaryCard()
        {
            // Named Summary and assigned to the model's Summary property by Get. Unlike the other
            // cards, it sets no Container.
            return new SummaryCardConfigModel
            {
                Name = "Summary",
                Rows = new[]{ new SummaryCardRowModel
                {
                    // First row: status with a Circle icon, then four label-only items with
                    // Currency, Alarm, an invoice svg and Margin icons. Only the svg item omits
                    // IsMdIcon, and only the Margin item has a tooltip Pcid.
                    Items = new[]
                    {
                        new SummaryCardItemModel
                        {
                            // Status is a Name field whose metadata key, Status, differs from the
                            // field path projectStatus.
                            FieldName = "projectStatus",
                            FieldType = FieldTypeEnum.Name,
                            Image = new ImageInfoModel { IsMdIcon = true, Path = Icons.Circle },
                            MetadataField = "Status"
                        },
                        new SummaryCardItemModel
                        {
                            FieldType = FieldTypeEnum.String,
                            Image = new ImageInfoModel { IsMdIcon = true, Path = Icons.Currency },
                            LabelConfig = new ContentModel { Pcid = 72156 }
                        },
                        new SummaryCardItemModel
                        {
                            FieldType = FieldTypeEnum.String,
                            Image = new ImageInfoModel { IsMdIcon = true, Path = Icons.Alarm },
                            LabelConfig = new ContentModel { Pcid = 72157 }
                        },
                        new SummaryCardItemModel
                        {
                            FieldType = FieldTypeEnum.String,
                            Image = new ImageInfoModel { Path = "/Images/prism/invoice.svg" },
                            LabelConfig =  new ContentModel { Pcid = 72158 }
                        },
                        new SummaryCardItemModel
                        {
                            FieldType = FieldTypeEnum.String,
                            Image = new ImageInfoModel { IsMdIcon = true, Path = Icons.Margin },
                            LabelConfig = new ContentModel { Pcid = 72159 },
                            TooltipConfig = new ContentModel { Pcid = 66159 }
                        }
                    }
                },
                new SummaryCardRowModel
                {
                    Items = new[]
                    {
                        new SummaryCardItemModel
                        {
                            // Second row: name, billing amount, planned effort, billed to date and
                            // margin. The amounts use currency.id as a postfix field. Planned
                            // effort takes its FieldName and MetadataField from separate helper
                            // calls (camel-case and capitalized candidates), and its postfix is a
                            // label whose Pcid also comes from the helper.
                            FieldName="name",
                            FieldType=FieldTypeEnum.String,
                            MetadataField="Name"
                        },
                        new SummaryCardItemModel
                        {
                            FieldName="billingAmount",
                            FieldType=FieldTypeEnum.Number,
                            LabelConfig =new ContentModel { Pcid =72160 },
                            PostFixFieldName="currency.id",
                            Precision=0
                        },
                        new SummaryCardItemModel
                        {
                            FieldName=ProfileConfigurationHelper.GetPlanningUnitField(_executionContext, PlanningEntities.InitialEstimate, "plannedDays", "plannedFTE", "plannedHours"),
                            FieldType=FieldTypeEnum.Number,
                            LabelConfig = new ContentModel { Pcid =72162 },
                            MetadataField=ProfileConfigurationHelper.GetPlanningUnitField(_executionContext, PlanningEntities.InitialEstimate, "PlannedDays", "PlannedFTE", "PlannedHours"),
                            PostFixLabelConfig = new ContentModel
                            {
                                Pcid = ProfileConfigurationHelper.GetPlanningUnitPcid(_executionContext, PlanningEntities.InitialEstimate, 61791, 61792, 72161)
                            },
                            Precision=0
                        },
                        new SummaryCardItemModel
                        {
                            FieldName="billingsTotalBilledToDate",
                            FieldType=FieldTypeEnum.Number,
                            LabelConfig = new ContentModel { Pcid =72163 },
                            PostFixFieldName="currency.id",
                            Precision=0
                        },
                        new SummaryCardItemModel
                        {
                            FieldName="margin",
                            FieldType=FieldTypeEnum.Number,
                            LabelConfig = new ContentModel { Pcid =66111 },
                            PostFixFieldName="currency.id",
                            Precision=0
                        },
                    }
                },
                new SummaryCardRowModel
                {
                    Items = new[]
                    {
                        new SummaryCardItemModel
                        {
                            // Third row: customer, cost amount, actual effort, available billings
                            // and margin percent. Actual effort uses the same postfix label helper
                            // arguments as planned effort but has no MetadataField. Margin percent
                            // uses a fixed postfix label (Pcid 72167) instead of a postfix field.
                            FieldName="customer",
                            FieldType=FieldTypeEnum.Name,
                            MetadataField="Customer"
                        },
                        new SummaryCardItemModel
                        {
                            FieldName="costAmount",
                            FieldType=FieldTypeEnum.Number,
                            LabelConfig =new ContentModel { Pcid =72164 },
                            PostFixFieldName="currency.id",
                            Precision=0
                        },
                        new SummaryCardItemModel
                        {
                            FieldName=ProfileConfigurationHelper.GetPlanningUnitField(_executionContext, PlanningEntities.InitialEstimate, "actualDays", "actualFTE", "actualHours"),
                            FieldType=FieldTypeEnum.Number,
                            LabelConfig = new ContentModel { Pcid =72165 },
                            PostFixLabelConfig = new ContentModel
                            {
                                Pcid = ProfileConfigurationHelper.GetPlanningUnitPcid(_executionContext, PlanningEntities.InitialEstimate, 61791, 61792, 72161)
                            },
                            Precision=0
                        },
                        new SummaryCardItemModel
                        {
                            FieldName="billingsTotalAvailable",
                            FieldType=FieldTypeEnum.Number,
                            LabelConfig = new ContentModel { Pcid =72166 },
                            PostFixFieldName="currency.id",
                            Precision=0
                        },
                        new SummaryCardItemModel
                        {
                            FieldName="marginPercent",
                            FieldType=FieldTypeEnum.Number,
                            PostFixLabelConfig = new ContentModel { Pcid =72167 },
                            Precision=0
                        },
                    }
                }}
            };
        }

    }
}
