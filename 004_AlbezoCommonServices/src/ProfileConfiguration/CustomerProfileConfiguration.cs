/*
 * Builds the customer profile page layout as a ProfileConfigurationModel: a title label, two
 * columns of cards, and a separate summary card. The constructor creates the customer-specific
 * cards once and keeps them in readonly fields. Get then places those cards in a fixed order,
 * mixes in cards produced by helpers inherited from BaseProfileConfiguration, drops any null
 * entries, and returns a new model. Nothing is reassigned after construction. The stored cards are
 * the same object instances in every model that Get returns, so a change made to one of them
 * through a result also shows up in later results.
 */
using Albezo.WebApi.Models.Shell;
using System;
using System.Collections.Generic;
using System.Linq;
using Albezo.CommonServices.ProfileConfiguration.Metadata;

namespace Albezo.CommonServices.ProfileConfiguration
{
    /// <summary>
    /// Satisfies IProfileConfiguration through Get. The base class supplies the cards for related
    /// items that take a Container, and this class supplies the cards specific to customers. The
    /// only state is the ten card fields filled by the constructor.
    /// </summary>
    public class CustomerProfileConfiguration : BaseProfileConfiguration, IProfileConfiguration
    {
        /// <summary>
        /// Only the base-class helper calls in Get use this. Each card built in the constructor
        /// sets Container.CompanyCode itself, so changing this constant does not move those cards.
        /// </summary>
        private const Container ParentContainer = Container.CompanyCode;

        /// <summary>
        /// Each card field is assigned once in the constructor and never changed, so Get only reads
        /// them and no call order beyond construction is needed. They are declared alphabetically;
        /// their display order comes from the lists in Get, not from this order.
        /// </summary>
        private readonly StandardCardConfigModel _accountInformationCard;
        private readonly StandardCardConfigModel _addressesCard;
        private readonly StandardCardConfigModel _contactsCard;
        private readonly StandardCardConfigModel _generalCard;
        private readonly StandardCardConfigModel _phoneNumbersCard;
        /// <summary>
        /// This is the only card of list type here. Its content comes from an item template
        /// repeated per entry rather than from fixed rows, so it is typed ListCardConfigModel
        /// instead of StandardCardConfigModel.
        /// </summary>
        private readonly ListCardConfigModel _productSlaCard;
        private readonly StandardCardConfigModel _recordHistoryInformationCard;
        /// <summary>
        /// Holds a card whose only content setting is a UdfSectionId. Get places it directly after
        /// the base class's related contracts card in the second column.
        /// </summary>
        private readonly StandardCardConfigModel _relatedContractsCardUdf;
        private readonly StandardCardConfigModel _salesStatusHistoryCard;
        /// <summary>
        /// The summary card never enters either column. Get assigns it to the model's Summary
        /// property, which is why it has its own type and sets no Container.
        /// </summary>
        private readonly SummaryCardConfigModel _summaryCard;

        /// <summary>
        /// Puts two lists together in display order and turns each into one inner array of Cards:
        /// index 0 is the first column and index 1 is the second. The base helpers are called on
        /// every invocation, while the stored fields are reused as they are. Null entries are
        /// filtered out before the arrays are built, so a column can come out shorter than its list
        /// but never contains a null slot.
        /// </summary>
        public ProfileConfigurationModel Get()
        {
            // There are eight entries. All are stored fields except the configurable fields card,
            // which the base class builds from ParentContainer and the code "CUSPCON". For
            // example, if that helper returns null, the Where in the return statement leaves seven
            // cards, and the record history card moves from index 7 to index 6.
            var firstColumnCards = new List<CardConfigModel>
            {
                _generalCard,
                _addressesCard,
                _phoneNumbersCard,
                _accountInformationCard,
                _salesStatusHistoryCard,
                _contactsCard,
                GetConfigurableFieldsCard(ParentContainer, "CUSPCON"),
                _recordHistoryInformationCard
            };

            // There are ten entries. Eight come from base helpers, each given ParentContainer. Two
            // are stored fields: the related contracts UDF card sits right after the base related
            // contracts card, and the product SLA card sits between the requests card and the team
            // folders card. Moving an entry in this list moves the card on the page.
            var secondColumnCards = new List<CardConfigModel>
            {
                GetProfileRelatedOpportunitiesCard(ParentContainer),
                GetProfileRelatedContractsCard(ParentContainer),
                _relatedContractsCardUdf,
                GetProfileRelatedProjectsCard(ParentContainer),
                GetProfileRelatedInvoices(ParentContainer),
                GetProfileRelatedKnowledgeCard(ParentContainer),
                GetProfileRelatedRequests(ParentContainer),
                _productSlaCard,
                GetProfileTeamFoldersCard(ParentContainer),
                GetProfileRelatedReports(ParentContainer)
            };

            // The title label is format 66139 with one substitution, the singular title definition
            // for Customer. The General card's ID field uses the same substitution. Cards is a
            // jagged array with exactly two inner arrays, one per column, and each is filtered for
            // nulls on its own. Summary is set separately and is not filtered.
            return new ProfileConfigurationModel
            {
                LabelConfig = new FormatModel
                {
                    Pcid = 66139,
                    Substitutions = new LabelModel[] { new DefinitionModel { TitleDefinitionType = "SingularTitle", Item = "Customer" } }
                },
                Cards = new CardConfigModel[][]
                {
                    firstColumnCards.Where(x => x != null).ToArray(),
                    secondColumnCards.Where(x => x != null).ToArray()
                },
                Summary = _summaryCard
            };
        }

        /// <summary>
        /// Builds all ten cards. None of them refers to another, so the order of these assignments
        /// does not matter. Nine cards set Container.CompanyCode directly rather than reading
        /// ParentContainer. Leaf sections get Array.Empty for Children instead of null, so code
        /// that walks Children can iterate without a null check.
        /// </summary>
        public CustomerProfileConfiguration()
        {
            // The account information card has nine top-level rows, two child sections, and
            // UdfSectionId "CUSPCLM". Four other places carry their own section code: General
            // "CUSPDEF", Contacts "CUSPCOP", the related contracts UDF card "CUSPREI", and the
            // configurable fields helper call in Get "CUSPCON". The card starts expanded, with
            // Minimized false.
            _accountInformationCard = new StandardCardConfigModel()
            {
                Name = "AccountInformation",
                Container = Container.CompanyCode,
                LabelConfig = new ContentModel { Pcid = 64101 },
                Minimized = false,
                Rows = new StandardCardFieldConfigModel[]
                {
                    new StandardCardFieldConfigModel()
                    {
                        // Four rows set SecondColumnOnly: Campaign, Telemarketer, SalesRep and
                        // Description. The other five leave CardColumnVisibility unset.
                        // SalesRegion, IndustryType, AnnualRevenue and Employees share format
                        // 90898 and differ only in the Item of their Customer definition
                        // substitution. Every row except Description uses EntityLink. Description
                        // is a TextArea with SupportLineBreak turned on.
                        MetadataField = Customer.CampaignId,
                        FieldName = "Campaign",
                        FieldType = FieldTypeEnum.EntityLink,
                        LabelConfig = new ContentModel { Pcid = 63230 },
                        CardColumnVisibility = CardColumnVisibilityEnum.SecondColumnOnly
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.AcctMgrId, 
                        FieldName = "AccountManager", 
                        FieldType = FieldTypeEnum.EntityLink,
                        LabelConfig = new ContentModel { Pcid = 60091 }
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.TeleMktrId, 
                        FieldName = "Telemarketer", 
                        FieldType = FieldTypeEnum.EntityLink, 
                        LabelConfig = new ContentModel { Pcid = 60093 }, 
                        CardColumnVisibility= CardColumnVisibilityEnum.SecondColumnOnly 
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.SalesRepId,
                        FieldName = "SalesRep",
                        FieldType = FieldTypeEnum.EntityLink,
                        LabelConfig = new ContentModel { Pcid = 60095 },
                        CardColumnVisibility = CardColumnVisibilityEnum.SecondColumnOnly
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.SalesRegion,
                        FieldName = "SalesRegion",
                        FieldType = FieldTypeEnum.EntityLink,
                        LabelConfig = new FormatModel
                        {
                            Pcid = 90898,
                            Substitutions = new LabelModel[] { new DefinitionModel {TitleDefinitionType = "Customer", Item = "SalesRegion"} }
                        }
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.IndustryType,
                        FieldName = "IndustryType",
                        FieldType = FieldTypeEnum.EntityLink,
                        LabelConfig = new FormatModel 
                        {
                            Pcid = 90898,
                            Substitutions = new LabelModel[] { new DefinitionModel {TitleDefinitionType = "Customer", Item = "IndustryType"} }
                        }
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.AnnualRevenue,
                        FieldName = "AnnualRevenue",
                        FieldType = FieldTypeEnum.EntityLink,
                        LabelConfig = new FormatModel {
                            Pcid = 90898,
                            Substitutions = new LabelModel[] { new DefinitionModel {TitleDefinitionType = "Customer", Item = "AnnualRevenue"} }
                        }
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.Employees,
                        FieldName = "Employees",
                        FieldType = FieldTypeEnum.EntityLink,
                        LabelConfig = new FormatModel {
                            Pcid = 90898,
                            Substitutions = new LabelModel[] { new DefinitionModel {TitleDefinitionType = "Customer", Item = "Employees"} }
                        }
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.Description,
                        FieldName = "Description",
                        FieldType = FieldTypeEnum.TextArea,
                        LabelConfig = new ContentModel { Pcid = 66095 },
                        SupportLineBreak = true,
                        CardColumnVisibility = CardColumnVisibilityEnum.SecondColumnOnly
                    }
                },
                Children = new StandardCardConfigModel[]
                {
                    new StandardCardConfigModel()
                    {
                        // The first child section has label 66093 and three rows: a switch for
                        // TaxExempt, a text field for its ID, and a text field for the VAT
                        // registration number. The ID label uses the same format 90898 as above,
                        // but its substitution is a ContentModel (Pcid 86404) rather than a
                        // DefinitionModel. Empty Children ends the nesting at this level.
                        LabelConfig = new ContentModel { Pcid = 66093 },
                        Rows = new StandardCardFieldConfigModel[]
                        {
                            new StandardCardFieldConfigModel()
                            {
                                MetadataField = Customer.TaxExempt,
                                FieldName = "TaxExempt",
                                FieldType = FieldTypeEnum.SwitchCheckBox,
                                LabelConfig = new ContentModel { Pcid = 93813 }
                            },
                            new StandardCardFieldConfigModel()
                            {
                                MetadataField = Customer.TaxExemptId,
                                FieldName = "TaxExemptId",
                                FieldType = FieldTypeEnum.TextArea,
                                LabelConfig = new FormatModel {
                                    Pcid = 90898,
                                    Substitutions = new LabelModel[] { new ContentModel { Pcid = 86404 } }
                                }
                            },
                            new StandardCardFieldConfigModel()
                            {
                                MetadataField = Customer.VATRegNumber, 
                                FieldName = "VATRegNumber", 
                                FieldType = FieldTypeEnum.TextArea,
                                LabelConfig = new ContentModel { Pcid = 99335 } 
                            }
                        },
                        Children = Array.Empty<StandardCardConfigModel>()
                    },
                    new StandardCardConfigModel()
                    {
                        LabelConfig = new ContentModel { Pcid = 66094 },
                        Rows = new StandardCardFieldConfigModel[]
                        {
                            new StandardCardFieldConfigModel()
                            {
                                // The second child section has two switch rows. FieldName and
                                // MetadataField are independent values here: Customer.Survey pairs
                                // with "SurveyEnabled" and Customer.ReportCard pairs with
                                // "AllowReportCard". Renaming one of them does not change the
                                // other.
                                MetadataField = Customer.Survey,
                                FieldName = "SurveyEnabled",
                                FieldType = FieldTypeEnum.SwitchCheckBox,
                                LabelConfig = new ContentModel { Pcid = 91525 }
                            },
                            new StandardCardFieldConfigModel()
                            {
                                MetadataField = Customer.ReportCard, 
                                FieldName = "AllowReportCard", 
                                FieldType =  FieldTypeEnum.SwitchCheckBox,
                                LabelConfig = new ContentModel { Pcid = 91526 }
                            }
                        },
                        Children = Array.Empty<StandardCardConfigModel>()
                    }
                },
                UdfSectionId = "CUSPCLM"
            };

            // The addresses card has two top-level rows, the website and the main address, plus
            // three child sections, one each for the main, billing and shipping address. The main
            // address appears twice: at top level with FirstColumnOnly, and again as the first row
            // of the Address1 child, where it has no visibility setting.
            _addressesCard = new StandardCardConfigModel()
            {
                Name = "Addresses",
                Container = Container.CompanyCode,
                LabelConfig = new ContentModel { Pcid = 73004 },
                Minimized = false,
                Rows = new StandardCardFieldConfigModel[]
                {
                    new StandardCardFieldConfigModel()
                    {
                        // The website row's link action leaves Link.Path empty and sets
                        // UsePathOverride with PathOverride "WebSite", the same string as this
                        // row's FieldName. The link carries a fixed Guid and the Key
                        // "CUSTOMERWEBSITE". It asks for a new window twice, through
                        // LaunchInNewWindow and RenderTarget.NewWindow, and sets window features
                        // of 650 by 400 with Fullscreen true.
                        MetadataField = Customer.WebSite,
                        FieldName = "WebSite" ,
                        FieldType = FieldTypeEnum.TextArea,
                        LabelConfig = new ContentModel { Pcid = 66083 },
                        Action = new ActionConfigModel()
                        {
                            ActionType = ActionType.Link,
                            PathOverride = "WebSite",
                            UsePathOverride = true,
                            Link = new MenuItemModel
                            {
                                Id = Guid.Parse("bfe37605-6ea1-41c1-b716-65ab9c231b94"),
                                Key = "CUSTOMERWEBSITE",
                                LaunchInNewWindow = true,
                                Name = "",
                                Order = -1,
                                CloseNavDrawer = false,
                                RenderTarget = Shared.NameValueLists.RenderTarget.NewWindow,
                                Path = "",
                                RequiresCognos = false,
                                WindowFeatures = new WindowFeatures
                                {
                                    Resizable = true,
                                    Width = 650,
                                    Height = 400,
                                    Fullscreen = true
                                },
                                Legacy = true,
                                Section = "",
                                CustomAction = true
                            },
                        }
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = AddressComponent.AddressMain,
                        FieldName = "addressMain", 
                        FieldType = FieldTypeEnum.TextArea, 
                        LabelConfig = new ContentModel { Pcid = 96349 }, 
                        SupportLineBreak = true, 
                        CardColumnVisibility = CardColumnVisibilityEnum.FirstColumnOnly 
                    }
                },
                Children = new StandardCardConfigModel[]
                {
                    new StandardCardConfigModel()
                    {
                        // All three address children follow the same pattern: an address text with
                        // line breaks, a work location group name, and a work location name. They
                        // reuse labels 96349, 93427 and 93428. Only the DefinitionModel item, the
                        // metadata constants and the FieldName prefix change. Here the mapping is
                        // Address1, AddressMain, Bus1 constants, and the "locationMain." prefix.
                        LabelConfig = new DefinitionModel { TitleDefinitionType = "Address", Item = "Address1" },
                        Rows = new StandardCardFieldConfigModel[]
                        {
                            new StandardCardFieldConfigModel()
                            {
                                // This copy of the main address row sets no CardColumnVisibility.
                                // The top-level copy is limited to the first column, so the two
                                // copies are configured independently.
                                MetadataField = AddressComponent.AddressMain, 
                                FieldName = "addressMain", 
                                FieldType = FieldTypeEnum.TextArea, 
                                LabelConfig = new ContentModel { Pcid = 96349 }, 
                                SupportLineBreak = true 
                            },
                            new StandardCardFieldConfigModel()
                            {
                                MetadataField = BusinessAddress.Bus1WorkGrp, 
                                FieldName = "locationMain.workLocationGroup.name", 
                                FieldType = FieldTypeEnum.TextArea, 
                                LabelConfig = new ContentModel { Pcid = 93427 } 
                            },
                            new StandardCardFieldConfigModel()
                            {
                                MetadataField = BusinessAddress.Bus1WorkLoc, 
                                FieldName = "locationMain.workLocation.name", 
                                FieldType = FieldTypeEnum.TextArea, 
                                LabelConfig = new ContentModel { Pcid = 93428 }
                            }
                        },
                        Children = Array.Empty<StandardCardConfigModel>()
                    },
                    new StandardCardConfigModel()
                    {
                        LabelConfig = new DefinitionModel { TitleDefinitionType = "Address", Item = "Address2" },
                        Rows = new StandardCardFieldConfigModel[] {
                            new StandardCardFieldConfigModel()
                            {
                                // For the billing section the mapping is Address2,
                                // AddressComponent.AddressBilling, the Bus2 constants, and the
                                // "locationBilling." prefix. Adding a fourth address section would
                                // mean matching all four of these values in the same way.
                                MetadataField = AddressComponent.AddressBilling,
                                FieldName = "addressBilling",
                                FieldType = FieldTypeEnum.TextArea,
                                LabelConfig = new ContentModel { Pcid = 96349 },
                                SupportLineBreak = true
                            },
                            new StandardCardFieldConfigModel()
                            {
                                MetadataField = BusinessAddress.Bus2WorkGrp,
                                FieldName = "locationBilling.workLocationGroup.name",
                                FieldType = FieldTypeEnum.TextArea,
                                LabelConfig = new ContentModel { Pcid = 93427 }
                            },
                            new StandardCardFieldConfigModel()
                            {
                                MetadataField = BusinessAddress.Bus2WorkLoc,
                                FieldName = "locationBilling.workLocation.name",
                                FieldType = FieldTypeEnum.TextArea,
                                LabelConfig = new ContentModel { Pcid = 93428 },
                            }
                        },
                        Children = Array.Empty<StandardCardConfigModel>()
                    },
                    new StandardCardConfigModel()
                    {
                        LabelConfig = new DefinitionModel { TitleDefinitionType = "Address", Item = "Address3" },
                        Rows = new StandardCardFieldConfigModel[] {
                            new StandardCardFieldConfigModel()
                            {
                                // For the shipping section the mapping is Address3,
                                // AddressComponent.AddressShipping, the Bus3 constants, and the
                                // "locationShipping." prefix. Labels are identical to the other
                                // two sections, so only the child's DefinitionModel title tells
                                // them apart.
                                MetadataField = AddressComponent.AddressShipping, 
                                FieldName = "addressShipping",
                                FieldType = FieldTypeEnum.TextArea, 
                                LabelConfig = new ContentModel { Pcid = 96349 }, 
                                SupportLineBreak = true 
                            },
                            new StandardCardFieldConfigModel()
                            {
                                MetadataField = BusinessAddress.Bus3WorkGrp,
                                FieldName = "locationShipping.workLocationGroup.name",
                                FieldType = FieldTypeEnum.TextArea,
                                LabelConfig = new ContentModel { Pcid = 93427 }
                            },
                            new StandardCardFieldConfigModel()
                            {
                                MetadataField = BusinessAddress.Bus3WorkLoc,
                                FieldName = "locationShipping.workLocation.name",
                                FieldType = FieldTypeEnum.TextArea,
                                LabelConfig = new ContentModel { Pcid = 93428 }
                            }
                        },
                        Children = Array.Empty<StandardCardConfigModel>()
                    }
                }
            };
            
            // The contacts card has RequiredFeatures "VCC", the same string the record history
            // link carries, and UdfSectionId "CUSPCOP". Its single row holds a DataTable instead
            // of a MetadataField or FieldName. Children is empty.
            _contactsCard = new StandardCardConfigModel()
            {
                Name = "Contacts",
                Container = Container.CompanyCode,
                LabelConfig = new ContentModel { Pcid = 66099 },
                Minimized = false,
                Children = Array.Empty<StandardCardConfigModel>(),
                RequiredFeatures = "VCC",
                Rows = new StandardCardFieldConfigModel[]
                {
                    new StandardCardFieldConfigModel()
                    {
                        // The row label repeats the card's own Pcid 66099. The table reads from
                        // the data source named "ContactData" and defines seven columns, in the
                        // order given by the Headers array.
                        LabelConfig = new ContentModel { Pcid = 66099 },
                        DataTable = new DataTableModel
                        {
                            DataSource = "ContactData",
                            Headers = new DataTableHeaderModel[] 
                            { 
                                new DataTableHeaderModel 
                                {
                                    // Each header's Value is the column key: contact, title,
                                    // email, businessPhone, reference, contactType and lastAccess.
                                    // The first four set PrimaryColumn true and the last three
                                    // false. Title, email and businessPhone each take "20%" width,
                                    // 60% in total, while the other four set no width. Only
                                    // lastAccess is right-aligned, and it is typed DateTime with
                                    // no DateFormat. The email column's link prefixes the "email"
                                    // value with the mailto: URI scheme and opens in the current
                                    // window.
                                    Alignment = DataTableColumnAlignmentEnum.Normal,
                                    DataType = DataTableColumnDataTypeEnum.Text,
                                    LabelConfig = new ContentModel { Pcid = 92050 },
                                    PrimaryColumn = true,
                                    Value = "contact"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Normal,
                                    DataType = DataTableColumnDataTypeEnum.Html,
                                    LabelConfig = new ContentModel { Pcid = 97032 },
                                    Value = "title",
                                    PrimaryColumn = true,
                                    Width = "20%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Normal,
                                    DataType = DataTableColumnDataTypeEnum.Html,
                                    LabelConfig = new ContentModel { Pcid = 92346 },
                                    Value = "email",
                                    Action = new ActionConfigModel
                                    {
                                        ActionType = ActionType.Link,
                                        PathOverride = "email",
                                        PrefixPathOverride = "mailto:",
                                        UsePathOverride = true,
                                        Link = new MenuItemModel
                                        {
                                            LaunchInNewWindow = false,
                                            Name = "",
                                            Order = -1,
                                            CloseNavDrawer = false,
                                            RenderTarget = Shared.NameValueLists.RenderTarget.CurrentWindow,
                                            CustomAction = true,
                                            Path = "",
                                            Section = "",
                                        }
                                    },
                                    
                                    PrimaryColumn = true,
                                    Width = "20%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Normal,
                                    DataType = DataTableColumnDataTypeEnum.Html,
                                    LabelConfig = new ContentModel { Pcid = 92345 },
                                    Value = "businessPhone",
                                    PrimaryColumn = true,
                                    Width = "20%"
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Normal,
                                    DataType = DataTableColumnDataTypeEnum.Text,
                                    LabelConfig = new ContentModel { Pcid = 64021 },
                                    Value = "reference",
                                    PrimaryColumn = false,
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Normal,
                                    DataType = DataTableColumnDataTypeEnum.Text,
                                    LabelConfig = new DefinitionModel { TitleDefinitionType = "Customer", Item = "ContactType"},
                                    Value = "contactType",
                                    PrimaryColumn = false,
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Right,
                                    DataType = DataTableColumnDataTypeEnum.DateTime,
                                    LabelConfig = new ContentModel { Pcid = 64877 },
                                    Value = "lastAccess",
                                    PrimaryColumn = false,
                                }
                            }
                        }
                    }
                },
                UdfSectionId = "CUSPCOP"
            };

            // The general card has six rows and UdfSectionId "CUSPDEF". Only ParentCustomer is
            // limited to the second column. Reference and AllowEngagement are switches, and
            // AccountType, SalesStatus and ParentCustomer are entity links.
            _generalCard = new StandardCardConfigModel()
            {
                Name = "General",
                Container = Container.CompanyCode,
                LabelConfig = new ContentModel { Pcid = 60160 },
                Minimized = false,
                Rows = new StandardCardFieldConfigModel[]
                {
                    new StandardCardFieldConfigModel()
                    {
                        // The labels here build on Customer definitions. The ID uses format 60097
                        // with the singular Customer title, ParentCustomer uses format 91397 with
                        // the same substitution, and AllowEngagement uses format 90989 with the
                        // plural Engagement title. AccountType uses the shared format 90898 with a
                        // Customer definition, like the account information fields.
                        MetadataField = Customer.UserDefinedID, 
                        FieldName = "UserDefinedCustomerId", 
                        FieldType = FieldTypeEnum.TextArea,
                        LabelConfig = new FormatModel {
                            Pcid = 60097,
                            Substitutions = new LabelModel[] { new DefinitionModel {TitleDefinitionType = "SingularTitle", Item = "Customer"} }
                        }
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.AccountType,
                        FieldName = "AccountType",
                        FieldType = FieldTypeEnum.EntityLink, 
                        LabelConfig = new FormatModel {
                            Pcid = 90898,
                            Substitutions = new LabelModel[] { new DefinitionModel {TitleDefinitionType = "Customer", Item = "AccountType"} }
                        }
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.SalesStatus,
                        FieldName = "SalesStatus",
                        FieldType = FieldTypeEnum.EntityLink,
                        LabelConfig = new ContentModel { Pcid = 60085 }
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.Parent,
                        FieldName = "ParentCustomer",
                        FieldType = FieldTypeEnum.EntityLink,
                        LabelConfig = new FormatModel {
                            Pcid = 91397,
                            Substitutions = new LabelModel[] { new DefinitionModel {TitleDefinitionType = "SingularTitle", Item = "Customer"} }
                        },
                        CardColumnVisibility = CardColumnVisibilityEnum.SecondColumnOnly
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.Reference,
                        FieldName = "Reference",
                        FieldType = FieldTypeEnum.SwitchCheckBox,
                        LabelConfig = new ContentModel { Pcid = 60081 }
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.AllowEngagement,
                        FieldName = "AllowEngagement",
                        FieldType = FieldTypeEnum.SwitchCheckBox,
                        LabelConfig = new FormatModel {
                            Pcid = 90989,
                            Substitutions = new LabelModel[] { new DefinitionModel {TitleDefinitionType = "PluralTitle", Item = "Engagement"} }
                        }
                    }
                },
                Children = Array.Empty<StandardCardConfigModel>(),
                UdfSectionId = "CUSPDEF"
            };

            // The phone numbers card has eleven rows and sets neither Minimized nor UdfSectionId.
            // The first three rows (main, toll-free and fax) leave CardColumnVisibility unset. The
            // remaining eight, from other through security, are all SecondColumnOnly.
            _phoneNumbersCard = new StandardCardConfigModel()
            {
                Name = "PhoneNumbers",
                Container = Container.CompanyCode,
                LabelConfig = new ContentModel { Pcid = 70617 },
                Rows = new StandardCardFieldConfigModel[]
                {
                    new StandardCardFieldConfigModel()
                    {
                        // Each FieldName is a dotted name under "phoneNumbers." in camel case,
                        // while the MetadataField constants end in "Ph". The fax row builds its
                        // label from format 90898 with a ContentModel substitution (Pcid 74128),
                        // the same way the tax-exempt ID label is built.
                        MetadataField = Customer.MainPh, 
                        FieldName = "phoneNumbers.main", 
                        FieldType = FieldTypeEnum.TextArea,
                        LabelConfig = new ContentModel { Pcid = 66084 }
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.TollFreePh, 
                        FieldName = "phoneNumbers.tollFree", 
                        FieldType = FieldTypeEnum.TextArea,
                        LabelConfig = new ContentModel { Pcid = 70184 }
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.FaxPh,
                        FieldName = "phoneNumbers.fax",
                        FieldType = FieldTypeEnum.TextArea,
                        LabelConfig = new FormatModel
                        {
                            Pcid = 90898,
                            Substitutions = new LabelModel[] { new ContentModel { Pcid = 74128 } }
                        }
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.OtherPh, 
                        FieldName = "phoneNumbers.other", 
                        FieldType = FieldTypeEnum.TextArea,
                        LabelConfig = new ContentModel { Pcid = 66085 },
                        CardColumnVisibility = CardColumnVisibilityEnum.SecondColumnOnly
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.CustomerPh, 
                        FieldName = "phoneNumbers.customerService", 
                        FieldType = FieldTypeEnum.TextArea,
                        LabelConfig = new ContentModel { Pcid = 66086 },
                        CardColumnVisibility = CardColumnVisibilityEnum.SecondColumnOnly
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.TechSupportPh, 
                        FieldName = "phoneNumbers.technicalSupport", 
                        FieldType = FieldTypeEnum.TextArea,
                        LabelConfig = new ContentModel { Pcid = 66087 },
                        CardColumnVisibility = CardColumnVisibilityEnum.SecondColumnOnly
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.ExecutivePh, 
                        FieldName = "phoneNumbers.executiveOffice", 
                        FieldType = FieldTypeEnum.TextArea,
                        LabelConfig = new ContentModel { Pcid = 66088 },
                        CardColumnVisibility = CardColumnVisibilityEnum.SecondColumnOnly
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.HRPh, 
                        FieldName = "phoneNumbers.humanResource", 
                        FieldType = FieldTypeEnum.TextArea,
                        LabelConfig = new ContentModel { Pcid = 66089 },
                        CardColumnVisibility = CardColumnVisibilityEnum.SecondColumnOnly
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.SalesPh, 
                        FieldName = "phoneNumbers.sales", 
                        FieldType = FieldTypeEnum.TextArea,
                        LabelConfig = new ContentModel { Pcid = 66090 },
                        CardColumnVisibility = CardColumnVisibilityEnum.SecondColumnOnly
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.MarketingPh, 
                        FieldName = "phoneNumbers.marketing", 
                        FieldType = FieldTypeEnum.TextArea,
                        LabelConfig = new ContentModel { Pcid = 66091 },
                        CardColumnVisibility = CardColumnVisibilityEnum.SecondColumnOnly
                    },
                    new StandardCardFieldConfigModel()
                    {
                        MetadataField = Customer.SecurityPh, 
                        FieldName = "phoneNumbers.security", 
                        FieldType = FieldTypeEnum.TextArea,
                        LabelConfig = new ContentModel { Pcid = 66092 },
                        CardColumnVisibility = CardColumnVisibilityEnum.SecondColumnOnly
                    }
                },
                Children = Array.Empty<StandardCardConfigModel>()
            };
           
            // The product SLA card starts minimized, requires the feature string "VPR", and is
            // titled by format 65145 with the singular Product title. Item is a template applied
            // to every entry of the list: one link action plus a grid of cells.
            _productSlaCard = new ListCardConfigModel()
            {
                Name = "ProductSLA",
                Container = Container.CompanyCode,
                LabelConfig = new FormatModel
                {
                    Pcid = 65145,
                    Substitutions = new LabelModel[] { 
                        new DefinitionModel 
                        {
                            TitleDefinitionType = "SingularTitle",
                            Item = "Product"
                        }
                    }
                },
                Minimized = true,
                RequiredFeatures = "VPR",
                Item = new ListCardItemConfigModel
                {
                    Action = new ActionConfigModel
                    {
                        ActionType = ActionType.Link,
                        Args = new Dictionary<string, string>
                        {
                            { "identity", "product"}
                        },
                        Link = new MenuItemModel
                        {
                            EntityAbbreviation = "prd"
                        }
                    },
                    Cells = new ListCardCellConfigModel[][]
                    {
                        new ListCardCellConfigModel[]
                        {
                            new ListCardCellConfigModel
                            {
                                // Cells is a jagged array where the outer index is a row and the
                                // inner index is a cell. Row 0 holds product.name and expiryDate,
                                // and row 1 holds sla alone. Name and sla carry empty literal
                                // labels. The expiry date shows as ShortDate with label 66108 and
                                // tooltip 64883. The item's link sets only EntityAbbreviation
                                // "prd", with an "identity" argument of "product", and has no
                                // Path, Id or Key, unlike the other links in this class.
                                FieldName = "product.name",
                                FieldType = FieldTypeEnum.TextArea,
                                LabelConfig = new LiteralModel { Value = string.Empty }
                            },
                            new ListCardCellConfigModel
                            {
                                FieldName = "expiryDate",
                                FieldType = FieldTypeEnum.Date,
                                LabelConfig = new ContentModel { Pcid = 66108 },
                                DateFormat = DateFormatEnum.ShortDate,
                                TooltipConfig = new ContentModel { Pcid = 64883 }
                            }
                        },
                        new ListCardCellConfigModel[]
                        {
                            new ListCardCellConfigModel
                            {
                                // The second cell row holds only the SLA text. Adding a cell to
                                // this inner array puts it on the same line as sla, while adding a
                                // new inner array starts a third row.
                                FieldName = "sla",
                                FieldType = FieldTypeEnum.TextArea,
                                LabelConfig = new LiteralModel { Value = string.Empty }
                            }
                        }
                    }
                }
            };

            // The record history card starts minimized and is the only card here that sets
            // Actions. That action array has one link above four rows: updated by, updated on,
            // created by and created on.
            _recordHistoryInformationCard = new StandardCardConfigModel()
            {
                Name = "RecordHistory",
                Container = Container.CompanyCode,
                LabelConfig = new ContentModel { Pcid = 66075 },
                Minimized = true,
                Actions = new ActionConfigModel[]
                {
                    new ActionConfigModel
                    {
                        // The action passes one argument, "customerid", mapped to the dotted value
                        // "customer.id". Its menu item points to a fixed legacy path whose query
                        // string is hard-coded, so it does not vary per customer except through
                        // the argument. The link carries its own RequiredFeatures "VCC", a fixed
                        // Guid and the Key "CUSTOMERHISTORY".
                        ActionType = ActionType.Link,
                        LabelConfig = new ContentModel { Pcid = 66076 },
                        Args = new Dictionary<string, string>
                        {
                            { "customerid", "customer.id"}
                        },
                        Link = new MenuItemModel
                        {
                            Id = new Guid("cc99526b-e9aa-43c5-a26f-0eb2f9006895"),
                            Key = "CUSTOMERHISTORY",
                            LaunchInNewWindow = false,
                            Name = "",
                            Order = -1,
                            CloseNavDrawer = false,
                            RenderTarget = Shared.NameValueLists.RenderTarget.CurrentWindow,
                            Path = "/Core/Customer/rpCustomerHistory.asp?type=company&refCode=10",
                            RequiresCognos = false,
                            RequiredFeatures = "VCC",
                            Legacy = true,
                            Section = ""
                        }
                    }
                },
                Rows = new StandardCardFieldConfigModel[]
                {
                    new StandardCardFieldConfigModel
                    {
                        // These rows use string literals such as "updatedBy" for MetadataField
                        // instead of Customer constants. The FieldName values differ from them
                        // only by an initial capital. Both date rows use LongDate, and the two
                        // "by" rows are entity links.
                        MetadataField = "updatedBy",
                        FieldName = "UpdatedBy",
                        FieldType = FieldTypeEnum.EntityLink,
                        LabelConfig = new ContentModel { Pcid = 64475 },
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "updatedOn",
                        FieldName = "UpdatedOn",
                        FieldType = FieldTypeEnum.Date,
                        DateFormat = DateFormatEnum.LongDate,
                        LabelConfig = new ContentModel { Pcid = 70272 }
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "createdBy",
                        FieldName = "CreatedBy",
                        FieldType = FieldTypeEnum.EntityLink,
                        LabelConfig = new ContentModel { Pcid = 64466 },
                    },
                    new StandardCardFieldConfigModel
                    {
                        MetadataField = "createdOn",
                        FieldName = "CreatedOn",
                        FieldType = FieldTypeEnum.Date,
                        DateFormat = DateFormatEnum.LongDate,
                        LabelConfig = new ContentModel { Pcid = 76112 }
                    }
                },
                Children = Array.Empty<StandardCardConfigModel>()
            };

            // This card has no rows and no child sections. Its label (Pcid 66127) and UdfSectionId
            // "CUSPREI" are its only content-related settings. It is listed in the second column
            // directly after the related contracts card from the base class.
            _relatedContractsCardUdf = new StandardCardConfigModel()
            {
                Name = "RelatedContractsUdf",
                Container = Container.CompanyCode,
                LabelConfig = new ContentModel { Pcid = 66127 },
                Minimized = false,
                Rows = Array.Empty<StandardCardFieldConfigModel>(),
                Children = Array.Empty<StandardCardConfigModel>(),
                UdfSectionId = "CUSPREI"
            };

            // The sales status history card starts minimized and sets RequiredFeatures to
            // string.Empty explicitly. Contacts sets "VCC", and the other cards leave
            // RequiredFeatures unassigned. Like contacts, it has a single row that holds a table.
            _salesStatusHistoryCard = new StandardCardConfigModel()
            {
                Name = "SalesStatusHistory",
                Container = Container.CompanyCode,
                LabelConfig = new ContentModel { Pcid = 70678 },
                Minimized = true,
                Children = Array.Empty<StandardCardConfigModel>(),
                RequiredFeatures = string.Empty,
                Rows = new StandardCardFieldConfigModel[]
                {
                    new StandardCardFieldConfigModel()
                    {
                        // The row label repeats the card's Pcid 70678. The data source name is
                        // "SalesStatusHistoryData".
                        LabelConfig = new ContentModel { Pcid = 70678 },
                        DataTable = new DataTableModel
                        {
                            DataSource = "SalesStatusHistoryData",
                            Headers = new DataTableHeaderModel[] 
                            { 
                                new DataTableHeaderModel {
                                    // All three columns set PrimaryColumn true: salesStatus,
                                    // changeDate and changedBy. changeDate is DateTime with
                                    // ShortDate. In the contacts table, by contrast, lastAccess is
                                    // DateTime with no DateFormat and right alignment.
                                    Alignment = DataTableColumnAlignmentEnum.Normal,
                                    DataType = DataTableColumnDataTypeEnum.Text,
                                    LabelConfig = new ContentModel { Pcid = 66096 },
                                    PrimaryColumn = true,
                                    Value = "salesStatus" 
                                },
                                new DataTableHeaderModel 
                                { 
                                    Alignment = DataTableColumnAlignmentEnum.Normal,
                                    DataType = DataTableColumnDataTypeEnum.DateTime,
                                    LabelConfig = new ContentModel { Pcid = 66097 },
                                    Value = "changeDate",
                                    PrimaryColumn = true,
                                    DateFormat = DateFormatEnum.ShortDate
                                },
                                new DataTableHeaderModel
                                {
                                    Alignment = DataTableColumnAlignmentEnum.Normal,
                                    DataType = DataTableColumnDataTypeEnum.Text,
                                    LabelConfig = new ContentModel { Pcid = 66098 },
                                    Value = "changedBy",
                                    PrimaryColumn = true,
                                }
                            }
                        }
                    }
                }
            };

            // The summary card is three rows of three items each, addressed by position. For
            // example, row index 1, item index 2 is totalInvoicedAmount. In the third row the
            // first item is a placeholder with an empty FieldName and no label, which keeps
            // contractsTotalValue and totalAmountPaid at indices 1 and 2. Removing the placeholder
            // would shift both to 0 and 1.
            _summaryCard = new SummaryCardConfigModel()
            {
                Name = "Summary",
                Rows = new SummaryCardRowModel[]
                {
                    new SummaryCardRowModel()
                    {
                        // The first row holds the status plus two items that have labels and icons
                        // but no FieldName or MetadataField: the plural Engagement title with a
                        // file-document icon, and the plural Invoice title. The first two icons
                        // set IsMdIcon with Icons constants. The invoice icon instead gives an
                        // image path and leaves IsMdIcon unset.
                        Items = new SummaryCardItemModel[]
                        {
                            new SummaryCardItemModel()
                            {
                                // The status item pairs FieldName "customerStatus" with
                                // MetadataField Customer.Status and shows a circle icon.
                                FieldName = "customerStatus",
                                FieldType = FieldTypeEnum.EntityLink,
                                Image = new ImageInfoModel
                                {
                                    IsMdIcon = true,
                                    Path = Icons.Circle
                                },
                                MetadataField = Customer.Status
                            },
                            new SummaryCardItemModel()
                            {
                                FieldType = FieldTypeEnum.EntityLink,
                                Image = new ImageInfoModel
                                {
                                    IsMdIcon = true,
                                    Path = Icons.FileDocument
                                },
                                LabelConfig = new DefinitionModel
                                {
                                    TitleDefinitionType = "PluralTitle",
                                    Item = "Engagement"
                                }
                            },
                            new SummaryCardItemModel()
                            {
                                FieldType = FieldTypeEnum.EntityLink,
                                Image = new ImageInfoModel { Path = "/Images/prism/invoice.svg" },
                                LabelConfig = new DefinitionModel { TitleDefinitionType = "PluralTitle", Item = "Invoice" }
                            }
                        }
                    },
                    new SummaryCardRowModel()
                    {
                        Items = new SummaryCardItemModel[]
                        {
                            new SummaryCardItemModel()
                            {
                                // The name item has no label, and its FieldName "Customer.Name" is
                                // capitalized, unlike the other dotted names. numberOfContracts is
                                // a Number with Precision 0. totalInvoicedAmount, and in the next
                                // row contractsTotalValue and totalAmountPaid, are Money with
                                // Precision 0 and PostFixFieldName "currency.id". All three money
                                // items take that postfix from the same field.
                                FieldName = "Customer.Name",
                                FieldType = FieldTypeEnum.TextArea,
                                MetadataField = Customer.Name
                            },
                            new SummaryCardItemModel()
                            {
                                FieldName = "numberOfContracts",
                                FieldType = FieldTypeEnum.Number,
                                LabelConfig = new ContentModel { Pcid = 66109 },
                                Precision = 0
                            },
                            new SummaryCardItemModel()
                            {
                                FieldName = "totalInvoicedAmount",
                                FieldType = FieldTypeEnum.Money,
                                LabelConfig = new ContentModel { Pcid = 66110 },
                                PostFixFieldName = "currency.id",
                                Precision = 0
                            }
                        }
                    },
                    new SummaryCardRowModel()
                    {
                        Items = new SummaryCardItemModel[]
                        {
                            new SummaryCardItemModel() { FieldType = FieldTypeEnum.TextArea, FieldName = "" },
                            new SummaryCardItemModel()
                            {
                                FieldName = "contractsTotalValue",
                                FieldType = FieldTypeEnum.Money,
                                LabelConfig = new ContentModel { Pcid = 66111 },
                                PostFixFieldName = "currency.id",
                                Precision = 0
                            },
                            new SummaryCardItemModel()
                            {
                                FieldName = "totalAmountPaid",
                                FieldType = FieldTypeEnum.Money,
                                LabelConfig = new ContentModel { Pcid = 66112 },
                                PostFixFieldName = "currency.id",
                                Precision = 0
                            }
                        }
                    }
                }
            };
        }
    }
}
