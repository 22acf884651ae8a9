/*
 * Builds the fixed list view configuration for the invoices container as one in-memory object
 * graph: a single card with a create button, a more-actions menu holding help, a data list of
 * eight columns and three filter items. Get wraps the card returned by InvoicesCard in a
 * ListViewConfigurationModel with its own label. The only outside input is the help path passed to
 * the constructor, which becomes the help link's Path. Labels are given as Pcid content
 * references, format models with substitutions, definition references or literals. Resolvers, data
 * sources and field names are plain strings that this class only stores and never checks.
 */
using System;
using System.Collections.Generic;
using Albezo.WebApi.Models.Shell;

namespace Albezo.CommonServices.ProfileConfiguration 
{  
    /// <summary>
    /// Holds no state except the help path, so a new instance built with the same path always
    /// produces an equal configuration, and nothing has to be called before Get.
    /// </summary>
    public class InvoicesConfiguration : IListViewConfiguration 
    {
        /// <summary>
        /// Set once in the constructor and never null afterwards; it is read only when the help
        /// action's link is built.
        /// </summary>
        private readonly string _contextHelpPath;

        #region constants

        /// <summary>
        /// Container must be an enum or primitive type for this to compile as a const; the card's
        /// Container property is set from it so the card is tagged with the same container that
        /// selects this class in the provider's switch.
        /// </summary>
        private const Container ParentContainer = Albezo.WebApi.Models.Shell.Container.Invoices;

        #endregion

        #region ctor

        /// <summary>
        /// Accepts any non-null string, including an empty one; the provider always passes an
        /// interpolated string, so the null branch is reached only by other callers.
        /// </summary>
        public InvoicesConfiguration(string contextHelpPath)
        {
            // Failing here rather than in InvoicesCard means a null path is reported when the
            // object is created, not later when Get builds the help link.
            _contextHelpPath = contextHelpPath ?? throw new ArgumentNullException(nameof(contextHelpPath));
        }

        #endregion

        #region private methods

        /// <summary>
        /// Creates a brand-new graph on every call and contains no branches, so its output depends
        /// only on _contextHelpPath and each Get caller receives its own instance that it can
        /// change without affecting others.
        /// </summary>
        private ListViewCardConfigModel InvoicesCard()
        {
            // The card's RequiredFeatures holds "VI;VCN" while the create link asks for "CI" and
            // the edit link for "MI"; these codes are stored exactly as written and this class
            // does not split or compare them.
            return new ListViewCardConfigModel
            {
                Name = "Invoices",
                Container = ParentContainer,
                LabelConfig = new ContentModel { Pcid = 48014/*Invoices*/},
                RequiredFeatures = "VI;VCN",
                Actions = new ActionConfigModel[]
                {
                    new ActionConfigModel
                    {
                        // The create action opens dcInvoice.aspx with action=0 and ForceSection=1
                        // in a new browser window (LaunchInNewWindow true together with the
                        // NewBrowserWindow render target) sized 840 by 700 and resizable. Order -1
                        // and an empty Name and Section are shared with the other links in this
                        // card.
                        ActionType = ActionType.Button,
                        Icon = Icons.PencilPlus,
                        Id = "create-invoice",
                        Link = new MenuItemModel
                        {
                            CloseNavDrawer = false,
                            Id = new Guid("672c2c16-2c2f-4181-9a46-5ce7e0888954"),
                            EntityAbbreviation = "INV",
                            Key = "NEWINVOICE",
                            LaunchInNewWindow = true,
                            Legacy = true,
                            Name = string.Empty,
                            Order = -1,
                            Path = "/Finance/Invoice/dcInvoice.aspx?action=0&ForceSection=1",
                            RenderTarget = Albezo.CommonServices.Shared.NameValueLists.RenderTarget.NewBrowserWindow,
                            RequiresCognos = false,
                            RequiredFeatures = "CI",
                            Section = string.Empty,
                            WindowFeatures = new WindowFeatures
                            {

                                Resizable = true,
                                Width = 840,
                                Height = 700,
                            }
                        }
                    },
                    new ActionConfigModel
                    {
                        ActionType = ActionType.Button,
                        Icon = Icons.VerticalDots,
                        Id = "more-actions",
                        Children = new []
                        {
                            new ActionConfigModel
                            {
                                // Help is the only child of the more-actions button, so it appears
                                // inside that menu rather than as a button of its own. Its Path is
                                // the constructor's help path, for example
                                // "/help/Desktop/{profile}/{language}/Albezo_Help.htm" with an
                                // optional #cshid fragment, and it opens full screen in a new
                                // window.
                                ActionType = ActionType.Button,
                                Id = "help",
                                LabelConfig = new ContentModel{ Pcid = 48015/*Help*/},
                                Link = new MenuItemModel
                                {
                                    Id = new Guid("91ddc7da-84bc-4d35-bc9e-22994ebcf056"),
                                    Key = "HELP",
                                    LaunchInNewWindow = true,
                                    Name = string.Empty,
                                    Order = -1,
                                    CloseNavDrawer = false,
                                    RenderTarget = Albezo.CommonServices.Shared.NameValueLists.RenderTarget.NewBrowserWindow,
                                    Path = _contextHelpPath,
                                    RequiresCognos = false,
                                    Legacy = true,
                                    Section = string.Empty,
                                    WindowFeatures = new WindowFeatures
                                    {
                                        Fullscreen = true
                                    }
                                }
                            }
                        }
                    }
                },
                Field = new ListViewCardFieldConfigModel
                {
                    LabelConfig = new LiteralModel
                    {
                        Value = string.Empty
                    },
                    FieldType = FieldTypeEnum.DataList,
                    DataList = new DataListModel
                    {
                        AdditionalFields = new [] { "creditNote", "currency", "invoice", "totalAmount"},
                        DataSource = "Invoices",
                        EntityField = "mockInvoice",
                        Headers = new []
                        {
                            new DataListHeaderModel
                            {
                                // First column: a 3% wide, centred Menu column whose three cell
                                // actions (edit, add to favourite, remove from favourite) are
                                // passed through the resolver named "PrepareCellActions". The two
                                // favourite actions carry only a Resolver and no Link, while edit
                                // carries both.
                                Alignment = DataTableColumnAlignmentEnum.Center,
                                CellActionResolver = "PrepareCellActions",
                                CellActions = new[]
                                {
                                    new ActionConfigModel
                                    {
                                        // The edit Path holds two targets joined by '|': the first
                                        // opens dcInvoice.aspx with InvoiceId={entityId}, and the
                                        // second opens dcCreditNote.aspx with
                                        // CreditNoteId={entityId}. This class replaces neither the
                                        // token nor picks a target. Unlike create, edit uses
                                        // LaunchInNewWindow false with the MediumWindow render
                                        // target, but it keeps the same 840 by 700 size.
                                        ActionType = ActionType.Button,
                                        Id = "edit-invoice",
                                        LabelConfig = new ContentModel { Pcid = 64266/*Edit*/},
                                        Resolver = "EditEntity",
                                        Link = new MenuItemModel
                                        {
                                            CloseNavDrawer = false,
                                            EntityAbbreviation = "INV",
                                            Id = new Guid("e31fbf52-69ea-4944-9359-e1c46f541290"),
                                            Key = "EDITINVOICE",
                                            LaunchInNewWindow = false,
                                            Legacy = true,
                                            Name = string.Empty,
                                            Order = -1,
                                            Path = "/Finance/Invoice/dcInvoice.aspx?action=0&intLoc=0&InvoiceId={entityId}&ForceSection=1|/Finance/CreditNote/dcCreditNote.aspx?action=edit&CreditNoteId={entityId}",
                                            RenderTarget = Albezo.CommonServices.Shared.NameValueLists.RenderTarget.MediumWindow,
                                            RequiresCognos = false,
                                            RequiredFeatures = "MI",
                                            Section = string.Empty,
                                            WindowFeatures = new WindowFeatures
                                            {
                                                Resizable = true,
                                                Width = 840,
                                                Height = 700,
                                            }
                                        }
                                    },
                                    new ActionConfigModel
                                    {
                                        ActionType = ActionType.Button,
                                        Id = "addToFavorite",
                                        LabelConfig = new ContentModel { Pcid = 48016/*Add To Favorite*/},
                                        Resolver = "AddToFavorite",
                                    },
                                    new ActionConfigModel
                                    {
                                        ActionType = ActionType.Button,
                                        Id = "removeFromFavorite",
                                        LabelConfig = new ContentModel { Pcid = 48017/*Remove From Favorite*/},
                                        Resolver = "RemoveFromFavorite",
                                    }
                                },
                                DataType = DataTableColumnDataTypeEnum.Menu,
                                Width = "3%",
                            },
                            new DataListHeaderModel
                            {
                                Actions = new []
                                {
                                    new ActionConfigModel
                                    {
                                        // The three view switches on the status column each have
                                        // an Id equal to their viewtype argument, for example
                                        // "Favorite".ToLower() gives "favorite" for both. Recent
                                        // is the only one that also carries defaultview "1", and
                                        // each switch names its own resolver: AllInvoices,
                                        // FavoriteInvoices or RecentInvoices.
                                        ActionType = ActionType.Button,
                                        Args = new Dictionary<string, string>
                                        {
                                            { "viewtype", "All".ToLower() }
                                        },
                                        Id = "All".ToLower(),
                                        LabelConfig = new FormatModel
                                        {
                                            Pcid = 66577,
                                            Substitutions = new LabelModel[]
                                            {
                                                new DefinitionModel
                                                {
                                                    // This is the only plural title in the card: format
                                                    // 66577 receives the plural title of the Invoice
                                                    // definition, whereas the column and filter labels
                                                    // below all use SingularTitle.
                                                    TitleDefinitionType = "PluralTitle",
                                                    Item = "Invoice"
                                                }
                                            }
                                        },
                                        Resolver = "AllInvoices",
                                    },
                                    new ActionConfigModel
                                    {
                                        ActionType = ActionType.Button,
                                        Args = new Dictionary<string, string>
                                        {
                                            { "viewtype", "Favorite".ToLower() },
                                        },
                                        Id = "Favorite".ToLower(),
                                        LabelConfig = new ContentModel { Pcid = 48022/*Favorite*/},
                                        Resolver = "FavoriteInvoices",
                                    },
                                    new ActionConfigModel
                                    {
                                        ActionType = ActionType.Button,
                                        Args = new Dictionary<string, string>
                                        {
                                            { "defaultview", "1" },
                                            { "viewtype", "Recent".ToLower() }
                                        },
                                        Id = "Recent".ToLower(),
                                        LabelConfig = new ContentModel { Pcid = 48023/*Recent*/},
                                        Resolver = "RecentInvoices",
                                    },
                                },
                                Alignment = DataTableColumnAlignmentEnum.Left,
                                ColorField = "mockStatusColor",
                                ColorOutlineField = "mockStatusColorOutline",
                                DataType = DataTableColumnDataTypeEnum.Color,
                                LabelConfig = new ContentModel { Pcid = 92050/*Invoice Status*/},
                                Legends = new LegendModel[]
                                {
                                    new LegendModel
                                    {
                                        // There are nine legend entries, with colours paired by
                                        // status stage. Draft and committed share one colour,
                                        // pendingApproval and approved share another, and
                                        // partiallyPaid and paid share a third. In each pair the
                                        // earlier status uses CircleOutline and the later uses
                                        // Circle. Archived, sent and credited each have a colour
                                        // of their own with a filled circle. The column reads its
                                        // colours from mockStatusColor and mockStatusColorOutline
                                        // and shows mockInvoice.name, a path beneath the
                                        // EntityField "mockInvoice".
                                        Color = "#6a82d0",
                                        Icon = Icons.CircleOutline,
                                        Id = "draft",
                                        LabelConfig = new ContentModel { Pcid = 66586/*Draft*/},
                                    },
                                    new LegendModel
                                    {
                                        Color = "#6a82d0",
                                        Icon = Icons.Circle,
                                        Id = "committed",
                                        LabelConfig = new ContentModel { Pcid = 66584/*Committed*/},
                                    },
                                    new LegendModel
                                    {
                                        Color = "#108d7f",
                                        Icon = Icons.CircleOutline,
                                        Id = "pendingApproval",
                                        LabelConfig = new ContentModel { Pcid = 66589/*Pending Approval*/},
                                    },
                                    new LegendModel
                                    {
                                        Color = "#108d7f",
                                        Icon = Icons.Circle,
                                        Id = "approved",
                                        LabelConfig = new ContentModel { Pcid = 66582/*Approved*/},
                                    },
                                    new LegendModel
                                    {
                                        Color = "#374561",
                                        Icon = Icons.CircleOutline,
                                        Id = "partiallyPaid",
                                        LabelConfig = new ContentModel { Pcid = 66588/*Partially Paid*/},
                                    },
                                    new LegendModel
                                    {
                                        Color = "#374561",
                                        Icon = Icons.Circle,
                                        Id = "paid",
                                        LabelConfig = new ContentModel { Pcid = 66587/*Paid*/},
                                    },
                                    new LegendModel
                                    {
                                        Color = "#707070",
                                        Icon = Icons.Circle,
                                        Id = "archived",
                                        LabelConfig = new ContentModel { Pcid = 66583/*Archived*/},
                                    },
                                    new LegendModel
                                    {
                                        Color = "#86b9f0",
                                        Icon = Icons.Circle,
                                        Id = "sent",
                                        LabelConfig = new ContentModel { Pcid = 66591/*Sent*/},
                                    },
                                    new LegendModel
                                    {
                                        Color = "#9868b6",
                                        Icon = Icons.Circle,
                                        Id = "credited",
                                        LabelConfig = new ContentModel { Pcid = 66585/*Credited*/},
                                    }
                                },
                                Value = "mockInvoice.name",
                                Width = "25%",
                            },
                            new DataListHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Left,
                                DataType = DataTableColumnDataTypeEnum.Filter,
                                FilterField = "status",
                                FilterResolver = "InvoiceStatus",
                                LabelConfig = new ContentModel { Pcid = 66578/*Status*/},
                                Value = "status",
                                Width = "12%",
                            },
                            new DataListHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Left,
                                DataType = DataTableColumnDataTypeEnum.Filter,
                                FilterField = "billingOffice",
                                FilterResolver = "InvoiceBillingOffice",
                                LabelConfig = new ContentModel { Pcid = 66579/*Billing Office*/},
                                Value = "billingOffice",
                                Width = "12%",
                            },
                            new DataListHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Left,
                                DataType = DataTableColumnDataTypeEnum.Filter,
                                LabelConfig = new DefinitionModel
                                {
                                    TitleDefinitionType = "SingularTitle",
                                    Item = "Customer"
                                },
                                Value = "customer",
                                Width = "12%",
                            },
                            new DataListHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Left,
                                DataType = DataTableColumnDataTypeEnum.Filter,
                                LabelConfig = new DefinitionModel
                                {
                                    TitleDefinitionType = "SingularTitle",
                                    Item = "Engagement"
                                },
                                Value = "contract",
                                Width = "12%",
                            },
                            new DataListHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Right,
                                DataType = DataTableColumnDataTypeEnum.Currency,
                                LabelConfig = new ContentModel { Pcid = 66580/*Amount*/},
                                Value = "mockInvoiceAmount",
                                Width = "12%",
                            },
                            new DataListHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Right,
                                DataType = DataTableColumnDataTypeEnum.Date,
                                LabelConfig = new FormatModel
                                {
                                    Pcid = 66610,
                                    Substitutions = new LabelModel[]
                                    {
                                        new DefinitionModel
                                        {
                                            // The date column label is format 66610 with the
                                            // singular Invoice title substituted and shows
                                            // entityDate. Its 12% completes the width total: 3%
                                            // for the menu, 25% for the status colour column and
                                            // six 12% columns add up to 100%.
                                            TitleDefinitionType = "SingularTitle",
                                            Item = "Invoice"
                                        }
                                    }
                                },
                                Value = "entityDate",
                                Width = "12%",
                            }
                        }
                    }
                },
                Filter = new ListViewCardFilterConfigModel
                {
                    Items = new []
                    {
                        new ListViewCardFilterItemConfigModel
                        {
                            // The three filter items match data fields: "invoice" is one of the
                            // DataList AdditionalFields, while "customer" and "contract" are the
                            // Values of the Customer and Engagement columns. The contract field is
                            // labelled with the Engagement definition both here and in its column.
                            Field = "invoice",
                            LabelConfig = new DefinitionModel
                            {
                                TitleDefinitionType = "SingularTitle",
                                Item = "Invoice"
                            },
                        },
                        new ListViewCardFilterItemConfigModel
                        {
                            Field = "customer",
                            LabelConfig = new DefinitionModel
                            {
                                TitleDefinitionType = "SingularTitle",
                                Item = "Customer"
                            },
                        },
                        new ListViewCardFilterItemConfigModel
                        {
                            Field = "contract",
                            LabelConfig = new DefinitionModel
                            {
                                TitleDefinitionType = "SingularTitle",
                                Item = "Engagement"
                            },
                        }
                    }
                }
            };
        }

        #endregion

        /// <summary>
        /// Each call rebuilds the whole card through InvoicesCard, so results are never cached or
        /// shared between calls.
        /// </summary>
        public ListViewConfigurationModel Get()
        {
            // The outer model's label uses Pcid 48013, while the card inside it uses 48014; both
            // are set independently, so changing one leaves the other as it is.
            return new ListViewConfigurationModel
            {
                LabelConfig = new ContentModel
                {
                    Pcid = 48013/*Invoices*/
                },
                Card = InvoicesCard(),
            };
        }
    }
}
