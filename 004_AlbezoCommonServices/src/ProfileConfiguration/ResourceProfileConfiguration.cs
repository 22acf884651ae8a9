/*
 * Describes the resource profile page as data. Get returns a model with two arrays of cards, a
 * summary card and a page label formatted with a Resource singular-title substitution. Each card
 * lists rows that pair a MetadataField key with a FieldName, a FieldType and an optional label,
 * date format or column visibility; data-table rows list column headers instead. Four cards sit in
 * readonly instance fields built once per instance, two are rebuilt by private methods on every
 * Get call, and four come from inherited helpers. Get needs no prior call, keeps the listed card
 * order and drops null cards.
 */
using Albezo.WebApi.Models.Shell;
using Albezo.CommonServices.Shared.NameValueLists;
using System.Linq;

namespace Albezo.CommonServices.ProfileConfiguration
{
    /// <summary>
    /// The helper calls in Get that are not declared here (GetConfigurableFieldsCard,
    /// GetProfileRelatedKnowledgeCard, GetProfileTeamFoldersCard and GetProfileRelatedReports) come
    /// from BaseProfileConfiguration, since the class is not partial. Get is the only public
    /// member; every field and the other two methods are private.
    /// </summary>
    public class ResourceProfileConfiguration : BaseProfileConfiguration, IProfileConfiguration
    {
        /// <summary>
        /// A const field is implicitly static and fixed at compile time. The card initializers
        /// below write Container.Resource directly rather than reading this value, so changing it
        /// alone moves no card to another container.
        /// </summary>
        private const Container ParentContainer = Container.Resource;
        /// <summary>
        /// Built once per instance by a field initializer, so every Get call on the same instance
        /// hands out this same object. Readonly only stops the field being reassigned, so a caller
        /// that changes the returned card or its rows changes what later calls return. It requires
        /// the VEM feature string and starts expanded (Minimized false). Children is an empty array
        /// rather than null, so code walking child cards finds zero entries instead of failing on
        /// null.
        /// </summary>
        private readonly StandardCardConfigModel _functionsCard = new StandardCardConfigModel
        {
            Name = "FunctionsInfo",
            Container = Container.Resource,
            RequiredFeatures = "VEM",
            LabelConfig = new ContentModel
            {
                Pcid = 66387
            },
            Minimized = false,
            Rows = new StandardCardFieldConfigModel[]
            {
                new StandardCardFieldConfigModel
                {
                    // Three rows in order: a List field, a Date field in Short_Date format and a
                    // Chips field. Only the date row sets CardColumnVisibility, to
                    // WidthUnrestricted. MetadataField and FieldName are separate keys that need
                    // not match in spelling, as MockEffDate against effectiveDate shows.
                    MetadataField = "PrimaryFunction",
                    FieldName = "primaryFunction",
                    FieldType = FieldTypeEnum.List,
                    LabelConfig = new ContentModel
                    {
                        Pcid = 66388
                    }
                },
                new StandardCardFieldConfigModel
                {
                    MetadataField = "MockEffDate",
                    FieldName = "effectiveDate",
                    FieldType = FieldTypeEnum.Date,
                    DateFormat = DateFormatEnum.Short_Date,
                    LabelConfig = new ContentModel
                    {
                        Pcid = 66389
                    },
                    CardColumnVisibility = CardColumnVisibilityEnum.WidthUnrestricted
                },
                new StandardCardFieldConfigModel
                {
                    MetadataField = "MockFunctions",
                    FieldName = "functions",
                    FieldType = FieldTypeEnum.Chips,
                    LabelConfig = new ContentModel
                    {
                        Pcid = 66390
                    }
                }
            },
            Children = new StandardCardConfigModel[]
            {

            }
        };

        /// <summary>
        /// Shares the lifetime and shared-reference behaviour of _functionsCard, including the VEM
        /// requirement and expanded start. Instead of one row per field it holds a single DataTable
        /// row, and the card label and that row's label use the same Pcid value. Children is again
        /// an empty array, not null.
        /// </summary>
        private readonly StandardCardConfigModel _qualificationsCard = new StandardCardConfigModel
        {
            Name = "Qualifications",
            Container = Container.Resource,
            RequiredFeatures = "VEM",
            LabelConfig = new ContentModel
            {
                Pcid = 98185
            },
            Minimized = false,
            Children = new StandardCardConfigModel[]
            {

            },
            Rows = new StandardCardFieldConfigModel[]
            {
                new StandardCardFieldConfigModel
                {
                    // The row leaves MetadataField and FieldName unset. What it shows is named
                    // instead by DataTable.DataSource, QualificationsData, and by the headers
                    // listed below, one per column.
                    LabelConfig = new ContentModel
                    {
                        Pcid = 98185
                    },
                    FieldType = FieldTypeEnum.DataTable,
                    DataTable = new DataTableModel
                    {
                        DataSource = "QualificationsData",
                        Headers = new DataTableHeaderModel[]
                        {
                            new DataTableHeaderModel
                            {
                                // Five columns, each with an explicit Alignment and DataType:
                                // three left-aligned strings, a right-aligned Quantity for
                                // yearsExperience, and a right-aligned Date for lastUsed.
                                // yearsExperience is the only header that sets Precision (1). The
                                // first four each take Width 25%, which adds up to 100% (4 × 25).
                                // lastUsed sets no Width and is the only header here that marks
                                // PrimaryColumn false. Value holds each column's key string, such
                                // as skillCategory.
                                Alignment = DataTableColumnAlignmentEnum.Left,
                                DataType = DataTableColumnDataTypeEnum.String,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 90309
                                },
                                Value = "skillCategory",
                                Width = "25%"
                            },
                            new DataTableHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Left,
                                DataType = DataTableColumnDataTypeEnum.String,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 63310
                                },
                                Value = "skill",
                                Width = "25%"
                            },

                            new DataTableHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Left,
                                DataType = DataTableColumnDataTypeEnum.String,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 63311
                                },
                                Value = "competency",
                                Width = "25%"
                            },
                            new DataTableHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Right,
                                DataType = DataTableColumnDataTypeEnum.Quantity,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 90953
                                },
                                Precision = 1,
                                Value = "yearsExperience",
                                Width = "25%"
                            },
                            new DataTableHeaderModel
                            {
                                Alignment = DataTableColumnAlignmentEnum.Right,
                                DataType = DataTableColumnDataTypeEnum.Date,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66266
                                },
                                PrimaryColumn = false,
                                Value = "lastUsed"
                            }
                        }
                    }
                }
            }
        };

        /// <summary>
        /// Unlike the two cards above, it sets no RequiredFeatures and starts collapsed (Minimized
        /// true). It is the only field-held card with an Actions list, and it has the same
        /// once-per-instance lifetime as the others.
        /// </summary>
        private readonly StandardCardConfigModel _recordHistoryInformationCard = new StandardCardConfigModel
        {
            Name = "RecordHistory",
            Container = Container.Resource,
            LabelConfig = new ContentModel
            {
                Pcid = 66075
            },
            Minimized = true,
            Actions = new ActionConfigModel[]
            {
                new ActionConfigModel
                {
                    // One Link action. Args maps select to resource.id. Link names a menu item by
                    // a fixed Guid and the key RESOURCEHISTORY, rendered in an IFrame at a legacy
                    // .aspx report path whose query string is view=view. The link carries its own
                    // RequiredFeatures value, VRO, which is separate from the VEM strings set on
                    // other cards. It also sets LaunchInNewWindow, CloseNavDrawer and
                    // RequiresCognos to false and Legacy to true.
                    ActionType = ActionType.Link,
                    LabelConfig = new ContentModel
                    {
                        Pcid = 66076
                    },
                    Args= new System.Collections.Generic.Dictionary<string, string>()
                    {
                        { "select", "resource.id" }
                    },
                    Link = new MenuItemModel
                    {
                        Id = new System.Guid("8a768b15-663a-4ee3-8d8b-0b4c94dad319"),
                        Key = "RESOURCEHISTORY",
                        LaunchInNewWindow = false,
                        Name = "",
                        Order = -1,
                        CloseNavDrawer = false,
                        RenderTarget = RenderTarget.IFrame,
                        Path = "/Reports/rpResourceHistory.aspx?view=view",
                        RequiresCognos = false,
                        RequiredFeatures = "VRO",
                        Legacy = true,
                        Section = ""
                    }

                }
            },
            Rows = new StandardCardFieldConfigModel[]
            {
                new StandardCardFieldConfigModel
                {
                    // Four rows: updatedBy and createdBy as List fields, and updatedOn and
                    // createdOn as Date fields in LongDate format. Here MetadataField and
                    // FieldName are the same string on each row, unlike the Functions and General
                    // cards.
                    MetadataField = "updatedBy",
                    FieldName = "updatedBy",
                    FieldType = FieldTypeEnum.List,
                    LabelConfig = new ContentModel
                    {
                        Pcid = 64475
                    }
                },
                new StandardCardFieldConfigModel
                {
                    MetadataField = "updatedOn",
                    FieldName = "updatedOn",
                    FieldType = FieldTypeEnum.Date,
                    DateFormat = DateFormatEnum.LongDate,
                    LabelConfig = new ContentModel
                    {
                        Pcid = 70272
                    }
                },
                new StandardCardFieldConfigModel
                {
                    MetadataField = "createdBy",
                    FieldName = "createdBy",
                    FieldType = FieldTypeEnum.List,
                    LabelConfig = new ContentModel
                    {
                        Pcid = 64466
                    }
                },
                new StandardCardFieldConfigModel
                {
                    MetadataField = "createdOn",
                    FieldName = "createdOn",
                    FieldType = FieldTypeEnum.Date,
                    DateFormat = DateFormatEnum.LongDate,
                    LabelConfig = new ContentModel
                    {
                        Pcid = 76112
                    }
                }
            },
            Children = new StandardCardConfigModel[]
            {

            }
        };
        
        
        /// <summary>
        /// Placed in the model's Summary slot rather than in either column, so the null filtering
        /// in Get never touches it. It has a Blob picture field named picture and three rows of
        /// three items each. It sets no Container, RequiredFeatures or Minimized, unlike the
        /// standard cards.
        /// </summary>
        private readonly SummaryCardConfigModel _summaryCard = new SummaryCardConfigModel
        {
            Name = "Summary",
            Picture = new SummaryCardPictureModel
            {
                FieldName = "picture",
                FieldType = FieldTypeEnum.Blob
            },
            Rows = new SummaryCardRowModel[]
            {
                new SummaryCardRowModel
                {
                    // First row: each item shows an icon with IsMdIcon true, taken from the Icons
                    // paths Circle, AccountOutline and City. Only the first item names a field.
                    // The other two carry a ContentModel label but no FieldName or MetadataField.
                    Items = new SummaryCardItemModel[]
                    {
                        new SummaryCardItemModel
                        {
                            // mockOnlineStatus is a String field shown with the Circle icon and no
                            // label. No item in this row sets a MetadataField, while every item in
                            // the next two rows sets one.
                            FieldName = "mockOnlineStatus",
                            FieldType = FieldTypeEnum.String,
                            Image = new ImageInfoModel
                            {
                                IsMdIcon = true,
                                Path = Icons.Circle,
                            },
                        },
                        new SummaryCardItemModel
                        {
                            FieldType = FieldTypeEnum.String,
                            Image = new ImageInfoModel
                            {
                                IsMdIcon = true,
                                Path = Icons.AccountOutline,
                            },
                            LabelConfig = new ContentModel
                            {
                                Pcid = 66359
                            }
                        },
                        new SummaryCardItemModel
                        {
                            FieldType = FieldTypeEnum.String,
                            Image = new ImageInfoModel
                            {
                                IsMdIcon = true,
                                Path = Icons.City,
                            },
                            LabelConfig = new ContentModel
                            {
                                Pcid = 66362
                            }
                        }
                    }
                },
                new SummaryCardRowModel
                {
                    Items = new SummaryCardItemModel[]
                    {
                        new SummaryCardItemModel
                        {
                            // Second row: resource name, resource type and workgroup, each tying a
                            // dotted FieldName path such as resource.name to a short MetadataField
                            // key. The three items use three kinds of label: none, a FormatModel
                            // with a Pcid and one substitution, and a bare DefinitionModel naming
                            // the Workgroup singular title. LabelConfig therefore accepts
                            // ContentModel, FormatModel and DefinitionModel alike.
                            FieldName = "resource.name",
                            FieldType = FieldTypeEnum.String,
                            MetadataField = "Name"
                        },
                        new SummaryCardItemModel
                        {
                            FieldName = "resourceType.name",
                            FieldType = FieldTypeEnum.String,
                            LabelConfig = new FormatModel
                            {
                                Pcid = 66361,
                                Substitutions = new LabelModel[]{ new DefinitionModel {
                                // The substitution is a DefinitionModel that asks for the
                                // SingularTitle of Resource. Substitutions is typed LabelModel[],
                                // so any label model convertible to LabelModel can be placed in
                                // it.
                                TitleDefinitionType = "SingularTitle",
                                Item = "Resource"
                            } }
                            },
                            MetadataField = "Type"
                        },
                        new SummaryCardItemModel
                        {
                            FieldName = "workgroup.name",
                            FieldType = FieldTypeEnum.String,
                            LabelConfig = new DefinitionModel
                            {
                                TitleDefinitionType = "SingularTitle",
                                Item = "Workgroup"
                            },
                            MetadataField = "Workgroup"
                        }
                    }
                },
                new SummaryCardRowModel
                {
                    Items = new SummaryCardItemModel[]
                    {
                        new SummaryCardItemModel
                        {
                            // Third row: job title, reports-to and global workgroup. jobTitle has
                            // no label. reportsTo is a List field with a ContentModel label.
                            // globalWorkgroup.name takes a DefinitionModel label for
                            // GlobalWorkgroup, like the workgroup item above.
                            FieldName = "jobTitle",
                            FieldType = FieldTypeEnum.String,
                            MetadataField = "Title"
                        },
                        new SummaryCardItemModel
                        {
                            FieldName = "reportsTo",
                            FieldType = FieldTypeEnum.List,
                            LabelConfig = new ContentModel
                            {
                                Pcid = 66360
                            },
                            MetadataField = "ReportsTo"
                        },
                        new SummaryCardItemModel
                        {
                            FieldName = "globalWorkgroup.name",
                            FieldType = FieldTypeEnum.String,
                            LabelConfig = new DefinitionModel
                            {
                                TitleDefinitionType = "SingularTitle",
                                Item = "GlobalWorkgroup"
                            },
                            MetadataField = "GlobalWorkgroup"
                        }
                    }
                }
            }
        };
        /// <summary>
        /// Builds new column arrays on every call but reuses the four field-held card objects, so
        /// repeated calls return fresh outer arrays that share those cards. Cards is a jagged array
        /// whose first element is the left column list and whose second is the right column list.
        /// Reordering those two lines swaps which list comes first.
        /// </summary>
        public ProfileConfigurationModel Get()
        {
            // Left column in order: General (rebuilt each call), Functions, the
            // configurable-fields card from the inherited helper with Container.Resource and the
            // RESPCON key, then Record History. The array's element type is inferred from these
            // entries, so a new entry must share a common type with them or be cast.
            var leftColumnCards = new[]
            {
                GeneralCard(),
                _functionsCard,
                GetConfigurableFieldsCard(Container.Resource, "RESPCON"),
                _recordHistoryInformationCard
            };

            // Right column in order: Qualifications, Project History (rebuilt each call), then the
            // related-knowledge, team-folders and related-reports cards from inherited helpers.
            // The explicit CardConfigModel[] type lets entries of any type convertible to
            // CardConfigModel sit together.
            var rightColumnCards = new CardConfigModel[]
            {
                _qualificationsCard,
                GetProjectHistoryCard(),
                GetProfileRelatedKnowledgeCard(Container.Resource),
                GetProfileTeamFoldersCard(Container.Resource),
                GetProfileRelatedReports(Container.Resource)
            };

            // Nulls are removed with Where before ToArray, and the remaining cards keep their
            // order. For example, if the third of the five right-column entries were null, that
            // column would come out with four cards: Qualifications, Project History, team
            // folders, related reports. A column whose entries were all null becomes an empty
            // array, not null. Summary always refers to the same _summaryCard object.
            return new ProfileConfigurationModel
            {
                LabelConfig = new FormatModel
                {
                    Pcid = 66265,
                    Substitutions =  new LabelModel[]{ new DefinitionModel
                    {
                        // The page label formats its Pcid with a Resource SingularTitle
                        // substitution. The Type summary item, the General card's number row and
                        // its first child section use the same pattern.
                        TitleDefinitionType = "SingularTitle",
                        Item = "Resource"
                    } }
                },
                Cards = new CardConfigModel[][]
                {
                    leftColumnCards.Where(x => x != null).ToArray(),
                    rightColumnCards.Where(x => x != null).ToArray()
                },
                Summary = _summaryCard
            };
        }

        /// <summary>
        /// Returns a new card on each call, so unlike the field-held cards, changes made to one
        /// result do not reach the next. Its Rows and its two Children describe overlapping fields.
        /// UdfSectionId ties it to the RESPDEF key, which is separate from the RESPCON key passed
        /// to the configurable-fields helper in Get.
        /// </summary>
        private StandardCardConfigModel GeneralCard()
        {
            // Card-level settings match the Functions and Qualifications cards: VEM required,
            // Container.Resource, and expanded (Minimized false). It is the only card in this
            // class that sets a UdfSectionId.
            var formConfig = new StandardCardConfigModel
            {
                Name = "General",
                RequiredFeatures = "VEM",
                Container = Container.Resource,
                LabelConfig = new ContentModel
                {
                    Pcid = 67018
                },
                Minimized = false,
                Rows = new StandardCardFieldConfigModel[]
                {
                    new StandardCardFieldConfigModel
                    {
                        // Seven top-level rows. The first is the resource number, labelled by a
                        // format with a Resource SingularTitle substitution. The six that follow
                        // all set CardColumnVisibility to WidthRestricted. Those six (time zone,
                        // job title, location, office phone, extension and mobile) reappear in the
                        // child sections below with the same MetadataField, FieldName, FieldType
                        // and Pcid but without that visibility setting. Editing one copy leaves
                        // the other as it was.
                        MetadataField = "Number",
                        FieldName = "userDefinedResourceId",
                        FieldType = FieldTypeEnum.String,
                        LabelConfig = new FormatModel
                        {
                            Pcid = 66366,
                            Substitutions = new LabelModel[]{ new DefinitionModel
                            {
                                TitleDefinitionType = "SingularTitle",
                                Item = "Resource"
                            } }
                        }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "TimeZone",
                        FieldName = "timeZone",
                        FieldType = FieldTypeEnum.List,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 66368
                        },
                        CardColumnVisibility = CardColumnVisibilityEnum.WidthRestricted
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "Title",
                        FieldName = "jobTitle",
                        FieldType = FieldTypeEnum.String,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 66372
                        },
                        CardColumnVisibility = CardColumnVisibilityEnum.WidthRestricted
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "AddressLocation",
                        FieldName = "location",
                        FieldType = FieldTypeEnum.List,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 66373
                        },
                        CardColumnVisibility = CardColumnVisibilityEnum.WidthRestricted
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "OfficePh",
                        FieldName = "officePhoneNumber",
                        FieldType = FieldTypeEnum.String,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 66378
                        },
                        CardColumnVisibility = CardColumnVisibilityEnum.WidthRestricted
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "OfficeExt",
                        FieldName = "officePhoneNumberExtension",
                        FieldType = FieldTypeEnum.String,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 66379
                        },
                        CardColumnVisibility = CardColumnVisibilityEnum.WidthRestricted
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "Cell",
                        FieldName = "mobilePhoneNumber",
                        FieldType = FieldTypeEnum.String,
                        LabelConfig = new ContentModel
                        {
                            Pcid = 66380
                        },
                        CardColumnVisibility = CardColumnVisibilityEnum.WidthRestricted
                    }
                },
                Children = new StandardCardConfigModel[]
                {
                    new StandardCardConfigModel
                    {
                        // Two child cards, with no Name, Container or RequiredFeatures of their
                        // own. The first is labelled by a format with a Resource SingularTitle
                        // substitution and holds time zone plus the day start and end times.
                        LabelConfig = new FormatModel
                        {
                            Pcid = 66367,
                            Substitutions = new LabelModel[]{ new DefinitionModel
                            {
                                TitleDefinitionType = "SingularTitle",
                                Item = "Resource"
                            } }
                        },
                        Rows = new StandardCardFieldConfigModel[]
                        {
                            new StandardCardFieldConfigModel
                            {
                                // Time zone appears here and again among the top rows. The day
                                // start and end rows that follow are Date fields in Short_Time
                                // format, unlike the Short_Date and LongDate formats used
                                // elsewhere in this class.
                                MetadataField = "TimeZone",
                                FieldName = "timeZone",
                                FieldType = FieldTypeEnum.List,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66368
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "DayStartTime",
                                FieldName = "dayStartTime",
                                FieldType = FieldTypeEnum.Date,
                                DateFormat = DateFormatEnum.Short_Time,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66369
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "DayEndTime",
                                FieldName = "dayEndTime",
                                FieldType = FieldTypeEnum.Date,
                                DateFormat = DateFormatEnum.Short_Time,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66370
                                }
                            }
                        }
                    },
                    new StandardCardConfigModel
                    {
                        LabelConfig = new ContentModel
                        {
                            Pcid = 66371
                        },
                        Rows = new StandardCardFieldConfigModel[]
                        {
                            new StandardCardFieldConfigModel
                            {
                                // The second child, with a plain ContentModel label, holds eleven
                                // rows: job title, location, street address, city, province,
                                // country, postal code, office phone, extension, mobile and fax.
                                // Location, province and country are List fields; the rest are
                                // String fields.
                                MetadataField = "Title",
                                FieldName = "jobTitle",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66372
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "AddressLocation",
                                FieldName = "location",
                                FieldType = FieldTypeEnum.List,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66373
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "Address",
                                FieldName = "address",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66374
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "City",
                                FieldName = "city",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66375
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "Prov",
                                FieldName = "province",
                                FieldType = FieldTypeEnum.List,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66376
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "Country",
                                FieldName = "country",
                                FieldType = FieldTypeEnum.List,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 76100
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "Postal",
                                FieldName = "postalCode",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66377
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "OfficePh",
                                FieldName = "officePhoneNumber",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66378
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "OfficeExt",
                                FieldName = "officePhoneNumberExtension",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66379
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "Cell",
                                FieldName = "mobilePhoneNumber",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66380
                                }
                            },
                            new StandardCardFieldConfigModel
                            {
                                MetadataField = "Fax",
                                FieldName = "faxNumber",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new ContentModel
                                {
                                    Pcid = 66381
                                }
                            }
                        }
                    }
                },
                UdfSectionId = "RESPDEF"
            };

            // The card is returned exactly as built. GeneralCard reads no instance state, so every
            // call yields an equal but separate object.
            return formConfig;
        }
         
        /// <summary>
        /// Like GeneralCard, it builds a new object on each call and reads no instance state. The
        /// card requires VEM and starts collapsed (Minimized true).
        /// </summary>
        private StandardCardConfigModel GetProjectHistoryCard()
        {
            // Children is an empty array, not null, matching the other standard cards here. Rows
            // holds a single element, the data table, whose label shares the card's Pcid value,
            // the same arrangement as Qualifications.
            return  new StandardCardConfigModel
            {
                Name = "ProjectHistory",
                RequiredFeatures = "VEM",
                Container = Container.Resource,
                LabelConfig = new ContentModel
                {
                    Pcid = 66391
                },
                Minimized = true,
                Children = new StandardCardConfigModel[] {},
                Rows = new StandardCardFieldConfigModel[] {

                    new StandardCardFieldConfigModel
                    {
                        // The row names no field; its content comes from the ProjectHistoryData
                        // source, described by the eleven headers below.
                        FieldType = FieldTypeEnum.DataTable,
                        LabelConfig =  new ContentModel
                        {
                            Pcid = 66391
                        },
                        DataTable = new DataTableModel
                        {
                            DataSource = "ProjectHistoryData",
                            Headers = new DataTableHeaderModel[]
                            {
                                new DataTableHeaderModel
                                {
                                    // Eleven columns in order: customer, industryType, project,
                                    // projectType, projectStatus, projectValue, currency.id,
                                    // billable, lastActivity, billingRole and function. Only three
                                    // set Alignment (projectValue right, billable center,
                                    // lastActivity right), so the rest keep the header model's
                                    // default. None sets Width, unlike the Qualifications table.
                                    // PrimaryColumn false is set on five of them (projectValue,
                                    // currency.id, billable, lastActivity and function) and left
                                    // unset on the other six.
                                    DataType = DataTableColumnDataTypeEnum.String,
                                    LabelConfig = new ContentModel
                                    {
                                        Pcid = 66392
                                    },
                                    Value = "customer"
                                },
                                new DataTableHeaderModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.String,
                                    LabelConfig = new ContentModel
                                    {
                                        Pcid = 66393
                                    },
                                    Value = "industryType"
                                },
                                new DataTableHeaderModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.String,
                                    LabelConfig = new ContentModel
                                    {
                                        Pcid = 66394
                                    },
                                    Value = "project"
                                },
                                new DataTableHeaderModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.String,
                                    LabelConfig = new ContentModel
                                    {
                                        Pcid = 66395
                                    },
                                    Value = "projectType"
                                },
                                new DataTableHeaderModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.String,
                                    LabelConfig = new ContentModel
                                    {
                                        Pcid = 66396
                                    },
                                    Value = "projectStatus"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Quantity,
                                    LabelConfig = new ContentModel
                                    {
                                        Pcid = 66397
                                    },
                                    Value = "projectValue",
                                    PrimaryColumn = false
                                },
                                new DataTableHeaderModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.Currency,
                                    LabelConfig = new ContentModel
                                    {
                                        Pcid = 92019
                                    },
                                    Value = "currency.id",
                                    PrimaryColumn = false
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Center,
                                    DataType = DataTableColumnDataTypeEnum.Boolean,
                                    LabelConfig = new ContentModel
                                    {
                                        Pcid = 66398
                                    },
                                    Value = "billable",
                                    PrimaryColumn = false
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.Date,
                                    LabelConfig = new ContentModel
                                    {
                                        Pcid = 66399
                                    },
                                    Value = "lastActivity",
                                    PrimaryColumn = false
                                },
                                new DataTableHeaderModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.String,
                                    LabelConfig = new ContentModel
                                    {
                                        Pcid = 66400
                                    },
                                    Value = "billingRole"
                                },
                                new DataTableHeaderModel
                                {
                                    DataType = DataTableColumnDataTypeEnum.String,
                                    LabelConfig = new ContentModel
                                    {
                                        Pcid = 66401
                                    },
                                    Value = "function",
                                    PrimaryColumn = false
                                }
                            }
                        }
                    }
                }
            };
        }
    }
}
