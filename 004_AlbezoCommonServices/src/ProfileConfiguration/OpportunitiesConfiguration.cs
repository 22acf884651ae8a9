/*
 * Builds a fixed configuration for an opportunities list view. The configuration is a single card
 * in the left navigation container with header actions, a data list of columns, per-row cell
 * actions, view switches, a legend and filter fields. The constructor takes the help link path and
 * must receive a non-null value. Get then wraps the card built by OpportunitiesCard in a top-level
 * model with its own label. Every call to Get builds the whole object graph again with fresh `new`
 * expressions, so no model instance is shared between calls; only the help path is shared state.
 */
using System;
using System.Collections.Generic;
using Albezo.CommonServices.Shared.NameValueLists;
using Albezo.WebApi.Models.Shell;

namespace Albezo.CommonServices.ProfileConfiguration
{
    /// <summary>
    /// Implements IListViewConfiguration, with Get as its public entry point. An instance keeps
    /// only the help path, which is fixed at construction, so one instance can serve any number of
    /// Get calls.
    /// </summary>
    public class OpportunitiesConfiguration: IListViewConfiguration
    {
        /// <summary>
        /// Holds the help link target. It is assigned only in the constructor and is guaranteed
        /// non-null there. OpportunitiesCard reads it as the Path of the "help" child action, so
        /// each instance can point help at a different location.
        /// </summary>
        private readonly string _contextHelpPath;
        /// <summary>
        /// Compile-time constant holding the same Container value that OpportunitiesCard writes
        /// directly into the card's Container property.
        /// </summary>
        private const Container ParentContainer= Container.LeftNavContainer;

        /// <summary>
        /// Is an instance method rather than static only because the help action reads
        /// _contextHelpPath. It returns a brand-new card each time with three parts: Actions for
        /// the card header, Field holding the data list definition, and Filter listing the
        /// searchable fields.
        /// </summary>
        private ListViewCardConfigModel OpportunitiesCard()
        {
            // Labels throughout are given by ContentModel Pcid numbers or, for the customer column
            // and filter, by a DefinitionModel. The card carries RequiredFeatures "VO", while
            // individual links carry their own separate RequiredFeatures strings ("COP" for
            // create, "MOP" for edit), so each is set independently of the card's value. The data
            // list also asks for AdditionalFields currency, probability and revenueForecast, which
            // no column uses as its Value.
            return new ListViewCardConfigModel()
            {
                Name = "Opportunities",
                Container = Container.LeftNavContainer,
                LabelConfig = new ContentModel() { Pcid = 48014 },
                RequiredFeatures = "VO",
                Actions = new ActionConfigModel[]
                {
                    new ActionConfigModel
                    {
                        // The first header action opens the legacy dcOpportunity.aspx page with
                        // action=1&ForceSection=1 in a new window. That window is resizable at 840
                        // by 700 and the action targets the Center render area. Unlike the edit
                        // link further down, this link does not contain the {entityId} token
                        // because it is not tied to a row.
                        ActionType = ActionType.Navigate,
                        Icon = Icons.PencilPlus,
                        Id = "create-opportunity",
                        Link = new MenuItemModel
                        {
                            CloseNavDrawer = false,
                            EntityAbbreviation = "OPP",
                            Id = new Guid("148f1ae4-7642-41f2-ad20-d1b86426720a"),
                            Key = "NEWOPPORTUNITY",
                            LaunchInNewWindow = true,
                            Legacy = true,
                            Name = "",
                            Order = -1,
                            Path = "/Core/opportunity/dcOpportunity.aspx?action=1&ForceSection=1",
                            RenderTarget = RenderTarget.Center,
                            RequiresCognos = false,
                            RequiredFeatures = "COP",
                            Section = "",
                            WindowFeatures = new WindowFeatures
                            {
                                Resizable = true,
                                Width = 840,
                                Height = 700
                            }
                        }
                    },
                    new ActionConfigModel()
                    {
                        ActionType = ActionType.Navigate,
                        Icon = Icons.VerticalDots,
                        Id = "more-actions",
                        Children = new []
                        {
                            new ActionConfigModel
                            {
                                // This action is the only child of "more-actions", which has no
                                // Link of its own and acts purely as a container for its Children.
                                // Its Path comes from _contextHelpPath, so it reflects whatever
                                // the constructor received. It opens with WindowFeatures
                                // Fullscreen set, in contrast to the sized windows used by the
                                // create and edit links.
                                ActionType = ActionType.Navigate,
                                Id = "help",
                                LabelConfig = new ContentModel { Pcid = 48015 },
                                Link = new MenuItemModel
                                {
                                    Id = new Guid("57d37da0-aad0-409b-9e8d-9614cce1cb13"),
                                    Key = "HELP",
                                    LaunchInNewWindow = true,
                                    Name = "",
                                    Order = -1,
                                    CloseNavDrawer=false,
                                    RenderTarget = RenderTarget.Center,
                                    Path = _contextHelpPath,
                                    RequiresCognos = false,
                                    Legacy = true,
                                    Section = "",
                                    WindowFeatures = new WindowFeatures{Fullscreen = true}
                                }
                            }
                        }
                    }
                },
                Field = new ListViewCardFieldConfigModel()
                {
                    LabelConfig = new LiteralModel { Value = string.Empty },
                    FieldType = FieldTypeEnum.DataList,
                    DataList = new DataListModel
                    {
                        AdditionalFields = new[] { "currency", "probability", "revenueForecast" },
                        DataSource = "Opportunities",
                        EntityField = "opportunity",
                        Headers = new DataListHeaderModel[]
                        {
                            new DataListHeaderModel
                            {
                                // The first column is a narrow, centred column that holds the
                                // row's cell actions (edit, add to favourite, remove from
                                // favourite). Those actions are passed through the resolver named
                                // "PrepareCellActions". The column widths add up exactly: 3% here
                                // + 30% name + six columns at 10% + 7% updatedOn = 100%. If you
                                // add, remove or resize a column, adjust the others to keep that
                                // total.
                                Alignment = DataTableColumnAlignmentEnum.Center,
                                CellActionResolver = "PrepareCellActions",
                                CellActions= new ActionConfigModel[]{
                                    new ActionConfigModel()
                                    {
                                        // The edit link differs from the create link in three
                                        // ways: it stays in the same window (LaunchInNewWindow
                                        // false), it renders in the Right area, and it needs
                                        // "MOP". Its path keeps the literal {entityId} token as
                                        // the OppId value; this class never fills that token in.
                                        // The two favourite actions that follow have no Link at
                                        // all, only LabelConfig and a Resolver name.
                                        ActionType = ActionType.Navigate,
                                        Id = "edit-opportunity",
                                        LabelConfig = new ContentModel(){Pcid = 64266},
                                        Resolver = "EditEntity",
                                        Link = new MenuItemModel()
                                        {
                                            CloseNavDrawer = false,
                                            EntityAbbreviation = "OPP",
                                            Id = new Guid("df76b28f-59e0-4090-938a-c419d26a109d"),
                                            Key = "EDITOPPORTUNITY",
                                            LaunchInNewWindow = false,
                                            Legacy = true,
                                            Name = "",
                                            Order = -1,
                                            Path = "/Core/opportunity/dcOpportunity.aspx?out=OPP&refreshprofile=1&action=2&OppId={entityId}",
                                            RenderTarget = RenderTarget.Right,
                                            RequiresCognos = false,
                                            RequiredFeatures = "MOP",
                                            Section = "",
                                            WindowFeatures = new WindowFeatures()
                                            {
                                                Resizable = true,
                                                Width = 840,
                                                Height = 700
                                            }
                                        }
                                    },
                                    new ActionConfigModel()
                                    {
                                        ActionType = ActionType.Navigate,
                                        Id = "addToFavorite",
                                        LabelConfig = new ContentModel(){Pcid = 48016},
                                        Resolver = "AddToFavorite"
                                    },
                                    new ActionConfigModel()
                                    {
                                        ActionType = ActionType.Navigate,
                                        Id = "removeFromFavorite",
                                        LabelConfig = new ContentModel(){Pcid = 48017},
                                        Resolver = "RemoveFromFavorite"
                                    }},
                                DataType = DataTableColumnDataTypeEnum.String,
                                Width = "3%"
                            },
                            new DataListHeaderModel()
                            {
                                Actions = new ActionConfigModel[]
                                {
                                    new ActionConfigModel
                                    {
                                        // These three actions sit on the name column's header and
                                        // switch between views. Each Id and each "viewtype"
                                        // argument comes from calling ToLower on a literal: "All"
                                        // gives "all", "Favorite" gives "favorite" and "Recent"
                                        // gives "recent". That keeps every action's Id equal to
                                        // its viewtype value. Only the Recent action also carries
                                        // "defaultview" = "1", and each action names its own
                                        // resolver.
                                        ActionType = ActionType.Navigate,
                                        Args = new Dictionary<string, string> { ["viewtype"] = "All".ToLower() },
                                        Id = "All".ToLower(),
                                        LabelConfig = new ContentModel{Pcid = 48068},
                                        Resolver = "AllOpportunities"
                                    },
                                    new ActionConfigModel
                                    {
                                        ActionType = ActionType.Navigate,
                                        Args = new Dictionary<string, string> { ["viewtype"] = "Favorite".ToLower() },
                                        Id = "Favorite".ToLower(),
                                        LabelConfig = new ContentModel{Pcid = 48022},
                                        Resolver = "FavoriteOpportunities"
                                    },
                                    new ActionConfigModel
                                    {
                                        ActionType = ActionType.Navigate,
                                        Args = new Dictionary<string, string> { ["defaultview"] = "1", ["viewtype"] = "Recent".ToLower() },
                                        Id = "Recent".ToLower(),
                                        LabelConfig = new ContentModel{Pcid = 48023},
                                        Resolver = "RecentOpportunities"
                                    }
                                },
                                Alignment = DataTableColumnAlignmentEnum.Left,
                                ColorField = "mockStatusColor",
                                ColorOutlineField = "mockStatusColorOutline",
                                DataType = DataTableColumnDataTypeEnum.Link,
                                LabelConfig = new ContentModel { Pcid = 92050 },
                                Legends = new[]
                                {
                                    new LegendModel()
                                    {
                                        // The name column defines six legend entries, with Ids
                                        // from probability100 down to probability0. Each entry has
                                        // its own hex colour and a Circle icon, except the last,
                                        // which uses CircleOutline. The same column names the row
                                        // fields mockStatusColor and mockStatusColorOutline as its
                                        // ColorField and ColorOutlineField. It shows
                                        // mockOpportunityName as a Link-type value at 30% width.
                                        Color = "#6a82d0",
                                        Icon = Icons.Circle,
                                        Id = "probability100",
                                        LabelConfig = new ContentModel{Pcid = 48043}
                                    },
                                    new LegendModel()
                                    {
                                        Color = "#86b9f0",
                                        Icon = Icons.Circle,
                                        Id = "probability90",
                                        LabelConfig = new ContentModel{Pcid = 48044}
                                    },
                                    new LegendModel()
                                    {
                                        Color = "#f2ce02",
                                        Icon = Icons.Circle,
                                        Id = "probability65",
                                        LabelConfig = new ContentModel{Pcid = 48045}
                                    },
                                    new LegendModel()
                                    {
                                        Color = "#ff9646",
                                        Icon = Icons.Circle,
                                        Id = "probability50",
                                        LabelConfig = new ContentModel{Pcid = 48046}
                                    },
                                    new LegendModel()
                                    {
                                        Color = "#e00f09",
                                        Icon = Icons.Circle,
                                        Id = "probability25",
                                        LabelConfig = new ContentModel{Pcid = 48047}
                                    },
                                    new LegendModel()
                                    {
                                        Color = "#707070",
                                        Icon = Icons.CircleOutline,
                                        Id = "probability0",
                                        LabelConfig = new ContentModel{Pcid = 48048}
                                    }
                                },
                                Value = "mockOpportunityName",
                                Width = "30%"
                            },
                            new DataListHeaderModel()
                            {
                                Alignment = DataTableColumnAlignmentEnum.Left,
                                DataType = DataTableColumnDataTypeEnum.Strings,
                                FilterField = "statuses",
                                FilterResolver = "OpportunityStatus",
                                LabelConfig = new ContentModel{Pcid = 48049},
                                Value = "status",
                                Width = "10%"
                            },
                            new DataListHeaderModel()
                            {
                                Alignment = DataTableColumnAlignmentEnum.Left,
                                DataType = DataTableColumnDataTypeEnum.Strings,
                                LabelConfig = new DefinitionModel{TitleDefinitionType="SingularTitle", Item="Customer"},
                                Value = "customer",
                                Width = "10%"
                            },
                            new DataListHeaderModel()
                            {
                                Alignment = DataTableColumnAlignmentEnum.Left,
                                DataType = DataTableColumnDataTypeEnum.Strings,
                                LabelConfig = new ContentModel { Pcid = 48039 },
                                Value = "primaryContact",
                                Width = "10%"
                            },
                            new DataListHeaderModel()
                            {
                                Alignment = DataTableColumnAlignmentEnum.Left,
                                DataType = DataTableColumnDataTypeEnum.Strings,
                                LabelConfig = new ContentModel { Pcid = 48027 },
                                Value = "salesRep",
                                Width = "10%"
                            },
                            new DataListHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Right,
                                DataType = DataTableColumnDataTypeEnum.Currency,
                                LabelConfig = new ContentModel{Pcid = 48050},
                                Value = "mockRevenueForecast",
                                Width = "10%"
                            },
                            new DataListHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Right,
                                DataType = DataTableColumnDataTypeEnum.Currency,
                                LabelConfig = new ContentModel{Pcid = 48051},
                                Value = "mockProbability",
                                Width = "10%"
                            },
                            new DataListHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Right,
                                DataType = DataTableColumnDataTypeEnum.DateTime,
                                LabelConfig = new ContentModel{Pcid = 48028},
                                Value = "updatedOn",
                                Width = "7%"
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
                            // There are four filter fields: opportunity, which matches the data
                            // list's EntityField, plus customer, primaryContact and salesRep. The
                            // last three reuse exactly the label configs of their matching
                            // columns. The opportunity filter's Pcid 66573 differs from the name
                            // column's 92050. Status is not listed here; the status column has its
                            // own FilterField "statuses" and FilterResolver "OpportunityStatus"
                            // instead.
                            Field = "opportunity", 
                            LabelConfig = new ContentModel{Pcid=66573}
                        },
                        new ListViewCardFilterItemConfigModel
                        {
                            Field = "customer",
                            LabelConfig = new DefinitionModel{TitleDefinitionType="SingularTitle", Item="Customer"}
                        },
                        new ListViewCardFilterItemConfigModel
                        {
                            Field = "primaryContact",
                            LabelConfig = new ContentModel { Pcid = 48039 }
                        },
                        new ListViewCardFilterItemConfigModel
                        {
                            Field = "salesRep",
                            LabelConfig = new ContentModel { Pcid = 48027 }
                        },
                    }
                }
            };
        }

        /// <summary>
        /// The only constructor, so every instance has a help path before Get can run. Apart from
        /// the null check, the string is stored as given, with no further validation.
        /// </summary>
        public OpportunitiesConfiguration(string contextHelpPath)
        {
            // Throws ArgumentNullException for a null argument. Without this check, the help
            // action's Path would be null in every card this instance builds.
            _contextHelpPath = contextHelpPath ?? throw new ArgumentNullException(nameof(contextHelpPath));
        }

        /// <summary>
        /// Returns the top-level model: a label (Pcid 48013) plus the card from OpportunitiesCard.
        /// Nothing is cached, so two calls return two independent graphs with equal content; a
        /// caller that changes one result does not affect the other.
        /// </summary>
        public ListViewConfigurationModel Get()
        {
            return new ListViewConfigurationModel
            {
                LabelConfig = new ContentModel { Pcid = 48013 },
                Card = OpportunitiesCard()
            };
        }
    }
}
