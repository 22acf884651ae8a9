/*
 * Builds a fixed list-view configuration for a requests card, as plain model objects. Get wraps
 * the card from RequestsCard with a top-level label. RequestsCard assembles the card's toolbar
 * actions, a data list of nine columns with row and view actions, and four filter items. The only
 * value that varies per instance is the context help path given to the constructor, which becomes
 * the help menu item's Path; every other value is a literal. Each call to Get builds a new object
 * graph, so a caller can change one result without affecting later calls.
 */
using System;
using System.Collections.Generic;
using Albezo.WebApi.Models.Shell;
using Albezo.CommonServices.Shared.NameValueLists;
using Albezo.CommonServices.Services.Definitions;
using static Albezo.WebApi.Models.Shell.Container;

namespace Albezo.CommonServices.ProfileConfiguration {

  /// <summary>
  /// Implements IListViewConfiguration through Get alone. The class holds no mutable state, so one
  /// instance can serve any number of calls.
  /// </summary>
  public class RequestsConfiguration : IListViewConfiguration {

    /// <summary>
    /// Used only as the Path of the "help" menu item. The constructor rejects null, so that item
    /// never gets a null path.
    /// </summary>
    private readonly string _contextHelpPath;

    /// <summary>
    /// Through the using static import of Container, ListView here means Container.ListView. It is
    /// assigned to the card's Container.
    /// </summary>
    private const Container ParentContainer = ListView;

    public RequestsConfiguration(string contextHelpPath) {
      // A null path throws ArgumentNullException at construction rather than when Get runs. An
      // empty string is accepted and passed through unchanged.
      _contextHelpPath = contextHelpPath ?? throw new ArgumentNullException(nameof(contextHelpPath));
    }
    
    /// <summary>
    /// Expression-bodied, so every call builds a fresh model and a fresh card through RequestsCard
    /// instead of returning a shared instance.
    /// </summary>
    public ListViewConfigurationModel Get() =>

      new ListViewConfigurationModel {

        LabelConfig = new ContentModel { Pcid = 48013 },
        Card = RequestsCard()
      };

    /// <summary>
    /// Column widths are percentage strings that add up to 100: 3 + 15 + 11 + 11 + 15 + 12 + 11 +
    /// 12 + 10. Adding, removing or resizing a column means rebalancing the others to keep that
    /// total. Ids, resolvers, data sources and field names are plain strings, so renaming one is
    /// not checked by the compiler.
    /// </summary>
    private ListViewCardConfigModel RequestsCard() {

      // The card requires feature "VRQ", while its create action carries "CRQ" and the row edit
      // action "MRQ". Each action therefore has its own feature requirement in addition to the
      // card's.
      var card = new ListViewCardConfigModel {
        Name = "Requests",
        Container = ParentContainer,
        LabelConfig = new ContentModel { Pcid = 48014 },
        RequiredFeatures = "VRQ",
        Actions = new[] {
          
          new ActionConfigModel {

            // Opens the legacy create page in a new resizable 840×730 window, with the fixed query
            // action=create&ForceSection=1. It is the only action in this card that sets
            // CustomAction to true. Order -1 and empty Name and Section match the other menu
            // items.
            ActionType = ActionType.MenuItem,
            Icon = Icons.PencilPlus,
            Id = "create-request",
            Link = new MenuItemModel {

              CloseNavDrawer = false,
              CustomAction = true,
              EntityAbbreviation = "REQ",
              Id = new Guid("7542da85-8f38-4909-9755-9ee8c8a5dab0"),
              Key = "NEWREQUEST",
              LaunchInNewWindow = true,
              Legacy = true,
              Name = string.Empty,
              Order = -1,
              Path = "/HelpDesk/dcRequest.aspx?action=create&ForceSection=1",
              RenderTarget = RenderTarget.NewWindow,
              RequiresCognos = false,
              RequiredFeatures = "CRQ",
              Section = string.Empty,
              WindowFeatures = new WindowFeatures { Resizable = true, Width = 840, Height = 730 }
            }
          },
          new ActionConfigModel {

            ActionType = ActionType.MenuItem,
            Icon      = Icons.VerticalDots,
            Id = "more-actions",
            Children = new[] {

              new ActionConfigModel {

                // The only child of the "more-actions" menu. Its Path is the constructor's help
                // path, and it opens in a fullscreen new window.
                ActionType = ActionType.MenuItem,
                Id = "help",
                LabelConfig = new ContentModel { Pcid = 48015 },
                Link = new MenuItemModel {

                  Id = new Guid("206604AF-6AFA-4C4E-8B82-C4BDB55F2883"),
                  Key = "HELP",
                  LaunchInNewWindow = true,
                  Name = string.Empty,
                  Order = -1,
                  CloseNavDrawer = false,
                  RenderTarget = RenderTarget.NewWindow,
                  Path = _contextHelpPath,
                  RequiresCognos = false,
                  Legacy = true,
                  Section = string.Empty,
                  WindowFeatures = new WindowFeatures { Fullscreen = true }
                }
              }
            }
          }
        },
        Field = new ListViewCardFieldConfigModel {

          LabelConfig = new LiteralModel { Value = string.Empty },
          FieldType = FieldTypeEnum.DataList,
          DataList = new DataListModel {

            DataSource = "Requests",
            EntityField = "request",
            Headers = new[] {
              
              new DataListHeaderModel {

                // The narrow first column (3%, centered, DataType None) shows no data value. It
                // holds per-row actions whose set is passed through the resolver named by
                // CellActionResolver.
                Alignment = DataTableColumnAlignmentEnum.Center,
                CellActionResolver = "PrepareCellActions",
                CellActions = new [] {
                  
                  new ActionConfigModel {

                    // Edits a row in a modal, not a new window, at 840×700. The {entityId} in Path
                    // is a literal part of the string; nothing here substitutes it.
                    ActionType = ActionType.MenuItem,
                    Id = "edit-request",
                    LabelConfig = new ContentModel { Pcid = 64266 },
                    Resolver = "EditEntity",
                    Link = new MenuItemModel {

                      CloseNavDrawer = false,
                      EntityAbbreviation = "REQ",
                      Id = new Guid("89ec6327-98e9-4252-9a74-5da7a23f0265"),
                      Key = "EDITREQUEST",
                      LaunchInNewWindow = false,
                      Legacy = true,
                      Name = string.Empty,
                      Order = -1,
                      Path = "/Helpdesk/dcRequest.aspx?action=edit&reqId={entityId}",
                      RenderTarget = RenderTarget.Modal,
                      RequiresCognos = false,
                      RequiredFeatures = "MRQ",
                      Section = string.Empty,
                      WindowFeatures = new WindowFeatures { Resizable = true, Width = 840, Height = 700 }
                    }
                  },
                  new ActionConfigModel {

                    ActionType = ActionType.MenuItem,
                    Id = "addToFavorite",
                    LabelConfig = new ContentModel { Pcid = 48016 },
                    Resolver = "AddToFavorite"
                  },
                  new ActionConfigModel {

                    ActionType = ActionType.MenuItem,
                    Id = "removeFromFavorite",
                    LabelConfig = new ContentModel { Pcid = 48017 },
                    Resolver = "RemoveFromFavorite"
                  }
                },
                DataType = DataTableColumnDataTypeEnum.None,
                Width = "3%"
              },
              
              new DataListHeaderModel {

                Actions = new [] {

                  new ActionConfigModel {

                    // The four view-type actions use the same lowercased literal for Id and for
                    // the "viewtype" arg. For example, "MyEntities".ToLower() gives "myentities"
                    // for both. Only the "recent" action also carries defaultview "1", which sets
                    // it apart from the other three.
                    ActionType = ActionType.MenuItem,
                    Args = new Dictionary<string, string>{ ["viewtype"] = "All".ToLower() },
                    Id = "All".ToLower(),
                    LabelConfig = new ContentModel { Pcid = 66608 },
                    Resolver = "AllRequests"
                  },

                  new ActionConfigModel {

                    ActionType = ActionType.MenuItem,
                    Args = new Dictionary<string, string>{ ["viewtype"] = "MyEntities".ToLower() },
                    Id = "MyEntities".ToLower(),
                    LabelConfig = new ContentModel { Pcid = 66609 },
                    Resolver = "MyRequests"
                  },

                  new ActionConfigModel {

                    ActionType = ActionType.MenuItem,
                    Args = new Dictionary<string, string>{ ["viewtype"] = "Favorite".ToLower() },
                    Id = "Favorite".ToLower(),
                    LabelConfig = new ContentModel { Pcid = 48022 },
                    Resolver = "FavoriteRequests"
                  },

                  new ActionConfigModel {

                    ActionType = ActionType.MenuItem,
                    Args = new Dictionary<string, string>{ ["defaultview"] = "1", ["viewtype"] = "Recent".ToLower() },
                    Id = "Recent".ToLower(),
                    LabelConfig = new ContentModel { Pcid = 48023 },
                    Resolver = "RecentRequests"
                  }
                },
                Alignment = DataTableColumnAlignmentEnum.Left,
                ColorField = "mockPriorityColor",
                ColorOutlineField = "mockPriorityColorOutline",
                DataType = DataTableColumnDataTypeEnum.String,
                LabelConfig = new ContentModel { Pcid = 92050 },
                Legends = new[] {

                  new LegendModel {

                    // The legend's five ids are critical, high, medium, low and custom, each
                    // paired with a fixed hex color. The first four use a filled circle; only
                    // "custom" uses CircleOutline. Row colors come from the fields named in
                    // ColorField and ColorOutlineField, not from this list.
                    Color = "#e00909",
                    Icon = Icons.Circle,
                    Id = "critical",
                    LabelConfig = new ContentModel { Pcid = 66603 }
                  },
                  new LegendModel {

                    Color = "#ff9646",
                    Icon = Icons.Circle,
                    Id = "high",
                    LabelConfig = new ContentModel { Pcid = 66604 }
                  },
                  new LegendModel {

                    Color = "#f2ce02",
                    Icon = Icons.Circle,
                    Id = "medium",
                    LabelConfig = new ContentModel { Pcid = 66605 }
                  },
                  new LegendModel {

                    Color = "#108d7f",
                    Icon = Icons.Circle,
                    Id = "low",
                    LabelConfig = new ContentModel { Pcid = 66606 }
                  },
                  new LegendModel {

                    Color = "#221f20",
                    Icon = Icons.CircleOutline,
                    Id = "custom",
                    LabelConfig = new ContentModel { Pcid = 66607 }
                  }
                },
                Value = "request.name",
                Width = "15%"
              },

              new DataListHeaderModel {

                Alignment = DataTableColumnAlignmentEnum.Left,
                DataType = DataTableColumnDataTypeEnum.PickList,
                FilterField = "requestTypes",
                FilterResolver = "RequestType",
                LabelConfig = new ContentModel { Pcid = 66592 },
                Value = "type",
                Width = "11%"
              },

              new DataListHeaderModel {

                Alignment = DataTableColumnAlignmentEnum.Left,
                DataType = DataTableColumnDataTypeEnum.PickList,
                FilterField = "requestPriorities",
                FilterResolver = "RequestPriority",
                LabelConfig = new ContentModel { Pcid = 66593 },
                Value = "priority",
                Width = "11%"
              },

              new DataListHeaderModel {

                Alignment = DataTableColumnAlignmentEnum.Left,
                DataType = DataTableColumnDataTypeEnum.Text,
                LabelConfig = new ContentModel { Pcid = 66594 },
                Value = "description",
                Width = "15%"
              },

              new DataListHeaderModel {

                Alignment = DataTableColumnAlignmentEnum.Left,
                DataType = DataTableColumnDataTypeEnum.PickList,
                LabelConfig = new ContentModel { Pcid = 66595 },
                Value = "assignee",
                Width = "12%"
              },

              new DataListHeaderModel {

                Alignment = DataTableColumnAlignmentEnum.Left,
                DataType = DataTableColumnDataTypeEnum.PickList,
                LabelConfig = new ContentModel { Pcid = 66596 },
                Precision = 0,
                Value = "status",
                Width = "11%"
              },

              new DataListHeaderModel {

                Alignment = DataTableColumnAlignmentEnum.Left,
                DataType = DataTableColumnDataTypeEnum.PickList,
                LabelConfig = new DefinitionModel { TitleDefinitionType = nameof(IDefinitionService.SingularTitle), Item = "Customer" },
                Value = "customer",
                Width = "12%"
              },

              new DataListHeaderModel {

                Alignment = DataTableColumnAlignmentEnum.Right,
                DataType = DataTableColumnDataTypeEnum.DateTime,
                LabelConfig = new ContentModel { Pcid = 66598 },
                Value = "createdOn",
                Width = "10%"
              }
            }
          }
        },
        Filter = new ListViewCardFilterConfigModel {

          Items = new [] {

            new ListViewCardFilterItemConfigModel {

              // The four filter items use the fields request, customer, assignee and status. The
              // last three equal column Value names. "request" matches the data list's EntityField
              // and the prefix of the "request.name" column. Like the customer column, the
              // customer filter takes its label from a DefinitionModel, where nameof yields the
              // string "SingularTitle" for the item "Customer".
              Field = "request",
              LabelConfig = new ContentModel { Pcid = 66599 }
            },
            new ListViewCardFilterItemConfigModel {

              Field = "customer",
              LabelConfig = new DefinitionModel { TitleDefinitionType = nameof(IDefinitionService.SingularTitle), Item = "Customer" }
            },
            new ListViewCardFilterItemConfigModel {

              Field = "assignee",
              LabelConfig = new ContentModel { Pcid = 66600 }
            },
            new ListViewCardFilterItemConfigModel {

              Field = "status",
              LabelConfig = new ContentModel { Pcid = 66601 }
            }
          }
        }
      };

      // Returns the card built in the single initializer above; nothing changes it between
      // construction and return.
      return card;
    }
  }
}
