/*
 * Builds a fixed list-view configuration for tokens shown in the PersonalProfile container. Get
 * wraps the card made by TokensCard with a top-level label. The card has a create action and a
 * data list bound to the "Tokens" data source, keyed by "mockTokenId", with eight columns. No
 * state is shared beyond one constant, and every call builds a fresh object graph, so calls need
 * no particular order.
 */
using System;
using System.Collections.Generic;
using Albezo.WebApi.Models.Shell;

namespace Albezo.CommonServices.ProfileConfiguration
{
    /// <summary>
    /// Implements IListViewConfiguration with no fields, so one instance can serve any number of
    /// Get calls, and each call returns independent objects.
    /// </summary>
    public class TokensConfiguration : IListViewConfiguration
    {
        /// <summary>
        /// Constant container assigned to the card. Changing it moves the whole tokens card into
        /// another container.
        /// </summary>
        private const Container ParentContainer = Container.PersonalProfile;

        /// <summary>
        /// Assembles the card in one object initializer. The card and its create link both carry
        /// RequiredFeatures "SMA", so a change to that gate should be made in both places.
        /// </summary>
        private ListViewCardConfigModel TokensCard()
        {
            // A new model is allocated on every call. A caller that edits the returned card does
            // not affect later calls.
            return new ListViewCardConfigModel()
            {
                Name = "Tokens",
                Container = ParentContainer,
                LabelConfig = new ContentModel { Pcid = 47646 },
                RequiredFeatures = "SMA",
                Actions = new[]
                {
                    new ActionConfigModel()
                    {
                        // Card-level create action. Its Link is marked as a custom action with key
                        // "NEWTOKEN". The Guid is parsed from a literal, so its value is identical
                        // on every call and across instances.
                        ActionType =  ActionType.Function,
                        Icon =  Icons.PencilPlus,
                        Id = "create-token",
                        Link = new MenuItemModel()
                        {
                            CustomAction = true,
                            Id = new Guid("b030c9f8-8d87-4d55-9cf4-d978c8753b9b"),
                            Key = "NEWTOKEN",
                            RequiredFeatures ="SMA"

                        }
                    }
                },
                Field = new ListViewCardFieldConfigModel
                {
                    FieldType = FieldTypeEnum.DataList,
                    DataList = new DataListModel()
                    {
                        DataSource =  "Tokens",
                        EntityField =  "mockTokenId",
                        Headers = new[]
                        {
                            new DataListHeaderModel
                            {
                                // Narrow button column for per-row actions. The eight header
                                // widths add up exactly: 3+10+22+10+15+15+15+10 = 100%. If a
                                // column is added or resized, adjust the others to keep that
                                // total.
                                Alignment =  DataTableColumnAlignmentEnum.Center,
                                CellActions = new []
                                {
                                    new ActionConfigModel
                                    {
                                        // Each row's delete cell action pairs Id "deleteEntity"
                                        // with Resolver "DeleteEntity". The two strings differ in
                                        // case and are kept as they stand.
                                        ActionType =  ActionType.Function,
                                        Id =  "deleteEntity",
                                        LabelConfig = new ContentModel() {Pcid = 47654 },
                                        Resolver =  "DeleteEntity"
                                    }
                                },
                                DataType =  DataTableColumnDataTypeEnum.button,
                                Width = "3%"
                            },
                            new DataListHeaderModel
                            {
                                Actions = new []
                                {
                                    new ActionConfigModel
                                    {
                                        // Header action for the scheme column. "All".ToLower()
                                        // evaluates to "all" and is used for both the Id and the
                                        // viewtype argument, so the two always match. defaultview
                                        // is the string "1" because the Args dictionary maps
                                        // strings to strings.
                                        ActionType =  ActionType.Function,
                                        Args =  new Dictionary<string, string> {["defaultview"] = "1", ["viewtype"] = "All".ToLower() },
                                        Id =  "All".ToLower(),
                                        LabelConfig = new ContentModel() {Pcid = 47647},
                                        Resolver =  "AllTokens"
                                    }
                                },
                                Alignment =  DataTableColumnAlignmentEnum.Left,
                                ColorField =  "mockTokenStatusColor",
                                ColorOutlineField = "mockTokenStatusColorOutline",
                                DataType =  DataTableColumnDataTypeEnum.UnlinedText,
                                LabelConfig =  new ContentModel{ Pcid = 47647 },
                                Legends = new []
                                {
                                    new LegendModel()
                                    {
                                        // Two legend entries, "valid" and "expired", each pairing
                                        // a hex colour string, a circle icon and a label. The
                                        // column's colour and outline are read per row from the
                                        // mockTokenStatusColor and mockTokenStatusColorOutline
                                        // fields.
                                        Color =  "#108d7f",
                                        Icon =  Icons.Circle,
                                        Id =  "valid",
                                        LabelConfig = new ContentModel() {Pcid = 47655 }
                                    },

                                    new LegendModel()
                                    {
                                        Color =  "#e00909",
                                        Icon =  Icons.Circle,
                                        Id =  "expired",
                                        LabelConfig = new ContentModel() {Pcid = 47656}
                                    }
                                },
                                Value =  "scheme",
                                Width = "10%"

                            },
                            new DataListHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Left,
                                DataType = DataTableColumnDataTypeEnum.Link,
                                LabelConfig = new ContentModel(){Pcid = 47648},
                                Value = "description",
                                Width = "22%"
                            },
                            new DataListHeaderModel
                            {
                                Alignment =  DataTableColumnAlignmentEnum.Left,
                                DataType =  DataTableColumnDataTypeEnum.Link,
                                LabelConfig = new ContentModel{Pcid =  47649 },
                                Value =  "mockTokenStatus",
                                Width = "10%"
                            },
                            new DataListHeaderModel
                            {
                                Alignment =  DataTableColumnAlignmentEnum.Right,
                                DataType =  DataTableColumnDataTypeEnum.Date,
                                DateFormat = DateFormatEnum.LongDate,
                                LabelConfig = new ContentModel { Pcid =  47650 },
                                Value = "expiresOn",
                                Width = "15%"
                            },
                            new DataListHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Right,
                                DataType = DataTableColumnDataTypeEnum.Date,
                                DateFormat = DateFormatEnum.LongDate,
                                LabelConfig = new ContentModel { Pcid = 47651},
                                Value = "lastAccessedOn",
                                Width = "15%"
                            },
                            new DataListHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Left,
                                DataType = DataTableColumnDataTypeEnum.Staffing,
                                LabelConfig = new ContentModel { Pcid = 47652 },
                                Value = "createdBy",
                                Width = "15%"
                            },
                            new DataListHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Right,
                                DataType = DataTableColumnDataTypeEnum.Date,
                                DateFormat = DateFormatEnum.LongDate,
                                LabelConfig = new ContentModel { Pcid = 47653 },
                                Value = "createdOn",
                                Width = "10%"
                            },
                        }

                    }


                }


            };
        }

        /// <summary>
        /// Public entry point. It builds the outer model, with a label content id and the card from
        /// TokensCard.
        /// </summary>
        public ListViewConfigurationModel Get()
        {
            return new ListViewConfigurationModel
            {
                LabelConfig = new ContentModel { Pcid = 48013 },
                Card = TokensCard()
            };
        }
    }
}
