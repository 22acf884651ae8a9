/*
 * Builds the shell's list-view configuration for the customers page as one nested object graph. A
 * caller creates the class with a context help path, then calls Get, which wraps the card built by
 * CustomersCard together with a page label. The card holds the toolbar actions, a data list of
 * seven columns bound to the Customers data source, and a filter panel with three fields. Every
 * value is literal except the help link path, which comes from the constructor. Nothing changes
 * after construction, so Get can be called any number of times.
 */
using System;
using System.Collections.Generic;
using Albezo.WebApi.Models.Shell;

namespace Albezo.CommonServices.ProfileConfiguration
{
    /// <summary>
    /// Satisfies IListViewConfiguration through its public Get method. The only instance data is
    /// the readonly help path, so one instance can serve repeated calls with identical output.
    /// </summary>
    public class CustomersConfiguration : IListViewConfiguration
    {
        /// <summary>
        /// Path for the help entry under the more-actions menu. It is set once by the constructor
        /// and copied into the help link's Path on every Get call, and it is the only value in the
        /// configuration that can differ between instances.
        /// </summary>
        private readonly string _contextHelpPath;

        /// <summary>
        /// Compile-time constant container for the card. Because it is const, the enum value is
        /// fixed into CustomersCard at build time and cannot vary per instance.
        /// </summary>
        private const Container ParentContainer = Container.ShellNavigation;

        /// <summary>
        /// Takes the path that the help link nested under the more-actions button will open.
        /// </summary>
        public CustomersConfiguration(string contextHelpPath)
        {
            // Rejects null at construction, so the help link can never be built with a null Path.
            // An empty string passes this check and is used as given.
            _contextHelpPath = contextHelpPath ?? throw new ArgumentNullException(nameof(contextHelpPath));
        }

        /// <summary>
        /// Returns a freshly built model on each call. CustomersCard runs every time, so every
        /// array, dictionary and link in the result is a new object, and a caller that edits one
        /// result does not affect the next one.
        /// </summary>
        public ListViewConfigurationModel Get()
        {
            // The outer model carries only the page label and the card; all columns, actions and
            // filters live inside the card.
            return new ListViewConfigurationModel
            {
                LabelConfig = new ContentModel
                {
                    Pcid = 48013
                },

                Card = CustomersCard()
            };
        }

        /// <summary>
        /// Assembles the single card in three parts: toolbar actions, then the data list field,
        /// then the filter panel. It reads _contextHelpPath, which the constructor guarantees is
        /// not null.
        /// </summary>
        private ListViewCardConfigModel CustomersCard()
        {
            // The card's RequiredFeatures string is set independently of the RequiredFeatures on
            // the create and edit links below; none of the three values is derived from another.
            return new ListViewCardConfigModel
            {
                Name = "Customers",
                Container = ParentContainer,

                LabelConfig = new ContentModel
                {
                    Pcid = 48014,
                },

                RequiredFeatures = "VCC",

                Actions = new [] {
                    new ActionConfigModel
                    {
                        // Top-level create button. Its link opens the legacy customer page in a
                        // separate resizable window of 840 by 700 with action=0 in the query
                        // string. The row edit link below uses action=1 and the parent window
                        // instead.
                        ActionType = ActionType.Button,
                        Icon = Icons.PencilPlus,
                        Id = "create-customer",
                        Link = new MenuItemModel
                        {
                            CloseNavDrawer = false,
                            EntityAbbreviation = "CUS",
                            Id = new Guid("8e2acc19-18de-40b3-8e50-6b11f1c70dc4"),
                            Key = "NEWCUSTOMER",
                            LaunchInNewWindow = true,
                            Legacy = true,
                            Name = "",
                            Order = -1,
                            Path = "/Core/customer/dcCustomer.aspx?action=0&ForceSection=1",
                            RenderTarget = Albezo.CommonServices.Shared.NameValueLists.RenderTarget.Window,
                            RequiresCognos = false,
                            RequiredFeatures = "CC",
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
                        ActionType = ActionType.Button,
                        Icon = Icons.VerticalDots,
                        Id = "more-actions",
                        Children = new ActionConfigModel[]
                        {
                            new ActionConfigModel
                            {
                                // The help entry sits as a child of the more-actions button rather
                                // than on the toolbar itself, and it is the only link that uses
                                // _contextHelpPath. Its window asks for full screen instead of a
                                // fixed width and height.
                                ActionType = ActionType.Button,
                                Id = "help",
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 48015
                                },
                                Link = new MenuItemModel
                                {
                                    Id = new Guid("aa0dca68-3422-4e8b-ac36-9f59c8647296"),
                                    Key = "HELP",
                                    LaunchInNewWindow = true,
                                    Name = "",
                                    Order = -1,
                                    CloseNavDrawer = false,
                                    RenderTarget = Albezo.CommonServices.Shared.NameValueLists.RenderTarget.Window,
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
                    LabelConfig = new LiteralModel
                    {
                        Value = String.Empty
                    },
                    FieldType = FieldTypeEnum.DataList,

                    DataList = new DataListModel
                    {
                        AdditionalFields = new[]
                        {
                            "customerStatus"
                        },

                        DataSource = "Customers",

                        EntityField = "customer",

                        Headers = new[]
                        {
                            new DataListHeaderModel
                            {
                                // First column, 3% wide, holds per-row actions. The widths of all
                                // seven headers add up to the full row: 3 + 40 + 4 × 12.5 + 7 =
                                // 100 percent, so changing one width means rebalancing another to
                                // keep the total at 100. CellActionResolver names the routine that
                                // prepares each row's actions. Both the add and remove favorite
                                // entries are always listed here; this class does not choose
                                // between them.
                                Alignment = DataTableColumnAlignmentEnum.Center,

                                CellActionResolver = "PrepareCellActions",

                                CellActions = new[]
                                {
                                    new ActionConfigModel
                                    {
                                        // Row edit action. The {entityId} token in the Path stays
                                        // as literal text, because nothing in this class
                                        // substitutes it. The link targets the parent window with
                                        // LaunchInNewWindow false, unlike the create link.
                                        ActionType = ActionType.Button,
                                        Id = "edit-customer",
                                        LabelConfig = new ContentModel
                                        {
                                            Pcid = 92119
                                        },
                                        Resolver = "EditEntity",
                                        Link = new MenuItemModel
                                        {
                                            CloseNavDrawer = false,
                                            EntityAbbreviation = "CUS",
                                            Id = new Guid("e0302cb2-0ae3-40bc-a1ce-f24e4d7fc842"),
                                            Key = "EDITCUSTOMER",
                                            LaunchInNewWindow = false,
                                            Legacy = true,
                                            Name = "",
                                            Order = -1,
                                            Path = "/Core/customer/dcCustomer.aspx?out=CUST&refresh=1&action=1&custId={entityId}",
                                            RenderTarget = Albezo.CommonServices.Shared.NameValueLists.RenderTarget.ParentWindow,
                                            RequiresCognos = false,
                                            RequiredFeatures = "EC",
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
                                        ActionType = ActionType.Button,
                                        Id = "addToFavorite",
                                        LabelConfig = new ContentModel
                                        {
                                            Pcid = 48016
                                        },
                                        Resolver = "AddToFavorite",
                                    },
                                    new ActionConfigModel
                                    {
                                        ActionType = ActionType.Button,
                                        Id = "removeFromFavorite",
                                        LabelConfig = new ContentModel
                                        {
                                            Pcid = 48017
                                        },
                                        Resolver = "RemoveFromFavorite",
                                    }
                                },

                                DataType = DataTableColumnDataTypeEnum.ActionList,

                                Width = "3%"
                            },
                            new DataListHeaderModel
                            {
                                Actions = new[]
                                {
                                    new ActionConfigModel
                                    {
                                        // View-switch actions on the name column. The Id, the
                                        // viewtype argument and the Resolver are all built from
                                        // the ListViewType member name. For ListViewType.Recent,
                                        // the Id and viewtype become "recent" and the Resolver
                                        // becomes "RecentCustomers", so renaming an enum member
                                        // silently changes these strings. Only the Recent action
                                        // carries defaultview = 1.
                                        ActionType = ActionType.Button,
                                        Args = new Dictionary<string, string> { ["viewtype"] = $"{ListViewType.All}".ToLower() },
                                        Id = $"{ListViewType.All}".ToLower(),
                                        LabelConfig = new FormatModel
                                        {
                                            Pcid = 48021,
                                            Substitutions = new LabelModel[] 
                                            {
                                                new DefinitionModel
                                                {
                                                    // The All label is a format whose substitution is
                                                    // the plural title of the Customer item. The
                                                    // Favorite and Recent labels are plain content
                                                    // entries with no substitution.
                                                    TitleDefinitionType = "PluralTitle",
                                                    Item = "Customer"
                                                }
                                            }
                                        },
                                        Resolver = $"{ListViewType.All}Customers"
                                    },
                                    new ActionConfigModel
                                    {
                                        ActionType = ActionType.Button,
                                        Args = new Dictionary<string, string> { ["viewtype"] = $"{ListViewType.Favorite}".ToLower() },
                                        Id = $"{ListViewType.Favorite}".ToLower(),
                                        LabelConfig = new ContentModel
                                        {
                                            Pcid = 48022
                                        },
                                        Resolver = $"{ListViewType.Favorite}Customers"
                                    },
                                    new ActionConfigModel
                                    {
                                        ActionType = ActionType.Button,
                                        Args = new Dictionary<string, string>
                                        {
                                            ["defaultview"] = "1",
                                            ["viewtype"] = $"{ListViewType.Recent}".ToLower()
                                        },
                                        Id = $"{ListViewType.Recent}".ToLower(),
                                        LabelConfig = new ContentModel
                                        {
                                            Pcid = 48023
                                        },
                                        Resolver = $"{ListViewType.Recent}Customers"
                                    }
                                },

                                Alignment = DataTableColumnAlignmentEnum.Start,

                                ColorField = "mockStatusColor",

                                ColorOutlineField = "mockStatusColorOutline",

                                DataType = DataTableColumnDataTypeEnum.Dot,

                                LabelConfig = new ContentModel
                                {
                                    Pcid = 92050
                                },

                                Legends = new[]
                                {
                                    new LegendModel
                                    {
                                        // Three legends describe the dot column, which takes its
                                        // fill and outline from the row fields named by ColorField
                                        // and ColorOutlineField and its text from Value. Each
                                        // legend is keyed by Id. Active and inactive use a filled
                                        // circle and format their labels with the Customer
                                        // singular title, while custom uses an outlined circle
                                        // with a plain content label.
                                        Color = "#108d7f",
                                        Icon = Icons.Circle,
                                        Id = "active",
                                        LabelConfig = new FormatModel
                                        {
                                            Pcid = 48018,
                                            Substitutions = new LabelModel[]
                                            {
                                                new DefinitionModel
                                                {
                                                    // This substitution fills the active legend's label
                                                    // with the singular Customer title. The inactive
                                                    // legend below repeats the same substitution with a
                                                    // different Pcid.
                                                    TitleDefinitionType = "SingularTitle",
                                                    Item = "Customer"
                                                }
                                            }
                                        }
                                    },
                                    new LegendModel
                                    {
                                        Color = "#707070",
                                        Icon = Icons.Circle,
                                        Id = "inactive",
                                        LabelConfig = new FormatModel
                                        {
                                            Pcid = 48019,
                                            Substitutions = new LabelModel[]
                                            {
                                                new DefinitionModel
                                                {
                                                    // Apart from Id, Color and Pcid, this legend matches
                                                    // the active one, including this singular-title
                                                    // substitution.
                                                    TitleDefinitionType = "SingularTitle",
                                                    Item = "Customer"
                                                }
                                            }
                                        }
                                    },
                                    new LegendModel
                                    {
                                        Color = "#221f20",
                                        Icon = Icons.CircleOutline,
                                        Id = "custom",
                                        LabelConfig = new ContentModel
                                        {
                                            Pcid = 48020
                                        }
                                    }
                                },

                                Value = "mockCustomerName",

                                Width = "40%"
                            },
                            new DataListHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Start,

                                DataType = DataTableColumnDataTypeEnum.Filter,

                                FilterField = "salesStatus",

                                FilterResolver = "CustomerSalesStatus",

                                LabelConfig = new ContentModel
                                {
                                    Pcid = 48024
                                },

                                Value = "salesStatus",

                                Width = "12.5%"
                            },
                            new DataListHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Start,

                                DataType = DataTableColumnDataTypeEnum.Filter,

                                FilterField = "accountType",

                                FilterResolver = "CustomerAccountType",

                                LabelConfig = new ContentModel
                                {
                                    Pcid = 48025
                                },

                                Value = "accountType",

                                Width = "12.5%"
                            },
                            new DataListHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Start,

                                DataType = DataTableColumnDataTypeEnum.Filter,

                                LabelConfig = new ContentModel
                                {
                                    Pcid = 48026
                                },

                                Value = "accountManager",

                                Width = "12.5%"
                            },
                            new DataListHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Start,

                                DataType = DataTableColumnDataTypeEnum.Filter,

                                LabelConfig = new ContentModel
                                {
                                    Pcid = 48027
                                },

                                Value = "salesRep",

                                Width = "12.5%"
                            },
                            new DataListHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.End,

                                DataType = DataTableColumnDataTypeEnum.DateTime,

                                LabelConfig = new ContentModel
                                {
                                    Pcid = 48028
                                },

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
                            // Filter panel fields. The customer field matches the data list's
                            // EntityField. The accountManager and salesRep fields reuse the Pcid
                            // labels of their columns, 48026 and 48027. The salesStatus and
                            // accountType columns, which set FilterField and FilterResolver, are
                            // not among these items. The accountManager and salesRep columns are
                            // Filter-typed without a FilterResolver and also appear here as items.
                            // The updatedOn date column has no filter item.
                            Field = "customer",

                            LabelConfig = new DefinitionModel
                            {
                                TitleDefinitionType = "SingularTitle",
                                Item = "Customer"
                            }
                        },
                        new ListViewCardFilterItemConfigModel
                        {
                            Field = "accountManager",

                            LabelConfig = new ContentModel
                            {
                                Pcid = 48026
                            }
                        },
                        new ListViewCardFilterItemConfigModel
                        {
                            Field = "salesRep",

                            LabelConfig = new ContentModel
                            {
                                Pcid = 48027
                            }
                        }
                    }
                }
            };
        }
    }
}
