/*
 * Builds the configuration for a contracts list view as a tree of shell model objects. The
 * constructor stores a context-help path, and Get wraps the card that ContractsCard builds under a
 * top-level label, so each Get call returns a new object graph. The card holds header actions
 * (create, plus a more-actions menu that contains help), a data list bound to the Contracts data
 * source with nine columns, per-row cell actions, view-switching actions and status legends, and a
 * filter panel. Behavior such as favorites, view switching and filtering is named only through
 * resolver strings on the models; no code here carries it out.
 */
using Albezo.CommonServices.Shared.CommandObjects;
using Albezo.WebApi.Models.Shell;
using System;
using System.Collections.Generic;

namespace Albezo.CommonServices.ProfileConfiguration
{
    /// <summary>
    /// Implements IListViewConfiguration through Get. An instance keeps only the help path, so
    /// repeated Get calls on one instance each return independent model objects.
    /// </summary>
    public class ContractsConfiguration : IListViewConfiguration
    {
        /// <summary>
        /// Assigned once in the constructor and read by ContractsCard as the help link path. It is
        /// never null after construction, because the constructor rejects null.
        /// </summary>
        private readonly string _contextHelpPath;
        private const Container ParentContainer = Container.Main;

        /// <summary>
        /// Rebuilds the whole card on every call with no caching, so a caller can change the
        /// returned models without affecting later results. Being a method matters here: as a field
        /// initializer it would run before the constructor body assigned _contextHelpPath, and the
        /// help link would capture null.
        /// </summary>
        private ListViewCardConfigModel ContractsCard() =>
        new ListViewCardConfigModel()
        {
            Name = "Contracts",
            Container = Container.Main,
            LabelConfig = new ContentModel { Pcid = 48014 },
            RequiredFeatures = "VE",
            Actions = new ActionConfigModel[]
            {
                new ActionConfigModel
                {
                    // The create action opens the legacy engagement page with action=create in a
                    // new resizable window of 840 by 700. Its link carries its own
                    // RequiredFeatures value, separate from the one set on the card.
                    ActionType = ActionType.Dialog,
                    Icon = Icons.PencilPlus,
                    Id = "create-contract",
                    Link = new MenuItemModel
                    {
                        CloseNavDrawer = false,
                        EntityAbbreviation = "ENG",
                        Id = Guid.Parse("3e557b84-87bc-451c-a53c-f676bead8966"),
                        Key = "NEWCONTRACT",
                        Path = "/Core/Engagement/dcEngagement.aspx?action=create&ForceSection=1",
                        RenderTarget = Shared.NameValueLists.RenderTarget.Dialog,
                        LaunchInNewWindow = true,
                        Legacy = true,
                        Name = "",
                        Order = -1,
                        RequiredFeatures = "CE",
                        RequiresCognos = false,
                        Section = "",
                        WindowFeatures = new WindowFeatures {
                            Resizable = true,
                            Width = 840,
                            Height = 700
                        }
                    }
                },
                new ActionConfigModel
                {
                    ActionType = ActionType.Dialog,
                    Icon = Icons.VerticalDots,
                    Id = "more-actions",
                    Children = new ActionConfigModel[]
                    {
                        new ActionConfigModel
                        {
                            // Help is a child of the more-actions menu rather than a top-level
                            // action. Its path is the value passed to the constructor, opened
                            // fullscreen in a new window.
                            ActionType = ActionType.Dialog,
                            Id = "help",
                            LabelConfig = new ContentModel { Pcid = 48015 },
                            Link = new MenuItemModel
                            {
                                Id = Guid.Parse("e270999e-0db8-454b-856b-ace8a18b4450"),
                                Key = "HELP",
                                LaunchInNewWindow = true,
                                Name = "",
                                Order = -1,
                                CloseNavDrawer = false,
                                RenderTarget = Shared.NameValueLists.RenderTarget.Dialog,
                                Path = _contextHelpPath,
                                RequiresCognos = false,
                                Legacy = true,
                                Section = "",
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
                LabelConfig = new LiteralModel { Value = string.Empty },
                FieldType = FieldTypeEnum.List,
                DataList = new DataListModel
                {
                    AdditionalFields = new string[]
                    {
                        "contractAmount",
                        "contractCurrency"
                    },
                    DataSource = "Contracts",
                    EntityField = "contract",
                    Headers = new DataListHeaderModel[]
                    {
                        new DataListHeaderModel
                        {
                            // The first of nine columns is a 3% expander that holds the per-row
                            // actions: edit, add to favorite and remove from favorite. Only edit
                            // has a Link; the favorite actions carry just a Resolver name. The
                            // widths of all nine headers sum to 100%: 3 + 30 + six columns at 10 +
                            // 7. Keep that total in mind when adding or resizing a column.
                            Alignment = DataTableColumnAlignmentEnum.Center,
                            CellActionResolver = "PrepareCellActions",
                            CellActions = new ActionConfigModel[]
                            {
                                new ActionConfigModel
                                {
                                    // Edit renders as a modal in the same window, unlike create,
                                    // which is a dialog launched in a new window. The path is a
                                    // plain string literal, not an interpolated one, so {entityId}
                                    // reaches the consumer as literal text to be replaced there.
                                    // Adding a $ prefix would not compile, because no entityId is
                                    // in scope.
                                    ActionType = ActionType.Dialog,
                                    Id = "edit-contract",
                                    LabelConfig = new ContentModel { Pcid = 92119 },
                                    Resolver = "EditEntity",
                                    Link = new MenuItemModel
                                    {
                                        CloseNavDrawer = false,
                                        EntityAbbreviation = "ENG",
                                        Id = Guid.Parse("64258aa5-945b-4df4-9958-4893c52dfa4b"),
                                        Key = "EDITCONTRACT",
                                        LaunchInNewWindow = false,
                                        Legacy = true,
                                        Name = "",
                                        Order = -1,
                                        Path = "/Core/Engagement/dcEngagement.aspx?out=ENG&refresh=1&action=edit&sEngagementId={entityId}",
                                        RenderTarget = Shared.NameValueLists.RenderTarget.Modal,
                                        RequiresCognos = false,
                                        RequiredFeatures = "ME",
                                        Section = "",
                                        WindowFeatures = new WindowFeatures()
                                        {
                                            Resizable = true,
                                            Width = 840,
                                            Height = 700
                                        }
                                    }
                                },
                                new ActionConfigModel
                                {
                                    ActionType = ActionType.Dialog,
                                    Id = "addToFavorite",
                                    LabelConfig = new ContentModel { Pcid = 48016 },
                                    Resolver = "AddToFavorite"
                                },
                                new ActionConfigModel
                                {
                                    ActionType = ActionType.Dialog,
                                    Id = "removeFromFavorite",
                                    LabelConfig = new ContentModel { Pcid = 48017 },
                                    Resolver = "RemoveFromFavorite"
                                }
                            },
                            DataType = DataTableColumnDataTypeEnum.Expander,
                            Width = "3%",
                        },
                        new DataListHeaderModel
                        {
                            Actions = new ActionConfigModel[]
                            {
                                new ActionConfigModel
                                {
                                    // These are the view switchers on the name column. Each Id
                                    // equals its viewtype argument, since both are lowercased from
                                    // the same literal; for example, "Favorite" becomes "favorite"
                                    // in both places. Only Recent carries defaultview "1", which
                                    // sets it apart from All and Favorite.
                                    ActionType = ActionType.Dialog,
                                    Args = new Dictionary<string, string>
                                    {
                                        { "viewtype", "All".ToLower() }
                                    },
                                    Id = "All".ToLower(),
                                    LabelConfig = new ContentModel { Pcid = 48036 },
                                    Resolver = "AllContracts"
                                },
                                new ActionConfigModel
                                {
                                    ActionType = ActionType.Dialog,
                                    Args = new Dictionary<string, string>
                                    {
                                        { "viewtype", "Favorite".ToLower() }
                                    },
                                    Id = "Favorite".ToLower(),
                                    LabelConfig = new ContentModel { Pcid = 48022 },
                                    Resolver = "FavoriteContracts"
                                },
                                new ActionConfigModel
                                {
                                    ActionType = ActionType.Dialog,
                                    Args = new Dictionary<string, string>
                                    {
                                        { "defaultview", "1" },
                                        { "viewtype", "Recent".ToLower() }
                                    },
                                    Id = "Recent".ToLower(),
                                    LabelConfig = new ContentModel { Pcid = 48023 },
                                    Resolver = "RecentContracts"
                                }
                            },
                            Alignment = DataTableColumnAlignmentEnum.Left,
                            ColorField = "mockStatusColor",
                            ColorOutlineField = "mockStatusColorOutline",
                            DataType = DataTableColumnDataTypeEnum.Chip,
                            LabelConfig = new ContentModel { Pcid = 92050 },
                            Legends = new LegendModel[]
                            {
                                new LegendModel
                                {
                                    // These are seven status legends for the chip column, whose
                                    // per-row colors come from the fields named by ColorField and
                                    // ColorOutlineField. booked and workInProgress share one color
                                    // value and differ only by icon, outlined versus filled
                                    // circle. Changing the color of one of them alone would remove
                                    // that shared value.
                                    Color = "#9868b6",
                                    Icon = Icons.Circle,
                                    Id = "prospect",
                                    LabelConfig = new ContentModel { Pcid = 48029 }
                                },
                                new LegendModel
                                {
                                    Color = "#86b9f0",
                                    Icon = Icons.Circle,
                                    Id = "probable",
                                    LabelConfig = new ContentModel { Pcid = 48030 }
                                },
                                new LegendModel
                                {
                                    Color = "#108d7f",
                                    Icon = Icons.CircleOutline,
                                    Id = "booked",
                                    LabelConfig = new ContentModel { Pcid = 48031 }
                                },
                                new LegendModel
                                {
                                    Color = "#108d7f",
                                    Icon = Icons.Circle,
                                    Id = "workInProgress",
                                    LabelConfig = new ContentModel { Pcid = 48032 }
                                },
                                new LegendModel
                                {
                                    Color = "#707070",
                                    Icon = Icons.Circle,
                                    Id = "inactive",
                                    LabelConfig = new ContentModel { Pcid = 48033 }
                                },
                                new LegendModel
                                {
                                    Color = "#6a82d0",
                                    Icon = Icons.Circle,
                                    Id = "completed",
                                    LabelConfig = new ContentModel { Pcid = 48034 }
                                },
                                new LegendModel
                                {
                                    Color = "#374561",
                                    Icon = Icons.Circle,
                                    Id = "closed",
                                    LabelConfig = new ContentModel { Pcid = 48035 }
                                }
                            },
                            Value = "mockContractName",
                            Width = "30%",
                        },
                        new DataListHeaderModel
                        {
                            Alignment = DataTableColumnAlignmentEnum.Left,
                            DataType = DataTableColumnDataTypeEnum.Text,
                            FilterField = "status",
                            FilterResolver = "ContractStatus",
                            LabelConfig = new ContentModel { Pcid = 48037 },
                            Value = "status",
                            Width = "10%",

                        },
                        new DataListHeaderModel
                        {
                            Alignment = DataTableColumnAlignmentEnum.Left,
                            DataType = DataTableColumnDataTypeEnum.Text,
                            FilterField = "lineOfBusiness",
                            FilterResolver = "LineOfBusiness",
                            LabelConfig = new LiteralModel(){ Value = GetDescriptionCommand.GetCaptionDescription("Customer", "LineOfBusiness").Description },
                            Value = "lineOfBusiness",
                            Width = "10%",
                        },
                        new DataListHeaderModel
                        {
                            Alignment = DataTableColumnAlignmentEnum.Left,
                            DataType = DataTableColumnDataTypeEnum.Text,
                            LabelConfig = new DefinitionModel
                            {
                                TitleDefinitionType = "SingularTitle",
                                Item = "CUSTOMER"
                            },
                            Value = "customer",
                            Width = "10%",
                        },
                        new DataListHeaderModel
                        {
                            Alignment = DataTableColumnAlignmentEnum.Left,
                            DataType = DataTableColumnDataTypeEnum.Text,
                            LabelConfig = new ContentModel { Pcid = 48039 },
                            Value = "mainContact",
                            Width = "10%",
                        },
                        new DataListHeaderModel
                        {
                            Alignment = DataTableColumnAlignmentEnum.Left,
                            DataType = DataTableColumnDataTypeEnum.Text,
                            LabelConfig = new FormatModel
                            {
                                Pcid = 48040,
                                Substitutions = new LabelModel[]
                                {
                                    new DefinitionModel
                                    {
                                        // The manager label is a FormatModel. Pcid 48040 supplies
                                        // the text, and this DefinitionModel fills its
                                        // substitution with the singular Engagement title. The
                                        // filter item for contractManager repeats the same
                                        // structure, so edits to one should be matched in the
                                        // other. The line-of-business label above it is different:
                                        // it is computed by calling
                                        // GetDescriptionCommand.GetCaptionDescription each time
                                        // the card is built.
                                        TitleDefinitionType = "SingularTitle",
                                        Item = "Engagement"
                                    }
                                }
                            },
                            Value = "contractManager",
                            Width = "10%",
                        },
                        new DataListHeaderModel
                        {
                            Alignment = DataTableColumnAlignmentEnum.Right,
                            DataType = DataTableColumnDataTypeEnum.Currency,
                            LabelConfig = new ContentModel { Pcid = 48041 },
                            Value = "mockContractAmount",
                            Width = "10%",
                        },
                        new DataListHeaderModel
                        {
                            Alignment = DataTableColumnAlignmentEnum.Right,
                            DataType = DataTableColumnDataTypeEnum.Date,
                            LabelConfig = new ContentModel { Pcid = 48042 },
                            Value = "updatedOn",
                            Width = "7%",
                        }
                    }
                }
            },
            Filter = new ListViewCardFilterConfigModel
            {
                Items = new ListViewCardFilterItemConfigModel[]
                {
                    new ListViewCardFilterItemConfigModel
                    {
                        // The filter panel covers contract, customer, mainContact and
                        // contractManager. Status and lineOfBusiness are not here; those columns
                        // are filterable through their own FilterField and FilterResolver instead.
                        // The contract field matches the data list's EntityField. Its label is the
                        // singular Engagement title rather than the name column's label.
                        Field = "contract",
                        LabelConfig = new DefinitionModel
                        {
                            TitleDefinitionType = "SingularTitle",
                            Item = "Engagement"
                        }
                    },
                    new ListViewCardFilterItemConfigModel
                    {
                        Field = "customer",
                        LabelConfig = new DefinitionModel
                        {
                            TitleDefinitionType = "SingularTitle",
                            Item = "Customer"
                        }
                    },
                    new ListViewCardFilterItemConfigModel
                    {
                        Field = "mainContact",
                        LabelConfig = new ContentModel { Pcid = 48039 }
                    },
                    new ListViewCardFilterItemConfigModel
                    {
                        Field = "contractManager",
                        LabelConfig = new FormatModel
                        {
                            Pcid = 48040,
                            Substitutions = new LabelModel[]
                            {
                                new DefinitionModel
                                {
                                    // This is a separate instance with the same values as the
                                    // manager column's substitution. The two are built
                                    // independently, so editing one does not change the other.
                                    TitleDefinitionType = "SingularTitle",
                                    Item = "Engagement"
                                }
                            }
                        }
                    }
                }
            }
        };

        /// <summary>
        /// Takes the help path, which is the only state the instance keeps. ContractsCard and Get
        /// depend on it being set before they run.
        /// </summary>
        public ContractsConfiguration(string contextHelpPath)
        {
            // Throws ArgumentNullException for a null path, so the failure surfaces at
            // construction rather than later inside Get, where the help link would otherwise get a
            // null Path.
            _contextHelpPath = contextHelpPath ?? throw new ArgumentNullException(nameof(contextHelpPath));
        }

        /// <summary>
        /// Pairs a top-level label with a freshly built card. Each call allocates the full model
        /// tree again and repeats the caption lookup for the line-of-business column.
        /// </summary>
        public ListViewConfigurationModel Get() => new ListViewConfigurationModel()
        {
            LabelConfig = new ContentModel()
            {
                Pcid = 48013
            },
            Card = ContractsCard()
        };
    }
}
