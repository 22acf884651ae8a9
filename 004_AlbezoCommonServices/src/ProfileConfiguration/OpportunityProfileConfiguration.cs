/*
 * Builds the layout an opportunity profile page is rendered from: a ProfileConfigurationModel
 * holding a page label, two ordered groups of cards and a summary block. Get is the public entry
 * point; it calls one private builder per card, mixes in cards from the base-class helpers for the
 * Opportunity container, and drops null entries from each group before turning it into an array.
 * The private builders return new object graphs of labels, field rows, nested child groups and
 * data-table headers and footers. They share nothing but the execution context, which only the
 * services card reads to pick its planning-unit column. The call order in Get sets the order of
 * cards within each group.
 */
using Albezo.BusinessServices.PlanningUnits;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.Shell;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Albezo.CommonServices.ProfileConfiguration
{
    /// <summary>
    /// Apart from the execution context fixed at construction, the class keeps no state, so
    /// repeated Get calls on one instance produce models of the same shape. The objects made by the
    /// private builders are created anew on every call, so a caller that edits a returned model
    /// does not change what those builders return next time. Labels are given as Pcid numbers,
    /// literal text or definition lookups and are passed through as they are; the class assembles
    /// the description and resolves none of them.
    /// </summary>
    public class OpportunityProfileConfiguration : BaseProfileConfiguration, IProfileConfiguration
    {
        /// <summary>
        /// Get passes this constant to each base-class card helper, while the private builders
        /// assign Container.Opportunity directly, so both name the same container. Changing the
        /// container for this page would mean editing the constant and also the Container
        /// assignment in each card builder; the summary card is the one builder that sets no
        /// Container.
        /// </summary>
        private const Container ParentContainer = Container.Opportunity;
        /// <summary>
        /// Only _servicesCard reads this field, handing it to ProfileConfigurationHelper to choose
        /// the label and the value key of the planning-unit column. No other builder consults it,
        /// so the rest of the layout does not depend on the context.
        /// </summary>
        private readonly IExecutionContext _executionContext;

        /// <summary>
        /// Requires a non-null execution context. Because the field is readonly, the instance keeps
        /// this one reference for its whole life and never swaps it.
        /// </summary>
        public OpportunityProfileConfiguration(IExecutionContext executionContext)
        {
            // Rejecting null here makes a missing context fail at construction rather than later
            // inside Get, when _servicesCard would pass it on to ProfileConfigurationHelper.
            _executionContext = executionContext ?? throw new ArgumentNullException(nameof(executionContext));
        }
        
        /// <summary>
        /// The model has three parts. LabelConfig is the page title by Pcid, Cards is a jagged
        /// array of exactly two groups, and Summary comes from _summaryCard. The first group runs
        /// general, customer profile and sales team, then the configurable-fields card for section
        /// "OPPPCON", then sales status history and record history. The second holds the five
        /// data-table cards followed by five base-class related-item cards. Each group is
        /// null-filtered and copied to an array, so a helper returning null shortens its group: one
        /// null from GetProfileRelatedReports turns ten entries into nine.
        /// </summary>
        public ProfileConfigurationModel Get() => new ProfileConfigurationModel
        {
            LabelConfig = new ContentModel { Pcid = 66307 },
            Cards = new[]
            {
                new List<CardConfigModel>
                {
                    // The list literal calls every builder eagerly, in the order written, and
                    // Where keeps that order, so a card's position in the resulting array follows
                    // its position here; to move a card, move its line. The private builders in
                    // this class always return an object, so the null filter can only remove
                    // entries produced by the base-class helpers listed among them.
                    _generalCard(),
                    _customerProfileCard(),
                    _salesTeamCard(),
                    GetConfigurableFieldsCard(ParentContainer, "OPPPCON"),
                    _salesStatusHistoryCard(),
                    _recordHistoryInformationCard()
                }.Where(x => x != null).ToArray(),
                new List<CardConfigModel>
                {
                    _forecastSummaryCard(),
                    _servicesCard(),
                    _fixedFeesCard(),
                    _productsCard(),
                    _expenseCard(),
                    GetProfileRelatedWorkflow(ParentContainer),
                    GetProfileRelatedProjectsCard(ParentContainer),
                    GetProfileRelatedKnowledgeCard(ParentContainer),
                    GetProfileTeamFoldersCard(ParentContainer),
                    GetProfileRelatedReports(ParentContainer)
                }.Where(x => x != null).ToArray()
            },
            Summary = _summaryCard()
        };

        /// <summary>
        /// Describes the customer side of the opportunity as one card with feature string "VO" and
        /// UdfSectionId "OPPPCLM", with Minimized false. Its top-level Rows hold a flat list of the
        /// fields with CardColumnVisibility set, while Children regroup the same contact and
        /// sales-person fields under two sub-labels without visibility flags. Those rows therefore
        /// exist twice, and any change to one copy, such as a FieldName, label or action, has to be
        /// repeated in the other.
        /// </summary>
        private StandardCardConfigModel _customerProfileCard()
        {
            // The top-level rows come in the order sales region, industry type, the four contact
            // rows and the three sales-person rows. Visibility is Primary for the contact and
            // sales-person rows, Secondary for industry type, and not set for sales region.
            // Children holds two groups, and each group closes its own nesting with an empty
            // Children array rather than null.
            return new StandardCardConfigModel
            {
                Name = "CustomerProfile",
                Container = Container.Opportunity,
                LabelConfig = new ContentModel { Pcid = 66263 },
                RequiredFeatures = "VO",
                Minimized = false,
                Rows = new[]
                {
                    new StandardCardFieldConfigModel
                    {
                        // FieldName is a dotted path, so the value is taken from the name member
                        // of the nested salesRegion object rather than from a flat field.
                        // MetadataField "SalesRegion" is a separate key and does not follow the
                        // path. The label is a FormatModel that combines Pcid 90898 with the
                        // definition substitution below.
                        MetadataField = "SalesRegion",
                        FieldName = "salesRegion.name",
                        FieldType = FieldTypeEnum.Link,
                        LabelConfig = new FormatModel
                        {
                            Pcid = 90898,
                            Substitutions = new LabelModel[]
                            {
                                new DefinitionModel
                                {
                                    // The same Pcid 90898 recurs in this class with different
                                    // substitution items: SalesRegion, IndustryType, AccountType
                                    // and CustomerStatus from the Customer definition type, and
                                    // Product from SingularTitle on the general card. These labels
                                    // therefore differ only through the Item and
                                    // TitleDefinitionType named in each substitution. Editing the
                                    // Pcid here affects only this row; the others keep the shared
                                    // id.
                                    TitleDefinitionType = "Customer",
                                    Item = "SalesRegion"
                                }
                            }
                        }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "IndustryType",
                        FieldName = "industryType",
                        FieldType = FieldTypeEnum.Text,
                        LabelConfig = new FormatModel
                        {
                            Pcid = 90898,
                            Substitutions = new LabelModel[]
                            {
                                new DefinitionModel
                                {
                                    // Plain text read from industryType, and the only top-level
                                    // row of this card marked Secondary. It has no counterpart in
                                    // the child groups, so, like sales region, it appears only
                                    // once in the card.
                                    TitleDefinitionType = "Customer",
                                    Item = "IndustryType"
                                }
                            }
                        },
                        CardColumnVisibility = CardColumnVisibilityEnum.Secondary
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "Contact",
                        FieldName = "primaryContact",
                        FieldType = FieldTypeEnum.Text,
                        LabelConfig = new ContentModel { Pcid = 66268 },
                        CardColumnVisibility = CardColumnVisibilityEnum.Primary
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "MockTitle",
                        FieldName = "title",
                        FieldType = FieldTypeEnum.Link,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 66269
                        },
                        CardColumnVisibility = CardColumnVisibilityEnum.Primary
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "MockEmail",
                        FieldName = "email",
                        FieldType = FieldTypeEnum.Link,
                        LabelConfig = new ContentModel { Pcid = 66270 },
                        CardColumnVisibility = CardColumnVisibilityEnum.Primary,
                        Action = new ActionConfigModel
                        {
                            ActionType = ActionType.Link,
                            Link = new MenuItemModel()
                            {
                                LaunchInNewWindow = false,
                                Name = "",
                                Order = -1,
                                CloseNavDrawer = false,
                                RenderTarget = CommonServices.Shared.NameValueLists.RenderTarget.AlbezoAPP,
                                CustomAction = true,
                                Path = "",
                                Section = ""
                            },
                            PathOverride = "email",
                            PrefixPathOverride = "mailto:",
                            UsePathOverride = true
                        }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "MockPhone",
                        FieldName = "salesPhone",
                        FieldType = FieldTypeEnum.Link,
                        LabelConfig = new ContentModel { Pcid = 66285 },
                        CardColumnVisibility = CardColumnVisibilityEnum.Primary
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "AcctMgrId",
                        FieldName = "accountManager",
                        FieldType = FieldTypeEnum.Text,
                        LabelConfig = new ContentModel { Pcid = 66272 },
                        CardColumnVisibility = CardColumnVisibilityEnum.Primary
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "TeleMktrId",
                        FieldName = "telemarketer",
                        FieldType = FieldTypeEnum.Text,
                        LabelConfig = new ContentModel { Pcid = 66273 },
                        CardColumnVisibility = CardColumnVisibilityEnum.Primary
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "SalesRepId",
                        FieldName = "salesRep",
                        FieldType = FieldTypeEnum.Text,
                        LabelConfig = new ContentModel { Pcid = 66274 },
                        CardColumnVisibility = CardColumnVisibilityEnum.Primary
                    }
                },
                Children = new[]
                {
                    new StandardCardConfigModel
                    {
                        // The first child group is the contact block. It repeats Contact,
                        // MockTitle, MockEmail and MockPhone from the top-level rows with the same
                        // FieldName, FieldType, label Pcid and email action, but without
                        // CardColumnVisibility. Its empty Children array ends the nesting at this
                        // level.
                        LabelConfig = new ContentModel { Pcid = 66267 },
                        Rows = new[]
                        {
                            new StandardCardFieldConfigModel
                            {
                                // These rows must stay in step with their top-level twins. The
                                // FieldName values primaryContact, title, email and salesPhone and
                                // the label Pcids 66268, 66269, 66270 and 66285 appear in both
                                // places. The email row's action has an empty Path and
                                // UsePathOverride set to true, with PathOverride naming the same
                                // "email" key as FieldName and PrefixPathOverride set to the
                                // mailto: URI scheme. Renaming the email field therefore means
                                // updating PathOverride in both copies as well.
                                MetadataField = "Contact",
                                FieldName = "primaryContact",
                                FieldType = FieldTypeEnum.Text,
                                LabelConfig = new ContentModel { Pcid = 66268 }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "MockTitle",
                                FieldName = "title",
                                FieldType = FieldTypeEnum.Link,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66269
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "MockEmail",
                                FieldName = "email",
                                FieldType = FieldTypeEnum.Link,
                                LabelConfig = new ContentModel { Pcid = 66270 },
                                Action = new ActionConfigModel
                                {
                                    ActionType = ActionType.Link,
                                    Link = new MenuItemModel()
                                    {
                                        LaunchInNewWindow = false,
                                        Name = "",
                                        Order = -1,
                                        CloseNavDrawer = false,
                                        RenderTarget = CommonServices.Shared.NameValueLists.RenderTarget.AlbezoAPP,
                                        CustomAction = true,
                                        Path = "",
                                        Section = ""
                                    },
                                    PathOverride = "email",
                                    PrefixPathOverride = "mailto:",
                                    UsePathOverride = true
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "MockPhone",
                                FieldName = "salesPhone",
                                FieldType = FieldTypeEnum.Link,
                                LabelConfig = new ContentModel { Pcid = 66285 }
                            }
                        },
                        Children = Array.Empty<StandardCardConfigModel>()
                    },
                    new StandardCardConfigModel
                    {
                        LabelConfig = new ContentModel { Pcid = 66271 },
                        Rows = new[]
                        {
                            new StandardCardFieldConfigModel
                            {
                                // The second child group holds the sales-people rows AcctMgrId,
                                // TeleMktrId and SalesRepId. They mirror the top-level rows by
                                // FieldName and label Pcid (66272, 66273, 66274) but carry no
                                // visibility. Two customer classification rows follow that appear
                                // nowhere else on this card.
                                MetadataField = "AcctMgrId",
                                FieldName = "accountManager",
                                FieldType = FieldTypeEnum.Text,
                                LabelConfig = new ContentModel { Pcid = 66272 }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "TeleMktrId",
                                FieldName = "telemarketer",
                                FieldType = FieldTypeEnum.Text,
                                LabelConfig = new ContentModel { Pcid = 66273 }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "SalesRepId",
                                FieldName = "salesRep",
                                FieldType = FieldTypeEnum.Text,
                                LabelConfig = new ContentModel { Pcid = 66274 }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "AccountType",
                                FieldName = "accountType.name",
                                FieldType = FieldTypeEnum.Link,
                                LabelConfig = new FormatModel
                                {
                                    Pcid = 90898,
                                    Substitutions = new LabelModel[]
                                    {
                                        new DefinitionModel
                                        {
                                            // Account type is read through the dotted path
                                            // accountType.name, like sales region, and is labelled
                                            // with format Pcid 90898 substituted from the Customer
                                            // definition's AccountType item. It is marked
                                            // Secondary, while the three sales-people rows above
                                            // it in this group set no visibility.
                                            TitleDefinitionType = "Customer",
                                            Item = "AccountType"
                                        }
                                    }
                                },
                                CardColumnVisibility = CardColumnVisibilityEnum.Secondary
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "CustomerStatus",
                                FieldName = "customerStatus.name",
                                FieldType = FieldTypeEnum.Link,
                                LabelConfig = new FormatModel
                                {
                                    Pcid = 90898,
                                    Substitutions = new LabelModel[]
                                    {
                                        new DefinitionModel
                                        {
                                            // Customer status follows the same pattern, using
                                            // customerStatus.name and the CustomerStatus
                                            // definition item, and is also Secondary. After the
                                            // Children array, the card's UdfSectionId "OPPPCLM"
                                            // differs from "OPPPDEF" on the general card and from
                                            // "OPPPCON", which Get passes to
                                            // GetConfigurableFieldsCard, so each of the three uses
                                            // its own section id.
                                            TitleDefinitionType = "Customer",
                                            Item = "CustomerStatus"
                                        }
                                    }
                                },
                                CardColumnVisibility = CardColumnVisibilityEnum.Secondary
                            }
                        },
                        Children = Array.Empty<StandardCardConfigModel>()
                    }
                },
                UdfSectionId = "OPPPCLM"
            };
        }

        /// <summary>
        /// Builds the Expenses card, with Minimized true, whose whole body is a single data-table
        /// row; the card has no plain field rows and an empty Children array. The table's rows,
        /// totals, filter and resolver are named by the strings ExpensesData, ExpensesTotalData,
        /// FiscalPeriodFilter and OpportunityExpensesTable. These are stored on the model as they
        /// are and are not checked anywhere in this class.
        /// </summary>
        private StandardCardConfigModel _expenseCard()
        {
            // Container is assigned Container.Opportunity directly, the same value as
            // ParentContainer. Minimized is true here, as it is for the forecast, products,
            // services, sales team, sales status history and record history cards, while the
            // general, customer profile and fixed fees cards set it to false.
            return new StandardCardConfigModel
            {
                Name = "Expenses",
                Container = Container.Opportunity,
                LabelConfig = new ContentModel { Pcid = 66177 },
                Minimized = true,
                Children = Array.Empty<StandardCardConfigModel>(),
                Rows = new[]
                {
                    new StandardCardFieldConfigModel
                    {
                        // This single row carries the table. It has FieldType DataTable, the same
                        // label Pcid 66177 as the card, and no FieldName or MetadataField of its
                        // own, because every column below names its own Value key and most name a
                        // metadata field.
                        LabelConfig = new ContentModel { Pcid = 66177 },
                        FieldType = FieldTypeEnum.DataTable,
                        DataTable = new DataTableModel()
                        {
                            DataSource = "ExpensesData",
                            FooterDataSource = "ExpensesTotalData",
                            FilterResolver = "FiscalPeriodFilter",
                            Resolver = "OpportunityExpensesTable",
                            Headers = new DataTableHeaderModel[]
                            {
                                new DataTableHeaderModel
                                {
                                    // There are twelve header columns. Widths are set on exactly
                                    // the six columns that do not set PrimaryColumn = false, and
                                    // they add up to the full row: 20 + 20 + 15 + 15 + 15 + 15 =
                                    // 100 percent. Giving another column a width, or adding a
                                    // sized column, keeps the total at 100 only if these are
                                    // rebalanced. Value and MetadataField do not always share a
                                    // stem; billingPercentage, for example, maps to
                                    // ExpExpenseMultiplier.
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.MdIcon,
                                    LabelConfig = new ContentModel { Pcid = 79918 },
                                    Value = "expenseCategory",
                                    Width = "20%",
                                    MetadataField = "ExpCategoryId"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.MdIcon,
                                    LabelConfig = new ContentModel { Pcid = 79919 },
                                    Value = "expenseType",
                                    Width = "20%",
                                    MetadataField = "ExpExpenseTypeId"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Center,
                                    DataType = DataTableColumnDataTypeEnum.Boolean,
                                    LabelConfig = new ContentModel { Pcid = 79922 },
                                    PrimaryColumn = false,
                                    Value = "capital",
                                    MetadataField = "ExpCapital"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.Html,
                                    LabelConfig = new ContentModel { Pcid = 79521 },
                                    PrimaryColumn = false,
                                    Value = "comments",
                                    MetadataField = "ExpComments"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Date,
                                    LabelConfig = new ContentModel { Pcid = 79923 },
                                    Value = "expenseDate",
                                    Width = "15%",
                                    MetadataField = "ExpExpenseDate"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = 79924 },
                                    Value = "quantity",
                                    Width = "15%",
                                    MetadataField = "ExpQuantity"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = 79925 },
                                    PrimaryColumn = false,
                                    Value = "unitCost",
                                    MetadataField = "ExpUnitCost"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Center,
                                    DataType = DataTableColumnDataTypeEnum.Boolean,
                                    LabelConfig = new ContentModel { Pcid = 79920 },
                                    PrimaryColumn = false,
                                    Value = "billable",
                                    MetadataField = "ExpBillable"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = 79921 },
                                    PrimaryColumn = false,
                                    Value = "billingPercentage",
                                    MetadataField = "ExpExpenseMultiplier"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = 79926 },
                                    Value = "billingAmount",
                                    Width = "15%",
                                    MetadataField = "BillingAmount"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = 79927 },
                                    PrimaryColumn = false,
                                    Value = "costAmount",
                                    MetadataField = "CostAmount"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = 79928 },
                                    Value = "margin",
                                    Width = "15%",
                                    MetadataField = "Margin"
                                }
                            },
                            Footers = new DataTableFooterModel[]
                            {
                                new DataTableFooterModel
                                {
                                    // The footers mirror the twelve headers one for one, in the
                                    // same order and with the same Value, DataType and
                                    // PrimaryColumn, so the two arrays stay aligned by position.
                                    // Inserting, removing or reordering a header needs the same
                                    // change here. The nine descriptive footers repeat their
                                    // header's MetadataField, while the billingAmount, costAmount
                                    // and margin footers set none.
                                    DataType = DataTableColumnDataTypeEnum.MdIcon,
                                    Value = "expenseCategory",
                                    MetadataField = "ExpCategoryId"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.MdIcon,
                                    Value = "expenseType",
                                    MetadataField = "ExpExpenseTypeId"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Boolean,
                                    Value = "capital",
                                    MetadataField = "ExpCapital",
                                    PrimaryColumn = false
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Html,
                                    Value = "comments",
                                    MetadataField = "ExpComments",
                                    PrimaryColumn = false
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Date,
                                    Value = "expenseDate",
                                    MetadataField = "ExpExpenseDate"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    Value = "quantity",
                                    MetadataField = "ExpQuantity"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    Value = "unitCost",
                                    MetadataField = "ExpUnitCost",
                                    PrimaryColumn = false
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Boolean,
                                    Value = "billable",
                                    MetadataField = "ExpBillable",
                                    PrimaryColumn = false
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    Value = "billingPercentage",
                                    MetadataField = "ExpExpenseMultiplier",
                                    PrimaryColumn = false
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    Value = "billingAmount"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    Value = "costAmount",
                                    PrimaryColumn = false
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    Value = "margin"
                                }
                            }
                        }
                    }
                }
            };
        }

        /// <summary>
        /// Builds the Fixed Fees card with Minimized false. Its only row is a data table over
        /// FixedFeesData, with totals from FixedFeesTotalData, the shared FiscalPeriodFilter and
        /// the OpportunityFixedFeesTable resolver name.
        /// </summary>
        private StandardCardConfigModel _fixedFeesCard()
        {
            // Like the forecast summary, fixed fees sets no RequiredFeatures and no PrimaryColumn
            // flags on the card or its columns, so every one of its five columns carries a Width.
            // Children is an empty array, matching the other single-table cards.
            return new StandardCardConfigModel
            {
                Name = "FixedFees",
                Container = Container.Opportunity,
                LabelConfig = new ContentModel { Pcid = 66233 },
                Minimized = false,
                Children = Array.Empty<StandardCardConfigModel>(),
                Rows = new[]
                {
                    new StandardCardFieldConfigModel
                    {
                        // The table row reuses the card's label Pcid 66233. Its content comes from
                        // the DataTable rather than from a FieldName.
                        LabelConfig = new ContentModel { Pcid = 66233 },
                        FieldType = FieldTypeEnum.DataTable,
                        DataTable = new DataTableModel
                        {
                            DataSource = "FixedFeesData",
                            FooterDataSource = "FixedFeesTotalData",
                            FilterResolver = "FiscalPeriodFilter",
                            Resolver = "OpportunityFixedFeesTable",
                            Headers = new DataTableHeaderModel[]
                            {
                                new DataTableHeaderModel
                                {
                                    // The five columns are description (HTML, from FFDeliverable),
                                    // date, capital flag, comments and amount. Their widths cover
                                    // the whole row: 30 + 20 + 10 + 20 + 20 = 100 percent, so a
                                    // sixth sized column would require shrinking these to keep the
                                    // total. The Value key and MetadataField differ on each column
                                    // (description versus FFDeliverable, amount versus FFAmount),
                                    // so renaming a column means editing both.
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.Html,
                                    LabelConfig = new ContentModel { Pcid = 70117 },
                                    Value = "description",
                                    Width = "30%",
                                    MetadataField = "FFDeliverable"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Date,
                                    LabelConfig = new ContentModel { Pcid = 70119 },
                                    Value = "fixedFeeDate",
                                    Width = "20%",
                                    MetadataField = "FFDate"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Center,
                                    DataType = DataTableColumnDataTypeEnum.Boolean,
                                    LabelConfig = new ContentModel { Pcid = 70118 },
                                    Value = "capital",
                                    Width = "10%",
                                    MetadataField = "FFCapital"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.Html,
                                    LabelConfig = new ContentModel { Pcid = 61556 },
                                    Value = "comments",
                                    Width = "20%",
                                    MetadataField = "FFComments"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = 70120 },
                                    Value = "amount",
                                    Width = "20%",
                                    MetadataField = "FFAmount"
                                }
                            },
                            Footers = new DataTableFooterModel[]
                            {
                                new DataTableFooterModel
                                {
                                    // The footers repeat all five headers in the same order with
                                    // matching Value, DataType and MetadataField, including the
                                    // non-numeric columns, so the header and footer arrays stay
                                    // the same length and line up by position.
                                    DataType = DataTableColumnDataTypeEnum.Html,
                                    Value = "description",
                                    MetadataField = "FFDeliverable"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Date,
                                    Value = "fixedFeeDate",
                                    MetadataField = "FFDate"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Boolean,
                                    Value = "capital",
                                    MetadataField = "FFCapital"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Html,
                                    Value = "comments",
                                    MetadataField = "FFComments"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    Value = "amount",
                                    MetadataField = "FFAmount"
                                }
                            }
                        }
                    }
                }
            };
        }
        
        /// <summary>
        /// Builds the Forecast Summary card, with Minimized true. Its single data table reads
        /// ForecastInfoRows, takes totals from ForecastInfoTotal, is filtered through
        /// FiscalPeriodFilter and uses the ForecastSummaryTable resolver. These source names do not
        /// follow the Data/TotalData pattern used by the expense, fixed fees, products and services
        /// tables, so they cannot be copied from a neighbouring card.
        /// </summary>
        private StandardCardConfigModel _forecastSummaryCard()
        {
            // Container, Minimized and the empty Children array have the same shape as the expense
            // and products cards; only the labels and the table contents differ.
            return new StandardCardConfigModel
            {
                Name = "ForecastSummary",
                Container = Container.Opportunity,
                LabelConfig = new ContentModel { Pcid = 66300 },
                Minimized = true,
                Children = Array.Empty<StandardCardConfigModel>(),
                Rows = new[]
                {
                    new StandardCardFieldConfigModel
                    {
                        // This row's label Pcid 72054 differs from the card label 66300, which
                        // sets this table apart from the other data-table cards, where the row and
                        // card share one Pcid. The table heading can therefore be changed
                        // independently of the card title.
                        LabelConfig = new ContentModel { Pcid = 72054 },
                        FieldType = FieldTypeEnum.DataTable,
                        DataTable = new DataTableModel
                        {
                            DataSource = "ForecastInfoRows",
                            FilterResolver = "FiscalPeriodFilter",
                            FooterDataSource = "ForecastInfoTotal",
                            Resolver = "ForecastSummaryTable",
                            Headers = new DataTableHeaderModel[]
                            {
                                new DataTableHeaderModel
                                {
                                    // The five columns have widths 16 + 21 + 21 + 21 + 21 = 100
                                    // percent. The type and quantity columns set no MetadataField.
                                    // The three amount columns carry BillingAmount, CostAmount and
                                    // Margin, the same metadata keys used by the amount columns of
                                    // the expense, products and services tables.
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.MdIcon,
                                    LabelConfig = new ContentModel { Pcid = 66223 },
                                    Value = "type",
                                    Width = "16%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = 95006 },
                                    Value = "quantity",
                                    Width = "21%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = 91345 },
                                    MetadataField = "BillingAmount",
                                    Value = "billingAmount",
                                    Width = "21%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = 99066 },
                                    MetadataField = "CostAmount",
                                    Value = "costAmount",
                                    Width = "21%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = 91813 },
                                    MetadataField = "Margin",
                                    Value = "margin",
                                    Width = "21%"
                                }
                            },
                            Footers = new DataTableFooterModel[]
                            {
                                new DataTableFooterModel
                                {
                                    // The footers mirror the five headers by Value and DataType,
                                    // in the same order, and set no MetadataField, so the totals
                                    // row has one entry per header column.
                                    DataType = DataTableColumnDataTypeEnum.MdIcon,
                                    Value = "type"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    Value = "quantity"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    Value = "billingAmount"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    Value = "costAmount"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    Value = "margin"
                                }
                            }
                        }
                    }
                }
            };
        }

        /// <summary>
        /// Builds the General card with feature string "VO", UdfSectionId "OPPPDEF" and Minimized
        /// false. It has fourteen top-level rows of opportunity attributes, the last being Outcome,
        /// plus one child group of six outcome-detail rows.
        /// </summary>
        private StandardCardConfigModel _generalCard()
        {
            // On these rows MetadataField and FieldName are independent keys and often differ.
            // Source reads campaign, System reads product, Comments reads description, RequestId
            // reads request and Currency reads mockCurrency, so a search by one key will not find
            // the other. Comments and the child group's OutcomeDesc are the two rows that set
            // SupportLineBreak, and both use FieldType Link.
            return new StandardCardConfigModel
            {
                Name = "General",
                Container = Container.Opportunity,
                UdfSectionId = "OPPPDEF",
                LabelConfig = new ContentModel { Pcid = 98981 },
                Minimized = false,
                RequiredFeatures = "VO",
                Rows = new[]
                {
                    new StandardCardFieldConfigModel
                    {
                        // SalesRep reads the same salesRep FieldName as the customer profile card.
                        // Here it uses MetadataField "SalesRep", whereas the customer profile card
                        // uses "SalesRepId", so the two cards refer to one value through different
                        // metadata keys.
                        MetadataField = "SalesRep",
                        FieldName = "salesRep",
                        FieldType = FieldTypeEnum.Text,
                        LabelConfig = new ContentModel { Pcid = 99014 }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "StaffingWorkgroupId",
                        FieldName = "staffingWorkgroup",
                        FieldType = FieldTypeEnum.Text,
                        LabelConfig = new FormatModel
                        {
                            Pcid = 99465,
                            Substitutions = new LabelModel[]
                            {
                                new DefinitionModel
                                {
                                    // The workgroup label comes from format Pcid 99465,
                                    // substituted with the SingularTitle of the Workgroup
                                    // definition. This is the only row in the class that uses that
                                    // format id; the FieldName is staffingWorkgroup and the
                                    // MetadataField is StaffingWorkgroupId.
                                    TitleDefinitionType = "SingularTitle",
                                    Item = "Workgroup"
                                }
                            }
                        }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "Currency",
                        FieldName = "mockCurrency",
                        FieldType = FieldTypeEnum.Text,
                        LabelConfig = new ContentModel { Pcid = 63231 }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "BillingOffice",
                        FieldName = "billingOffice",
                        FieldType = FieldTypeEnum.Text,
                        LabelConfig = new ContentModel { Pcid = 93660 },
                        CardColumnVisibility = CardColumnVisibilityEnum.Secondary
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "BillingType",
                        FieldName = "billingType",
                        FieldType = FieldTypeEnum.Text,
                        LabelConfig = new ContentModel { Pcid = 93661 },
                        CardColumnVisibility = CardColumnVisibilityEnum.Secondary
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "Source",
                        FieldName = "campaign",
                        FieldType = FieldTypeEnum.Text,
                        LabelConfig = new ContentModel { Pcid = 63230 },
                        CardColumnVisibility = CardColumnVisibilityEnum.Secondary
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "Type",
                        FieldName = "type",
                        FieldType = FieldTypeEnum.Text,
                        LabelConfig = new ContentModel { Pcid = 79876 }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "Priority",
                        FieldName = "priority",
                        FieldType = FieldTypeEnum.Text,
                        LabelConfig = new ContentModel { Pcid = 80259 }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "RequestId",
                        FieldName = "request",
                        FieldType = FieldTypeEnum.Text,
                        LabelConfig = new ContentModel { Pcid = 66294 },
                        CardColumnVisibility = CardColumnVisibilityEnum.Secondary
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "System",
                        FieldName = "product",
                        FieldType = FieldTypeEnum.Text,
                        LabelConfig = new FormatModel
                        {
                            Pcid = 90898,
                            Substitutions = new LabelModel[]
                            {
                                new DefinitionModel
                                {
                                    // The product row uses the shared format Pcid 90898 with the
                                    // SingularTitle of the Product definition, while the customer
                                    // profile rows substitute from the Customer definition type.
                                    // Its FieldName is product even though its MetadataField is
                                    // System. It is one of five Secondary rows on this card,
                                    // alongside billing office, billing type, source, request and
                                    // the FP billing office.
                                    TitleDefinitionType = "SingularTitle",
                                    Item = "Product"
                                }
                            }
                        },
                        CardColumnVisibility = CardColumnVisibilityEnum.Secondary
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "FPBillingOffice",
                        FieldName = "fpBillingOffice",
                        FieldType = FieldTypeEnum.Text,
                        LabelConfig = new ContentModel { Pcid = 90629 },
                        CardColumnVisibility = CardColumnVisibilityEnum.Secondary
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "Comments",
                        FieldName = "description",
                        FieldType = FieldTypeEnum.Link,
                        LabelConfig = new ContentModel { Pcid = 65135 },
                        SupportLineBreak = true
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "IncludeForecast",
                        FieldName = "includeInForecast",
                        FieldType = FieldTypeEnum.Boolean,
                        LabelConfig = new ContentModel { Pcid = 63233 }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "Outcome",
                        FieldName = "outcome.name",
                        FieldType = FieldTypeEnum.Link,
                        LabelConfig = new LiteralModel
                        {
                            Value = " "
                        },
                        PrefixIcon = new PrefixIconModel()
                        {
                            ImageMap = new ImageMapModel()
                            {
                                True = new ImageInfoModel()
                                {
                                    IsMdIcon = true,
                                    Path = Icons.RadioMarked
                                },
                                False = new ImageInfoModel()
                                {
                                    IsMdIcon = true,
                                    Path = Icons.RadioMarked
                                }
                            }
                        },
                        CardColumnVisibility = CardColumnVisibilityEnum.Primary
                    }
                },
                Children = new[]
                {
                    new StandardCardConfigModel
                    {
                        // The single child group gathers the outcome details under label 66318:
                        // the Outcome row again, then actual close date, lock-budget flag, awarded
                        // competitor, outcome description and a competitors chip. Every row except
                        // the Outcome row is marked Secondary, and the group's empty Children
                        // array ends the nesting.
                        LabelConfig = new ContentModel { Pcid = 66318 },
                        Rows = new[]
                        {
                            new StandardCardFieldConfigModel
                            {
                                // This is a second copy of the top-level Outcome row. It has the
                                // same dotted FieldName outcome.name, the same single-space
                                // literal label and the same prefix icon map, but no
                                // CardColumnVisibility, so edits to either copy must be repeated
                                // in the other. The competitors chip further down shares
                                // MetadataField "MockIdentity" with the sales team chip, and the
                                // two are told apart only by FieldName.
                                MetadataField = "Outcome",
                                FieldName = "outcome.name",
                                FieldType = FieldTypeEnum.Link,
                                LabelConfig = new LiteralModel { Value = " " },
                                PrefixIcon = new PrefixIconModel()
                                {
                                    ImageMap = new ImageMapModel()
                                    {
                                        True = new ImageInfoModel()
                                        {
                                            IsMdIcon = true,
                                            Path = Icons.RadioMarked
                                        },
                                        False = new ImageInfoModel()
                                        {
                                            IsMdIcon = true,
                                            Path = Icons.RadioMarked
                                        }
                                    }
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "ActualClose",
                                FieldName = "actualClose",
                                FieldType = FieldTypeEnum.DateTime,
                                LabelConfig = new ContentModel { Pcid = 66319 },
                                CardColumnVisibility = CardColumnVisibilityEnum.Secondary
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "LockBudget",
                                FieldName = "lockBudget",
                                FieldType = FieldTypeEnum.Boolean,
                                LabelConfig = new ContentModel { Pcid = 66320 },
                                CardColumnVisibility = CardColumnVisibilityEnum.Secondary
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "AwardedTo",
                                FieldName = "awardedToCompetitor",
                                FieldType = FieldTypeEnum.Text,
                                LabelConfig = new ContentModel { Pcid = 66321 },
                                CardColumnVisibility = CardColumnVisibilityEnum.Secondary
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "OutcomeDesc",
                                FieldName = "outcomeDescription",
                                FieldType = FieldTypeEnum.Link,
                                LabelConfig = new ContentModel { Pcid = 66322 },
                                CardColumnVisibility = CardColumnVisibilityEnum.Secondary,
                                SupportLineBreak = true
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "MockIdentity",
                                FieldName = "competitors",
                                FieldType = FieldTypeEnum.Chip,
                                LabelConfig = new ContentModel { Pcid = 66323 },
                                CardColumnVisibility = CardColumnVisibilityEnum.Secondary
                            }
                        },
                        Children = Array.Empty<StandardCardConfigModel>()
                    }
                }
            };
        }

        /// <summary>
        /// Builds the Products card, with Minimized true, around one data table fed by ProductsData
        /// and ProductsTotalData, filtered through FiscalPeriodFilter and handled by the
        /// OpportunityProductsTable resolver. It sets no RequiredFeatures at card or column level.
        /// </summary>
        private StandardCardConfigModel _productsCard()
        {
            // The card and its table row both use label Pcid 66315. As in the other single-table
            // cards, Children is an empty array rather than null.
            return new StandardCardConfigModel
            {
                Name = "Products",
                Container = Container.Opportunity,
                LabelConfig = new ContentModel { Pcid = 66315 },
                Minimized = true,
                Children = Array.Empty<StandardCardConfigModel>(),
                Rows = new[]
                {
                    new StandardCardFieldConfigModel
                    {
                        // There are ten columns, in the order product, capital, description, date,
                        // quantity, unit price, unit cost, billing amount, cost amount and margin.
                        // Each has a matching footer below at the same position.
                        LabelConfig = new ContentModel { Pcid = 66315 },
                        FieldType = FieldTypeEnum.DataTable,
                        DataTable = new DataTableModel
                        {
                            DataSource = "ProductsData",
                            FooterDataSource = "ProductsTotalData",
                            FilterResolver = "FiscalPeriodFilter",
                            Resolver = "OpportunityProductsTable",
                            Headers = new DataTableHeaderModel[]
                            {
                                new DataTableHeaderModel
                                {
                                    // Widths are set on exactly the five columns that do not set
                                    // PrimaryColumn = false: product, detailDate, quantity,
                                    // billingAmount and margin. Value and MetadataField use
                                    // different naming; unitPrice maps to ProdAdjPrice and
                                    // unitCost to ProdAdjCost, so editing a column means keeping
                                    // both keys.
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.MdIcon,
                                    LabelConfig = new ContentModel { Pcid = 66326 },
                                    MetadataField = "Product",
                                    Value = "product",
                                    Width = "20%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Center,
                                    DataType = DataTableColumnDataTypeEnum.Boolean,
                                    LabelConfig = new ContentModel { Pcid = 66327 },
                                    MetadataField = "ProdCapital",
                                    Value = "capital",
                                    PrimaryColumn = false
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.Html,
                                    LabelConfig = new ContentModel { Pcid = 66328 },
                                    MetadataField = "ProdDesc",
                                    Value = "description",
                                    PrimaryColumn = false
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Date,
                                    LabelConfig = new ContentModel { Pcid = 66329 },
                                    MetadataField = "ProdDate",
                                    Value = "detailDate",
                                    Width = "15%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = 66330 },
                                    MetadataField = "ProdQty",
                                    Value = "quantity",
                                    Width = "15%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = 66331 },
                                    MetadataField = "ProdAdjPrice",
                                    Value = "unitPrice",
                                    PrimaryColumn = false
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = 66332 },
                                    MetadataField = "ProdAdjCost",
                                    Value = "unitCost",
                                    PrimaryColumn = false
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = 66333 },
                                    MetadataField = "BillingAmount",
                                    Value = "billingAmount",
                                    Width = "20%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = 66334 },
                                    MetadataField = "CostAmount",
                                    Value = "costAmount",
                                    PrimaryColumn = false
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = 66335 },
                                    MetadataField = "Margin",
                                    Value = "margin",
                                    Width = "20%"
                                }
                            },
                            Footers = new DataTableFooterModel[]
                            {
                                new DataTableFooterModel
                                {
                                    // The footers list the same ten Value keys in the same order
                                    // as the headers and repeat each header's DataType and
                                    // PrimaryColumn. The seven descriptive footers repeat their
                                    // header's MetadataField, while the billingAmount, costAmount
                                    // and margin totals set none.
                                    DataType = DataTableColumnDataTypeEnum.MdIcon,
                                    MetadataField = "Product",
                                    Value = "product"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Boolean,
                                    MetadataField = "ProdCapital",
                                    Value = "capital",
                                    PrimaryColumn = false
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Html,
                                    MetadataField = "ProdDesc",
                                    Value = "description",
                                    PrimaryColumn = false
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Date,
                                    MetadataField = "ProdDate",
                                    Value = "detailDate"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    MetadataField = "ProdQty",
                                    Value = "quantity"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    MetadataField = "ProdAdjPrice",
                                    Value = "unitPrice",
                                    PrimaryColumn = false
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    MetadataField = "ProdAdjCost",
                                    Value = "unitCost",
                                    PrimaryColumn = false
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    Value = "billingAmount"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    Value = "costAmount",
                                    PrimaryColumn = false
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    Value = "margin"
                                }
                            }
                        }
                    }
                }
            };
        }

        /// <summary>
        /// Builds the Record History card, with Minimized true. It has four rows for who last
        /// updated and who created the record and when, plus one card-level link action whose menu
        /// item points at a legacy customer-history page.
        /// </summary>
        private StandardCardConfigModel _recordHistoryInformationCard()
        {
            // This is the only card in the class with an Actions array; the email rows use a
            // per-field Action instead. The card itself sets no RequiredFeatures, and the feature
            // string "VCC" is set on the linked menu item instead.
            return new StandardCardConfigModel
            {
                Name = "RecordHistory",
                Container = Container.Opportunity,
                LabelConfig = new ContentModel { Pcid = 66075 },
                Minimized = true,
                Actions = new[]
                {
                    new ActionConfigModel
                    {
                        // Args maps the names referenceId and customerId to the dotted record
                        // paths opportunity.id and customer.id. The menu item carries a fixed Id
                        // and Key, Legacy set to true, RequiresCognos false, and a relative Path
                        // whose query string already includes type=opportunity and a refCode.
                        // Order -1 and the empty Name and Section match the values used in the
                        // email actions on the customer profile card.
                        ActionType = ActionType.Link,
                        LabelConfig = new ContentModel { Pcid = 66076 },
                        Args = new Dictionary<string, string>
                        {
                            ["referenceId"] = "opportunity.id",
                            ["customerId"] = "customer.id"
                        },
                        Link = new MenuItemModel
                        {
                            Id = new Guid("bac23df8-3404-45fa-87cf-e3aa12dd9cdc"),
                            Key = "CUSTOMERHISTORY",
                            LaunchInNewWindow = false,
                            Name = "",
                            Order = -1,
                            CloseNavDrawer = false,
                            RenderTarget = CommonServices.Shared.NameValueLists.RenderTarget.AlbezoAPP,
                            Path = "/Core/Customer/rpCustomerHistory.asp?type=opportunity&refCode=13",
                            RequiresCognos = false,
                            RequiredFeatures = "VCC",
                            Legacy = true,
                            Section = ""
                        }
                    }
                },
                Rows = new[]
                {
                    new StandardCardFieldConfigModel
                    {
                        // On these four rows MetadataField and FieldName are identical camelCase
                        // strings; no other card in this class matches the two exactly. The rows
                        // run updated by, updated on, created by, created on, and both DateTime
                        // rows use DateFormatEnum.DateTimeShort.
                        MetadataField = "updatedBy",
                        FieldName = "updatedBy",
                        FieldType = FieldTypeEnum.Text,
                        LabelConfig = new ContentModel { Pcid = 64475 }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "updatedOn",
                        FieldName = "updatedOn",
                        FieldType = FieldTypeEnum.DateTime,
                        DateFormat = DateFormatEnum.DateTimeShort,
                        LabelConfig = new ContentModel { Pcid = 70272 }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "createdBy",
                        FieldName = "createdBy",
                        FieldType = FieldTypeEnum.Text,
                        LabelConfig = new ContentModel { Pcid = 64466 }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "createdOn",
                        FieldName = "createdOn",
                        FieldType = FieldTypeEnum.DateTime,
                        DateFormat = DateFormatEnum.DateTimeShort,
                        LabelConfig = new ContentModel { Pcid = 76112 }
                    }
                },
                Children = Array.Empty<StandardCardConfigModel>()
            };
        }

        /// <summary>
        /// Builds the Sales Status History card, with feature string "VO" and Minimized true. Its
        /// single data table over SalesStatusHistoryData has three columns: status name, change
        /// date and changed by.
        /// </summary>
        private StandardCardConfigModel _salesStatusHistoryCard()
        {
            // Unlike the five other data-table cards, this one sets no FooterDataSource, Footers,
            // FilterResolver or Resolver. Its columns also set no Width, MetadataField or
            // PrimaryColumn.
            return new StandardCardConfigModel
            {
                Name = "SalesStatusHistory",
                RequiredFeatures = "VO",
                Container = Container.Opportunity,
                LabelConfig = new ContentModel { Pcid = 66299 },
                Minimized = true,
                Children = Array.Empty<StandardCardConfigModel>(),
                Rows = new[]
                {
                    new StandardCardFieldConfigModel
                    {
                        // The row label reuses the card's Pcid 66299, as the expense, fixed fees,
                        // products and services tables do with their own card Pcids.
                        LabelConfig = new ContentModel { Pcid = 66299 },
                        FieldType = FieldTypeEnum.DataTable,
                        DataTable = new DataTableModel
                        {
                            DataSource = "SalesStatusHistoryData",
                            Headers = new DataTableHeaderModel[]
                            {
                                new DataTableHeaderModel
                                {
                                    // status.name is a dotted path into a nested status object.
                                    // changeDate is a right-aligned date column, and changedBy
                                    // uses the MdIcon data type, like the descriptive columns in
                                    // the other tables.
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.Html,
                                    LabelConfig = new ContentModel { Pcid = 66304 },
                                    Value = "status.name"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Date,
                                    LabelConfig = new ContentModel { Pcid = 66305 },
                                    Value = "changeDate"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.MdIcon,
                                    LabelConfig = new ContentModel { Pcid = 66306 },
                                    Value = "changedBy"
                                }
                            }
                        }
                    }
                }
            };
        }

        /// <summary>
        /// Builds the Sales Team card, with feature string "VO" and Minimized true. It holds a
        /// single chip row for salesTeams and no child groups.
        /// </summary>
        private StandardCardConfigModel _salesTeamCard()
        {
            // Container, feature string and Minimized match the sales status history card. The
            // card label Pcid 66313 and the row label Pcid 66314 are separate ids.
            return new StandardCardConfigModel
            {
                Name = "SalesTeam",
                RequiredFeatures = "VO",
                Container = Container.Opportunity,
                LabelConfig = new ContentModel { Pcid = 66313 },
                Minimized = true,
                Children = Array.Empty<StandardCardConfigModel>(),
                Rows = new[]
                {
                    new StandardCardFieldConfigModel
                    {
                        // The row uses FieldType Chip, as the competitors row on the general card
                        // does, and shares that row's MetadataField "MockIdentity". Only the
                        // FieldName values salesTeams and competitors distinguish the two.
                        MetadataField = "MockIdentity",
                        FieldName = "salesTeams",
                        FieldType = FieldTypeEnum.Chip,
                        LabelConfig = new ContentModel { Pcid = 66314 }
                    }
                }
            };
        }

        /// <summary>
        /// Builds the Services card, with Minimized true: one data table of sixteen columns over
        /// ServicesData and ServicesTotalData, filtered by FiscalPeriodFilter and resolved by
        /// OpportunityServicesTable. This is the only builder that reads _executionContext, which
        /// supplies the label and value key of the planning-unit column; every other column here is
        /// fixed.
        /// </summary>
        private StandardCardConfigModel _servicesCard()
        {
            // Three columns, cost rate, cost amount and margin, carry feature string "VC" on both
            // their header and their footer. The card itself sets no RequiredFeatures.
            return new StandardCardConfigModel
            {
                Name = "Services",
                Container = Container.Opportunity,
                LabelConfig = new ContentModel { Pcid = 66336 },
                Minimized = true,
                Children = Array.Empty<StandardCardConfigModel>(),
                Rows = new[]
                {
                    new StandardCardFieldConfigModel
                    {
                        // The table row and the card share label Pcid 66336, and the row takes its
                        // content from the DataTable rather than a FieldName.
                        LabelConfig = new ContentModel { Pcid = 66336 },
                        FieldType = FieldTypeEnum.DataTable,
                        DataTable = new DataTableModel
                        {
                            DataSource = "ServicesData",
                            FooterDataSource = "ServicesTotalData",
                            FilterResolver = "FiscalPeriodFilter",
                            Resolver = "OpportunityServicesTable",
                            Headers = new DataTableHeaderModel[]
                            {
                                new DataTableHeaderModel
                                {
                                    // Widths fall on the six columns not marked PrimaryColumn =
                                    // false: billingRole 20, resource 20, startDate 15, the
                                    // planning-unit column 15, billingAmount 15 and margin 15,
                                    // totalling 100 percent. The resource header takes its label
                                    // from the SingularTitle of the Resource definition rather
                                    // than a Pcid. The planning-unit header calls
                                    // ProfileConfigurationHelper twice with
                                    // PlanningEntities.ServiceRole: once with three Pcids for the
                                    // label and once with "days", "fte" and "hours" for the Value,
                                    // the two sets passed in corresponding positions.
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.MdIcon,
                                    LabelConfig = new ContentModel { Pcid = 66338 },
                                    Value = "billingRole",
                                    Width = "20%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.MdIcon,
                                    LabelConfig = new ContentModel { Pcid = 66337 },
                                    MetadataField = "SrvBillingOffice",
                                    Value = "billingOffice",
                                    PrimaryColumn = false
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.MdIcon,
                                    LabelConfig = new DefinitionModel
                                    {
                                        TitleDefinitionType = "SingularTitle",
                                        Item = "Resource"
                                    },
                                    MetadataField = "Resource",
                                    Value = "resource",
                                    Width = "20%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.MdIcon,
                                    LabelConfig = new ContentModel { Pcid = 66340 },
                                    MetadataField = "SrvFunction",
                                    Value = "function",
                                    PrimaryColumn = false
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.MdIcon,
                                    LabelConfig = new ContentModel { Pcid = 66341 },
                                    MetadataField = "SrvFixedFee",
                                    Value = "fixedFee",
                                    PrimaryColumn = false
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Center,
                                    DataType = DataTableColumnDataTypeEnum.Boolean,
                                    LabelConfig = new ContentModel { Pcid = 66342 },
                                    MetadataField = "SrvCapital",
                                    Value = "capital",
                                    PrimaryColumn = false
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.Html,
                                    LabelConfig = new ContentModel { Pcid = 66343 },
                                    MetadataField = "SrvComments",
                                    Value = "comments",
                                    PrimaryColumn = false
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Date,
                                    LabelConfig = new ContentModel { Pcid = 66344 },
                                    Value = "startDate",
                                    Width = "15%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Date,
                                    LabelConfig = new ContentModel { Pcid = 66345 },
                                    Value = "endDate",
                                    PrimaryColumn = false
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = ProfileConfigurationHelper.GetPlanningUnitPcid(_executionContext, PlanningEntities.ServiceRole, 66353, 66354, 66347) },
                                    Value = ProfileConfigurationHelper.GetPlanningUnitField(_executionContext, PlanningEntities.ServiceRole, "days", "fte", "hours"),
                                    Width = "15%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Left,
                                    DataType = DataTableColumnDataTypeEnum.MdIcon,
                                    LabelConfig = new ContentModel { Pcid = 66346 },
                                    Value = "currency",
                                    PrimaryColumn = false
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = 66348 },
                                    Value = "billingRate",
                                    PrimaryColumn = false
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = 66349 },
                                    PrimaryColumn = false,
                                    Value = "costRate",
                                    RequiredFeatures = "VC"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = 66350 },
                                    MetadataField = "BillingAmount",
                                    Value = "billingAmount",
                                    Width = "15%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = 66351 },
                                    MetadataField = "CostAmount",
                                    Value = "costAmount",
                                    PrimaryColumn = false,
                                    RequiredFeatures = "VC"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    LabelConfig = new ContentModel { Pcid = 66352 },
                                    MetadataField = "Margin",
                                    Value = "margin",
                                    Width = "15%",
                                    RequiredFeatures = "VC"
                                }
                            },
                            Footers = new DataTableFooterModel[]
                            {
                                new DataTableFooterModel
                                {
                                    // The footers mirror all sixteen headers in order, with
                                    // matching Value, DataType, PrimaryColumn and
                                    // RequiredFeatures, and repeat MetadataField for the billing
                                    // office, resource, function, fixed fee, capital and comments
                                    // columns. The planning-unit footer repeats its header's
                                    // GetPlanningUnitField call with the same arguments. Changing
                                    // the arguments in one place but not the other would let the
                                    // footer name a different key from its column.
                                    DataType = DataTableColumnDataTypeEnum.MdIcon,
                                    Value = "billingRole"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.MdIcon,
                                    MetadataField = "SrvBillingOffice",
                                    Value = "billingOffice",
                                    PrimaryColumn = false
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.MdIcon,
                                    MetadataField = "Resource",
                                    Value = "resource"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.MdIcon,
                                    MetadataField = "SrvFunction",
                                    Value = "function",
                                    PrimaryColumn = false
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.MdIcon,
                                    MetadataField = "SrvFixedFee",
                                    Value = "fixedFee",
                                    PrimaryColumn = false
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Boolean,
                                    MetadataField = "SrvCapital",
                                    Value = "capital",
                                    PrimaryColumn = false
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Html,
                                    MetadataField = "SrvComments",
                                    Value = "comments",
                                    PrimaryColumn = false
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Date,
                                    Value = "startDate"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Date,
                                    Value = "endDate",
                                    PrimaryColumn = false
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    Value = ProfileConfigurationHelper.GetPlanningUnitField(_executionContext, PlanningEntities.ServiceRole, "days", "fte", "hours")
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.MdIcon,
                                    Value = "currency",
                                    PrimaryColumn = false
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    Value = "billingRate",
                                    PrimaryColumn = false
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    Value = "costRate",
                                    PrimaryColumn = false,
                                    RequiredFeatures = "VC"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    Value = "billingAmount"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    Value = "costAmount",
                                    PrimaryColumn = false,
                                    RequiredFeatures = "VC"
                                },
                                new DataTableFooterModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Numeric,
                                    Value = "margin",
                                    RequiredFeatures = "VC"
                                }
                            }
                        }
                    }
                }
            };
        }

        /// <summary>
        /// Builds the summary block: three rows of three items each, covering the opportunity's
        /// status, name, forecast, close dates, customer and probability, plus two label-only items
        /// with icons.
        /// </summary>
        private SummaryCardConfigModel _summaryCard()
        {
            // The summary model sets only Name and Rows. It has no Container, label, Minimized
            // flag or feature string, unlike the card builders above.
            return new SummaryCardConfigModel
            {
                Name = "Summary",
                Rows = new[]
                {
                    new SummaryCardRowModel
                    {
                        // The first row has a status text item with an icon, followed by two
                        // Link-type items that set neither FieldName nor MetadataField. Those two
                        // carry only an MdIcon image and a label Pcid (66277 and 66281).
                        Items = new[]
                        {
                            new SummaryCardItemModel
                            {
                                // The status item reads FieldName status as text under
                                // MetadataField Status. Its image is flagged as an MdIcon whose
                                // path comes from Icons.CircleOutline.
                                FieldName = "status",
                                FieldType = FieldTypeEnum.Text,
                                Image = new ImageInfoModel
                                {
                                    IsMdIcon = true,
                                    Path = Icons.CircleOutline
                                },
                                MetadataField = "Status"
                            },
                            new SummaryCardItemModel
                            {
                                FieldType = FieldTypeEnum.Link,
                                Image = new ImageInfoModel
                                {
                                    IsMdIcon = true,
                                    Path = Icons.ExpenseReportApprove
                                },
                                LabelConfig = new ContentModel { Pcid = 66277 }
                            },
                            new SummaryCardItemModel
                            {
                                FieldType = FieldTypeEnum.Link,
                                Image = new ImageInfoModel
                                {
                                    IsMdIcon = true,
                                    Path = Icons.CalendarRange
                                },
                                LabelConfig = new ContentModel { Pcid = 66281 }
                            }
                        }
                    },
                    new SummaryCardRowModel
                    {
                        Items = new[]
                        {
                            new SummaryCardItemModel
                            {
                                // The second row has the name, read through the dotted path
                                // opportunity.name, then the revenue forecast, then mockClose as a
                                // date-time. The forecast item is numeric with Precision 0, so it
                                // carries no decimal places; it takes its suffix from the record's
                                // currency.id field through PostFixFieldName and has a separate
                                // tooltip, Pcid 66279.
                                FieldName = "opportunity.name",
                                FieldType = FieldTypeEnum.Link,
                                MetadataField = "Name"
                            },
                            new SummaryCardItemModel
                            {
                                FieldName = "revenueForecast",
                                FieldType = FieldTypeEnum.Numeric,
                                LabelConfig = new ContentModel { Pcid = 66278 },
                                MetadataField = "Forecast",
                                PostFixFieldName = "currency.id",
                                Precision = 0,
                                TooltipConfig = new ContentModel { Pcid = 66279 }
                            },
                            new SummaryCardItemModel
                            {
                                FieldName = "mockClose",
                                FieldType = FieldTypeEnum.DateTime,
                                MetadataField = "MockClose"
                            }
                        }
                    },
                    new SummaryCardRowModel
                    {
                        Items = new[]
                        {
                            new SummaryCardItemModel
                            {
                                // The third row holds customer text, probability and initialClose.
                                // Probability is numeric with Precision 0, but unlike the forecast
                                // its suffix comes from a fixed label (PostFixLabelConfig, Pcid
                                // 72167) rather than a record field, and it has its own tooltip,
                                // Pcid 66286. initialClose is the only date item in the summary
                                // with its own label, Pcid 66284.
                                FieldName = "customer",
                                FieldType = FieldTypeEnum.Text,
                                MetadataField = "Customer"
                            },
                            new SummaryCardItemModel
                            {
                                FieldName = "probability",
                                FieldType = FieldTypeEnum.Numeric,
                                LabelConfig = new ContentModel { Pcid = 66280 },
                                MetadataField = "Probability",
                                PostFixLabelConfig = new ContentModel{ Pcid = 72167 },
                                Precision = 0,
                                TooltipConfig = new ContentModel { Pcid = 66286 }
                            },
                            new SummaryCardItemModel
                            {
                                FieldName = "initialClose",
                                FieldType = FieldTypeEnum.DateTime,
                                LabelConfig = new ContentModel { Pcid = 66284 },
                                MetadataField = "InitialClose"
                            }
                        }
                    }
                }
            };
        }
    }
}
