/*
 * Builds a fixed, declarative description of a list view for projects: a card placed in the
 * navigation container, with toolbar actions, a data list of project rows, and a filter panel. The
 * only runtime input is the help path given to the constructor, which is stored once and copied
 * into the help link whenever the card is built. Get wraps the card in a
 * ListViewConfigurationModel with its own label. ProjectsCard is an expression-bodied method built
 * from object initializers, so each call creates a new object graph rather than returning a cached
 * one. All labels are either numeric Pcid content references, literal values, or DefinitionModel
 * title lookups.
 */
using System;
using System.Collections.Generic;
using Albezo.WebApi.Models.Shell;
using ActionType = Albezo.WebApi.Models.Shell.ActionType;
using RenderTarget = Albezo.CommonServices.Shared.NameValueLists.RenderTarget;

namespace Albezo.CommonServices.ProfileConfiguration
{
    /// <summary>
    /// The only per-instance state is the help path, so two instances built with the same path
    /// produce equivalent configurations.
    /// </summary>
    public class ProjectsConfiguration : IListViewConfiguration
    {
        /// <summary>
        /// Set once in the constructor and read only inside ProjectsCard, where it becomes the Path
        /// of the help link under the more-actions menu.
        /// </summary>
        private readonly string _contextHelpPath;

        /// <summary>
        /// Takes the path used by the help action; nothing else about the card can be varied per
        /// instance.
        /// </summary>
        public ProjectsConfiguration(string contextHelpPath)
        {
            // A null path throws ArgumentNullException at construction instead of surfacing later
            // as a null Path inside the built card. An empty string is accepted as is.
            _contextHelpPath = contextHelpPath ?? throw new ArgumentNullException(nameof(contextHelpPath));
        }

        /// <summary>
        /// Declared const, so Container is an enum type and every card built here is placed in the
        /// Navigation container.
        /// </summary>
        private const Container ParentContainer = Container.Navigation;

        /// <summary>
        /// Builds the whole card in one initializer. The card itself is gated by RequiredFeatures
        /// "VPJ", while individual actions carry their own codes ("CPJ" for create, "MTK" for
        /// edit), so an action's requirement sits on top of the card's. Empty Name and Section
        /// strings and Order -1 recur on every MenuItemModel here.
        /// </summary>
        private ListViewCardConfigModel ProjectsCard() => new ListViewCardConfigModel
        {
            Name = "Projects",
            Container = ParentContainer,
            LabelConfig = new ContentModel { Pcid = 48014 },
            RequiredFeatures = "VPJ",
            Actions = new[]
            {
                new ActionConfigModel
                {
                    // Create action: opens the project page with an empty ProjectId and
                    // ForceSection=1. LaunchInNewWindow is true and RenderTarget is NewWindow, and
                    // the window is resizable at 840 by 700. Unlike the help link, it carries
                    // EntityAbbreviation "PRJ" and its own feature requirement.
                    ActionType = ActionType.Action,
                    Icon = Icons.PencilPlus,
                    Id = "create-project",
                    Link = new MenuItemModel
                    {
                        CloseNavDrawer = false,
                        EntityAbbreviation = "PRJ",
                        Id = new Guid("499fe1d3-c322-44ac-a44c-836a9d3ca030"),
                        Key = "NEWPROJECT",
                        LaunchInNewWindow = true,
                        Legacy = true,
                        Name = "",                        
                        Order = -1,
                        Path = "/Core/Projects/dcProject.aspx?ProjectId=&ForceSection=1",
                        RenderTarget = RenderTarget.NewWindow,
                        RequiresCognos = false,
                        RequiredFeatures = "CPJ",
                        Section = "",
                        WindowFeatures = new WindowFeatures
                        {
                            Resizable = true,
                            Width = 840,
                            Height = 700
                        }
                    }
                },
                new ActionConfigModel
                {
                    ActionType = ActionType.Action,
                    Icon = Icons.VerticalDots,
                    Id = "more-actions",
                    Children = new[]
                    {
                        new ActionConfigModel
                        {
                            // Help is not a top-level action but a child of the vertical-dots
                            // action, so it appears only inside that menu. Its Path is the
                            // constructor's help path, and its only window setting is Fullscreen.
                            // It sets no RequiredFeatures, so it is gated only by the card's
                            // requirement.
                            ActionType = ActionType.Action,
                            Id = "help",
                            LabelConfig = new ContentModel { Pcid = 48015 },
                            Link = new MenuItemModel
                            {
                                Id = new Guid("260581b3-2fbe-44c3-911e-63828f12993b"),
                                Key = "HELP",
                                LaunchInNewWindow = true,
                                Name = "",
                                Order = -1,
                                CloseNavDrawer = false,
                                RenderTarget = RenderTarget.NewWindow,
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
                FieldType = FieldTypeEnum.DataList,
                DataList = new DataListModel
                {
                    DataSource = "Projects",
                    EntityField = "project",
                    Headers = new[]
                    {
                        new DataListHeaderModel
                        {
                            // First column of eight; the widths add up to 100%: 3 + 30 + 12.5
                            // (status) + 12.5 (customer) + 12.5 (engagement) + 10 (billable) +
                            // 12.5 (projectContact) + 7 (updatedOn). This column holds row actions
                            // rather than data. It names the resolver "PrepareCellActions"
                            // alongside three cell actions: edit, add to favorite, and remove from
                            // favorite.
                            Alignment = DataTableColumnAlignmentEnum.Center,
                            CellActionResolver = "PrepareCellActions",
                            CellActions = new[]
                            {
                                new ActionConfigModel
                                {
                                    // Edit action: the path contains the literal token {entityId},
                                    // and this code does no substitution on it. The list's
                                    // EntityField is "project". It opens with RenderTarget
                                    // SameWindow and LaunchInNewWindow false, but still carries
                                    // 840 by 700 window features. The two favorite actions that
                                    // follow have no Link at all, only a Resolver name.
                                    ActionType = ActionType.Action,
                                    Id = "edit-project",
                                    LabelConfig = new ContentModel { Pcid = 64266 },
                                    Resolver = "EditEntity",
                                    Link = new MenuItemModel
                                    {
                                        CloseNavDrawer = false,
                                        EntityAbbreviation = "PRJ",
                                        Id = new Guid("c003fbad-34c0-4d55-b987-c63b20d74d19"),
                                        Key = "EDITPROJECT",
                                        LaunchInNewWindow = false,
                                        Legacy = true,
                                        Name = "",
                                        Order = -1,
                                        Path = "/core/projects/dcProject.aspx?from=ProDetail&action=edit&ProjectId={entityId}",
                                        RenderTarget = RenderTarget.SameWindow,
                                        RequiresCognos = false,
                                        RequiredFeatures = "MTK",
                                        Section = "",
                                        WindowFeatures = new WindowFeatures
                                        {
                                            Resizable = true,
                                            Width = 840,
                                            Height = 700
                                        }
                                    }
                                },
                                new ActionConfigModel
                                {
                                    ActionType = ActionType.Action,
                                    Id = "addToFavorite",
                                    LabelConfig = new ContentModel { Pcid = 48016 },
                                    Resolver = "AddToFavorite"
                                },
                                new ActionConfigModel
                                {
                                    ActionType = ActionType.Action,
                                    Id = "removeFromFavorite",
                                    LabelConfig = new ContentModel { Pcid = 48017 },
                                    Resolver = "RemoveFromFavorite"
                                }
                            },
                            DataType = DataTableColumnDataTypeEnum.Action,
                            Width = "3%"
                        },
                        new DataListHeaderModel
                        {
                            Actions = new[]
                            {
                                new ActionConfigModel
                                {
                                    // View-switch actions: each Id and its "viewtype" argument
                                    // come from the same expression, the ListViewType name
                                    // lowercased, so they always match. For example,
                                    // ListViewType.MyEntities gives "myentities" and
                                    // ListViewType.All gives "all". Each view names a different
                                    // resolver. Only the Recent entry adds "defaultview" = "1", so
                                    // it is the single view flagged as the default.
                                    ActionType = ActionType.Action,
                                    Args = new Dictionary<string, string> { ["viewtype"] = ListViewType.All.ToString().ToLower() },
                                    Id = ListViewType.All.ToString().ToLower(),
                                    LabelConfig = new ContentModel { Pcid = 48056 },
                                    Resolver = "AllProjects"
                                },
                                new ActionConfigModel
                                {
                                    ActionType = ActionType.Action,
                                    Args = new Dictionary<string, string> { ["viewtype"] = ListViewType.MyEntities.ToString().ToLower() },
                                    Id = ListViewType.MyEntities.ToString().ToLower(),
                                    LabelConfig = new ContentModel { Pcid = 48057 },
                                    Resolver = "MyProjects"
                                },
                                new ActionConfigModel
                                {
                                    ActionType = ActionType.Action,
                                    Args = new Dictionary<string, string> { ["viewtype"] = ListViewType.Favorite.ToString().ToLower() },
                                    Id = ListViewType.Favorite.ToString().ToLower(),
                                    LabelConfig = new ContentModel { Pcid = 48022 },
                                    Resolver = "FavoriteProjects"
                                },
                                new ActionConfigModel
                                {
                                    ActionType = ActionType.Action,
                                    Args = new Dictionary<string, string> { ["defaultview"] = "1", ["viewtype"] = ListViewType.Recent.ToString().ToLower() },
                                    Id = ListViewType.Recent.ToString().ToLower(),
                                    LabelConfig = new ContentModel { Pcid = 48023 },
                                    Resolver = "RecentProjects"
                                }
                            },
                            Alignment = DataTableColumnAlignmentEnum.Left,
                            ColorField = "mockStatusColor",
                            ColorOutlineField = "mockStatusColorOutline",
                            DataType = DataTableColumnDataTypeEnum.StatusIndicator,
                            LabelConfig = new ContentModel { Pcid = 92050 },
                            Legends = new[]
                            {
                                new LegendModel
                                {
                                    // Four legend entries for the status indicator column, which
                                    // reads its colors from the row fields "mockStatusColor" and
                                    // "mockStatusColorOutline" and shows "mockProjectName" as its
                                    // value. "active" and "draft" use the same color string
                                    // "#108d7f" and differ only by icon, Circle versus
                                    // CircleOutline. "inactive" and "completed" each have their
                                    // own color.
                                    Color = "#108d7f",
                                    Icon = Icons.Circle,
                                    Id = "active",
                                    LabelConfig = new ContentModel { Pcid = 48052 }
                                },
                                new LegendModel
                                {
                                    Color = "#707070",
                                    Icon = Icons.Circle,
                                    Id = "inactive",
                                    LabelConfig = new ContentModel { Pcid = 48053 }
                                },
                                new LegendModel
                                {
                                    Color = "#6a82d0",
                                    Icon = Icons.Circle,
                                    Id = "completed",
                                    LabelConfig = new ContentModel { Pcid = 48054 }
                                },
                                new LegendModel
                                {
                                    Color = "#108d7f",
                                    Icon = Icons.CircleOutline,
                                    Id = "draft",
                                    LabelConfig = new ContentModel { Pcid = 48055 }
                                }
                            },
                            Value = "mockProjectName",
                            Width = "30%"
                        },
                        new DataListHeaderModel
                        {
                            Alignment = DataTableColumnAlignmentEnum.Left,
                            DataType = DataTableColumnDataTypeEnum.Code,
                            FilterField = "projectStatuses",
                            FilterResolver = "ProjectStatus",
                            LabelConfig = new ContentModel { Pcid = 48058 },
                            Value = "status",
                            Width = "12.5%"
                        },
                        new DataListHeaderModel
                        {
                            Alignment = DataTableColumnAlignmentEnum.Left,
                            DataType = DataTableColumnDataTypeEnum.Code,
                            LabelConfig = new DefinitionModel { TitleDefinitionType = "SingularTitle", Item = "Customer" },
                            Value = "customer",
                            Width = "12.5%"
                        },
                        new DataListHeaderModel
                        {
                            Alignment = DataTableColumnAlignmentEnum.Left,
                            DataType = DataTableColumnDataTypeEnum.Code,
                            LabelConfig = new DefinitionModel { TitleDefinitionType = "SingularTitle", Item = "Engagement" },
                            Value = "engagement",
                            Width = "12.5%"
                        },
                        new DataListHeaderModel
                        {
                            Alignment = DataTableColumnAlignmentEnum.Center,
                            DataType = DataTableColumnDataTypeEnum.Checkbox,
                            LabelConfig = new ContentModel { Pcid = 48059 },
                            Value = "billable",
                            Width = "10%"
                        },
                        new DataListHeaderModel
                        {
                            Alignment = DataTableColumnAlignmentEnum.Left,
                            DataType = DataTableColumnDataTypeEnum.Code,
                            LabelConfig = new ContentModel { Pcid = 48060 },
                            Precision = 2,
                            Value = "projectContact",
                            Width = "12.5%"
                        },
                        new DataListHeaderModel
                        {
                            Alignment = DataTableColumnAlignmentEnum.Right,
                            DataType = DataTableColumnDataTypeEnum.DateTime,
                            LabelConfig = new ContentModel { Pcid = 48028 },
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
                        // Four filter items, whose Field names match the list's EntityField
                        // "project" and the header Values "customer", "engagement" and
                        // "projectContact". The customer and engagement labels repeat the
                        // DefinitionModel used by their column headers, and projectContact reuses
                        // the header's Pcid 48060. Status, billable and updatedOn have no entry
                        // here; status gets its filtering from the column-level FilterField and
                        // FilterResolver instead.
                        Field = "project",
                        LabelConfig = new ContentModel { Pcid = 66574 }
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
                        Field = "engagement",
                        LabelConfig = new DefinitionModel
                        {
                            TitleDefinitionType = "SingularTitle",
                            Item = "Engagement"
                        }
                    },
                    new ListViewCardFilterItemConfigModel
                    {
                        Field = "projectContact",
                        LabelConfig = new ContentModel { Pcid = 48060 }
                    }
                }
            }
        };

        /// <summary>
        /// Implements IListViewConfiguration. It calls ProjectsCard once per call, so the returned
        /// card is always freshly built, and it gives the outer model a label Pcid that differs
        /// from the card's.
        /// </summary>
        public ListViewConfigurationModel Get()
        {
            return new ListViewConfigurationModel
            {
                LabelConfig = new ContentModel { Pcid = 48013 },
                Card = ProjectsCard()
            };
        }
    }
}
