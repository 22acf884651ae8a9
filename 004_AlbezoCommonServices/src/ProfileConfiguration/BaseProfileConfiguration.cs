/*
 * Builds the card definitions that a profile page is assembled from. Each protected method returns
 * a newly constructed card model for the given Container. That model holds a name, a label, a
 * feature requirement, an action with its link, and rows of display cells. Methods that support
 * only some containers pick a per-container feature expression in a switch; every switch default
 * throws ArgumentOutOfRangeException using one shared message template. The reports card first
 * asks ReportDesignerReportsNameValueList whether any reports exist and returns null when none do.
 * No instance state is kept, so the methods can be called in any order.
 */
using Albezo.WebApi.Models.Shell;
using Csla;
using System;
using System.Linq;
using Albezo.CommonServices.Shared.NameValueLists;

namespace Albezo.CommonServices.ProfileConfiguration
{
    /// <summary>
    /// Base for profile configurations. Derived classes call these protected builders to assemble
    /// their card lists. The class has no fields, only a constant, so each builder's result depends
    /// solely on its arguments and, for reports, on the report lookups.
    /// </summary>
    public class BaseProfileConfiguration
    {
        /// <summary>
        /// Template for the exception message thrown by each container switch below. Argument {0}
        /// is the rejected container value and {1} is the calling method's name. For example,
        /// passing Container.Budget to GetProfileRelatedInvoices produces "Container value 'Budget'
        /// has not been implemented in method 'GetProfileRelatedInvoices'".
        /// </summary>
        private const string MissingContainerSwitchCaseException = "Container value '{0}' has not been implemented in method '{1}'";

        /// <summary>
        /// Returns a standard card tied to a UDF section id. The card has no fixed rows or children
        /// of its own and starts minimized. The container is accepted without any check; only
        /// udfSectionId is validated.
        /// </summary>
        protected StandardCardConfigModel GetConfigurableFieldsCard(Container container, string udfSectionId)
        {
            // string.IsNullOrEmpty rejects null and "" but lets a whitespace-only id such as " "
            // through to the card unchanged.
            if (string.IsNullOrEmpty(udfSectionId))
            {
                // The parameter name is passed as a literal string, so renaming the parameter will
                // not update it here the way nameof would.
                throw new ArgumentException("Value cannot be null or empty.", "udfSectionId");
            }

            // Rows and Children are set to empty arrays rather than left null. Whatever the card
            // shows can therefore come only through UdfSectionId, and code reading the arrays sees
            // zero elements instead of null.
            return new StandardCardConfigModel()
            {
                Name = "ConfigurableFields",
                Container = container,
                LabelConfig = new ContentModel()
                {
                    Pcid = 98430
                },
                Minimized = true,
                Rows = new StandardCardFieldConfigModel[] { },
                Children = new StandardCardConfigModel[] { },
                UdfSectionId = udfSectionId
            };
        }


        /// <summary>
        /// Builds the related budget revisions list card. Only Project and Engagement are accepted;
        /// any other container, including Budget itself, throws before any model is built.
        /// </summary>
        protected ListCardConfigModel GetProfileRelatedBudgetRevisions(Container container)
        {
            // Assigned in every non-throwing case of the switch below, which the compiler's
            // definite-assignment check requires before it is used in the model.
            string requiredFeatures;
            // Each supported container maps to its own '&'-joined feature expression. The
            // expression is copied as-is into RequiredFeatures of the returned card.
            switch (container)
            {
                case Container.Project:
                    // Project shares the first code with Engagement below; only the second code
                    // differs.
                    requiredFeatures = "VB&VPJ";
                    break;
                case Container.Engagement:
                    requiredFeatures = "VB&VE";
                    break;
                default:
                    // Throwing here, rather than falling back to a default feature string, makes
                    // an unsupported container fail at configuration time. The exception carries
                    // the parameter name, the rejected value and the formatted template message.
                    throw new ArgumentOutOfRangeException("container", container,
                        string.Format(MissingContainerSwitchCaseException, container,
                            nameof(GetProfileRelatedBudgetRevisions)));
            }

            // Not minimized, unlike the knowledge, opportunity, report and team folder cards. The
            // item action opens a legacy tree view by entity abbreviation. Its Args dictionary is
            // freshly created per call, with "revisionId" used as both key and value.
            return new ListCardConfigModel()
            {
                Name = "RelatedBudgetRevisions",
                Container = container,
                RequiredFeatures = requiredFeatures,
                LabelConfig = new ContentModel()
                {
                    Pcid = 66062 //Revisions
                },
                Minimized = false,
                Item = new ListCardItemConfigModel()
                {
                    Action = new ActionConfigModel()
                    {
                        ActionType = ActionType.LegacyTreeviews,
                        Args =
                            new System.Collections.Generic.Dictionary<string, string>()
                            {{"identity", "budget"}, {"revisionId", "revisionId"}},
                        Link = new MenuItemModel()
                        {
                            EntityAbbreviation = "bdg"
                        }
                    },
                    Cells = new[]
                    {
                        new[]
                        {
                            new ListCardCellConfigModel()
                            {
                                // The first row has three cells: revision number as a string, then
                                // margin and billing amount as currency. Both currency cells name
                                // "currency" as their postfix field, whereas the invoice and
                                // project cards use "currency.id".
                                FieldName = "revisionNum",
                                FieldType = FieldTypeEnum.String
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "margin",
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 66063 //Margin
                                },
                                FieldType = FieldTypeEnum.Currency,
                                PostFixFieldName = "currency"
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "billingAmount",
                                FieldType = FieldTypeEnum.Currency,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 66065 //Billing
                                },
                                PostFixFieldName = "currency",
                            }
                        },
                        new []
                        {
                            new ListCardCellConfigModel()
                            {
                                // The second row has three cells: the committed flag as a Boolean,
                                // the margin percentage, and the cost amount. marginPercent is
                                // typed Currency, but its label is the literal "%" rather than a
                                // content id and it sets no postfix field.
                                FieldName = "committed",
                                FieldType = FieldTypeEnum.Boolean
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "marginPercent",
                                FieldType = FieldTypeEnum.Currency,
                                LabelConfig = new LiteralModel()
                                {
                                    Value = "%"
                                }
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "costAmount",
                                FieldType = FieldTypeEnum.Currency,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 66064 //Cost
                                },
                                PostFixFieldName = "currency",
                            }
                        }
                    }
                }
            };
        }

        /// <summary>
        /// Builds the related contracts card. There is no switch, so every container value is
        /// accepted and RequiredFeatures is the fixed "VE". The title comes from the plural
        /// definition title of "Engagement" rather than a content id.
        /// </summary>
        protected ListCardConfigModel GetProfileRelatedContractsCard(Container container)
        {
            return new ListCardConfigModel()
            {
                Name = "RelatedContracts",
                Container = container,
                RequiredFeatures = "VE",
                LabelConfig = new DefinitionModel()
                {
                    TitleDefinitionType = "PluralTitle",
                    Item = "Engagement"
                },
                PrimaryFilterResolver = container == Container.Request ? string.Empty : "RelatedContractStatusFilter",
                Minimized = false,
                Item = new ListCardItemConfigModel()
                {
                    Action = new ActionConfigModel()
                    {
                        ActionType = ActionType.LegacyTreeviews,
                        Args = new System.Collections.Generic.Dictionary<string, string>() { { "identity", "contract" } },
                        Link = new MenuItemModel()
                        {
                            EntityAbbreviation = "eng"
                        }
                    },
                    Cells = new[]
                    {
                        new[]
                        {
                            new ListCardCellConfigModel()
                            {
                                // The first cell of each row, here and in most cards below, uses
                                // an empty literal label so the value appears without a caption.
                                // The two rows hold three cells each.
                                FieldName = "contract.name",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new LiteralModel()
                                {
                                    Value = string.Empty
                                }
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "createdOn",
                                FieldType = FieldTypeEnum.Date,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 66121 //Created
                                },
                                DateFormat = DateFormatEnum.DateTime
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "status.name",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 73879 //Status
                                }
                            }
                        },
                        new[]
                        {
                            new ListCardCellConfigModel()
                            {
                                // The manager cell's tooltip is a FormatModel. It takes content
                                // 66102 and fills its single substitution with the singular
                                // definition title of "Invoice", as written.
                                FieldName = "helpDesk.name",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new LiteralModel()
                                {
                                    Value = string.Empty
                                }
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "updatedOn",
                                FieldType = FieldTypeEnum.Date,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 66079 //Last Updated
                                },
                                DateFormat = DateFormatEnum.DateTime
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "manager.name",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 86250 // Manager
                                },
                                TooltipConfig = new FormatModel()
                                {
                                    Pcid = 66102,
                                    Substitutions = new LabelModel[]
                                    {
                                        new DefinitionModel()
                                        {
                                            TitleDefinitionType = "SingularTitle",
                                            Item = "Invoice"
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            };
        }

        /// <summary>
        /// Builds the related invoices card for CompanyCode, Engagement or Project. Other
        /// containers throw. The container also decides the first cell of the second row further
        /// down.
        /// </summary>
        protected ListCardConfigModel GetProfileRelatedInvoices(Container container)
        {
            // Set by the switch; every supported container gets an expression starting with the
            // same first code.
            string requiredFeatures;
            // CompanyCode appears first here but the order of cases does not matter: each case
            // breaks, so exactly one assignment runs.
            switch (container)
            {
                case Container.CompanyCode:
                    requiredFeatures = "VI&VCC";
                    break;
                case Container.Engagement:
                    requiredFeatures = "VI&VE";
                    break;
                case Container.Project:
                    requiredFeatures = "VI&VPJ";
                    break;
                default:
                    // Unsupported containers such as Request or Opportunity stop here with the
                    // shared message naming this method.
                    throw new ArgumentOutOfRangeException("container", container,
                        string.Format(MissingContainerSwitchCaseException, container,
                            nameof(GetProfileRelatedInvoices)));
            }

            // Unlike the tree-view cards, the item action is a LegacyPage with a fully specified
            // MenuItemModel. It has a fixed Guid, key "INVOICES", a frame render target and a path
            // carrying loadfor=open. Args maps three page parameter names to the values
            // "creditNote.id", "invoice.id" and "cptype". The primary filter resolver is fixed for
            // all three containers.
            return new ListCardConfigModel()
            {
                Name = "RelatedInvoices",
                Container = container,
                RequiredFeatures = requiredFeatures,
                LabelConfig = new DefinitionModel()
                {
                    TitleDefinitionType = "PluralTitle",
                    Item = "Invoice"
                },
                Minimized = false,
                PrimaryFilterResolver = "InvoiceStatusFilter",
                Item = new ListCardItemConfigModel()
                {
                    Action = new ActionConfigModel()
                    {
                        ActionType = ActionType.LegacyPage,
                        Args = new System.Collections.Generic.Dictionary<string, string>()
                        {{"creditnoteid", "creditNote.id"},
                        {"invoiceid", "invoice.id"},
                        {"cptype", "cptype"}
                        },
                        Link = new MenuItemModel()
                        {
                            Id = new Guid("A2F98963-83E9-4050-803D-08962B62EB44"),
                            Key = "INVOICES",
                            LaunchInNewWindow = false,
                            Name = "",
                            Order = -1,
                            CloseNavDrawer = false,
                            RenderTarget = Shared.NameValueLists.RenderTarget.Frame,
                            Path = @"/core/Treeviews/LoadInvoicePage.aspx?loadfor=open",
                            RequiresCognos = false,
                            Legacy = true,
                            Section = ""
                        }
                    },
                    Cells = new[]
                    {
                        new[]
                        {
                            new ListCardCellConfigModel()
                            {
                                // The first row has three cells: a Relationship-typed cell bound
                                // to "mockInvoice" with no caption, payment terms, and the total
                                // amount with "currency.id" as its postfix field.
                                FieldName = "mockInvoice",
                                FieldType = FieldTypeEnum.Relationship,
                                LabelConfig = new LiteralModel()
                                {
                                    Value = string.Empty
                                }
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "paymentTerms.name",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 98454 //Payment Terms
                                }
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "totalAmount",
                                FieldType = FieldTypeEnum.Currency,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid =  62120 //Amount
                                },
                                PostFixFieldName = "currency.id"
                            }
                        },
                        new[]
                        {
                            new ListCardCellConfigModel()
                            {
                                // Only CompanyCode binds this cell to "contract.name". Engagement
                                // and Project get an empty FieldName, so for those two containers
                                // the second row's first cell has no field at all. For example,
                                // Container.Project makes the condition false and yields
                                // string.Empty.
                                FieldName = container == Container.CompanyCode ? "contract.name" : string.Empty,
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new LiteralModel()
                                {
                                    Value = string.Empty
                                }
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "status.name",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 92365 //Status
                                }
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "statusChangeDate",
                                FieldType = FieldTypeEnum.Date,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 66079 //Last Updated
                                },
                                DateFormat = DateFormatEnum.DateTime,
                                TooltipConfig = new ContentModel()
                                {
                                    Pcid = 66107 //Status Changed
                                }
                            }
                        }
                    }
                }
            };
        }

        /// <summary>
        /// Builds the related knowledge card. It accepts more containers than any other switch here
        /// except reports. The card starts minimized and lists knowledge items with creator and
        /// creation date.
        /// </summary>
        protected ListCardConfigModel GetProfileRelatedKnowledgeCard(Container container)
        {
            // Set by the switch below; six cases pair two codes with '&', and ResourceRequest gets
            // a single code.
            string requiredFeatures;
            switch (container)
            {
                case Container.Engagement:
                    requiredFeatures = "VKM&VE";
                    break;
                case Container.CompanyCode:
                    requiredFeatures = "VKM&VCC";
                    break;
                case Container.Project:
                    requiredFeatures = "VKM&VPJ";
                    break;
                // Resource maps to a second code "VEM", the same pairing the team folders card
                // uses for Resource.
                case Container.Resource:
                    requiredFeatures = "VKM&VEM";
                    break;
                case Container.Request:
                    requiredFeatures = "VKM&VRQ";
                    break;
                case Container.Opportunity:
                    requiredFeatures = "VKM&VO";
                    break;
                // ResourceRequest is the only case without an '&' part, so this card's requirement
                // for it is the single code "VKM".
                case Container.ResourceRequest:
                    requiredFeatures = "VKM";
                    break;
                default:
                    // Budget is not among the cases, so
                    // GetProfileRelatedKnowledgeCard(Container.Budget) throws even though the
                    // reports card accepts Budget.
                    throw new ArgumentOutOfRangeException("container", container,
                        string.Format(MissingContainerSwitchCaseException, container,
                            nameof(GetProfileRelatedKnowledgeCard)));
            }

            // The item action opens a tree view for identity "knowledgeManagement" with entity
            // abbreviation "kni". The cells form two rows of two.
            return new ListCardConfigModel()
            {
                Name = "RelatedKnowledge",
                Container = container,
                RequiredFeatures = requiredFeatures,
                LabelConfig = new ContentModel()
                {
                    Pcid = 66080 //Knowledge
                },
                Minimized = true,
                Item = new ListCardItemConfigModel()
                {
                    Action = new ActionConfigModel()
                    {
                        ActionType = ActionType.LegacyTreeviews,
                        Args = new System.Collections.Generic.Dictionary<string, string>() { { "identity", "knowledgeManagement" } },
                        Link = new MenuItemModel()
                        {
                            EntityAbbreviation = "kni"
                        }
                    },
                    Cells = new[]
                    {
                        new[]
                        {
                            new ListCardCellConfigModel()
                            {
                                // The first row pairs the knowledge item name, shown without a
                                // caption, with the creator's name.
                                FieldName = "knowledgeManagement.name",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new LiteralModel()
                                {
                                    Value = string.Empty
                                }
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "createdBy.name",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 73058 //Created By
                                }
                            }
                        },
                        new[]
                        {
                            new ListCardCellConfigModel()
                            {
                                // The second row pairs the file description, without a caption,
                                // with the creation date in DateTime format.
                                FieldName = "fileDescription",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new LiteralModel()
                                {
                                    Value = string.Empty
                                }
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "createdOn",
                                FieldType = FieldTypeEnum.Date,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 47601 //Created on
                                },
                                DateFormat = DateFormatEnum.DateTime
                            }
                        }
                    }
                }
            };
        }

        /// <summary>
        /// Builds the related opportunities card. Only CompanyCode and Request are accepted, the
        /// narrowest switch next to budget revisions. Other containers, Opportunity included,
        /// throw.
        /// </summary>
        protected ListCardConfigModel GetProfileRelatedOpportunitiesCard(Container container)
        {
            // Set by the switch; both cases share the first code and differ in the second.
            string requiredFeatures;
            switch (container)
            {
                case Container.CompanyCode:
                    requiredFeatures = "VO&VCC";
                    break;
                case Container.Request:
                    requiredFeatures = "VO&VRQ";
                    break;
                default:
                    // Reached for every container other than the two cases above, with this
                    // method's name in the message.
                    throw new ArgumentOutOfRangeException("container", container,
                        string.Format(MissingContainerSwitchCaseException, container,
                            nameof(GetProfileRelatedOpportunitiesCard)));
            }

            // Starts minimized. The primary filter ternary can only see CompanyCode or Request
            // here, because the switch has already thrown for the rest. CompanyCode therefore gets
            // "RelatedOpportunityStatusFilter" and Request gets an empty resolver.
            return new ListCardConfigModel()
            {
                Name = "RelatedOpportunities",
                Container = container,
                RequiredFeatures = requiredFeatures,
                LabelConfig = new ContentModel()
                {
                    Pcid = 66100 //Opportunities
                },
                Minimized = true,
                PrimaryFilterResolver = container == Container.Request ? string.Empty : "RelatedOpportunityStatusFilter",
                Item = new ListCardItemConfigModel()
                {
                    Action = new ActionConfigModel()
                    {
                        ActionType = ActionType.LegacyTreeviews,
                        Args = new System.Collections.Generic.Dictionary<string, string>() { { "identity", "opportunity" } },
                        Link = new MenuItemModel()
                        {
                            EntityAbbreviation = "opp"
                        }
                    },
                    Cells = new[]
                    {
                        new[]
                        {
                            new ListCardCellConfigModel()
                            {
                                // The first row holds the opportunity as a Relationship-typed cell
                                // without a caption, then its status name. The status label uses a
                                // content id that carries no trailing comment.
                                FieldName = "opportunity",
                                FieldType = FieldTypeEnum.Relationship,
                                LabelConfig = new LiteralModel()
                                {
                                    Value = string.Empty
                                }
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "status.name",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 60322
                                }
                            }
                        },
                        new[]
                        {
                            new ListCardCellConfigModel()
                            {
                                // The second row holds the description without a caption, then the
                                // sales rep as a Relationship cell with both a label and a tooltip
                                // content id.
                                FieldName = "description",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new LiteralModel()
                                {
                                    Value = string.Empty
                                }
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "salesRep",
                                FieldType = FieldTypeEnum.Relationship,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 66101 //Sales Rep
                                },
                                TooltipConfig = new ContentModel()
                                {
                                    Pcid = 65217 //Sales Representative
                                }
                            }
                        }
                    }
                }
            };
        }

        /// <summary>
        /// Builds the related projects card for CompanyCode, Engagement, Opportunity or Request.
        /// Both the primary filter and the first cell of the second row depend on which of these
        /// was passed.
        /// </summary>
        protected ListCardConfigModel GetProfileRelatedProjectsCard(Container container)
        {
            // Set by the switch; each expression pairs the same first code with a
            // container-specific second code.
            string requiredFeatures;
            switch (container)
            {
                case Container.CompanyCode:
                    requiredFeatures = "VPJ&VCC";
                    break;
                case Container.Engagement:
                    requiredFeatures = "VPJ&VE";
                    break;
                case Container.Opportunity:
                    requiredFeatures = "VPJ&VO";
                    break;
                // Request is accepted here but Project is not; asking for related projects on a
                // project throws.
                case Container.Request:
                    requiredFeatures = "VPJ&VRQ";
                    break;
                default:
                    // Reached for Project, Resource, ResourceRequest, Budget and any other value
                    // outside the four cases.
                    throw new ArgumentOutOfRangeException("container", container,
                        string.Format(MissingContainerSwitchCaseException, container,
                            nameof(GetProfileRelatedProjectsCard)));
            }

            // Not minimized. Request gets an empty primary filter resolver; CompanyCode,
            // Engagement and Opportunity get "RelatedProjectStatusFilter".
            return new ListCardConfigModel()
            {
                Name = "RelatedProjects",
                Container = container,
                RequiredFeatures = requiredFeatures,
                LabelConfig = new ContentModel()
                {
                    Pcid = 66145 //Projects
                },
                Minimized = false,
                PrimaryFilterResolver = container == Container.Request ? string.Empty : "RelatedProjectStatusFilter",
                Item = new ListCardItemConfigModel()
                {


                    Action = new ActionConfigModel()
                    {
                        ActionType = ActionType.LegacyTreeviews,
                        Args = new System.Collections.Generic.Dictionary<string, string>() { { "identity", "project" } },
                        Link = new MenuItemModel()
                        {
                            EntityAbbreviation = "prj"
                        }
                    },
                    Cells = new[]
                    {
                        new[]
                        {
                            new ListCardCellConfigModel()
                            {
                                // Unlike the first cell of most other cards, this project name
                                // cell sets no LabelConfig at all rather than an empty literal.
                                // The row then continues with planned finish and fee, the fee
                                // using "currency.id" as its postfix.
                                FieldName = "project.name",
                                FieldType = FieldTypeEnum.String,
                            },
                           new ListCardCellConfigModel()
                            {
                                FieldName = "plannedFinish",
                                FieldType = FieldTypeEnum.Date,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 66047 //Finish
                                },
                                TooltipConfig = new ContentModel()
                                {
                                    Pcid = 66104 //Planned Finish
                                },
                                DateFormat = DateFormatEnum.DateTime
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "value",
                                FieldType = FieldTypeEnum.Currency,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 66049 //Fee
                                },
                                PostFixFieldName = "currency.id"
                            }
                        },
                        new[]
                        {
                            new ListCardCellConfigModel()
                            {
                                // Of the four accepted containers, three bind this cell to
                                // "contract.name". Only Engagement falls through to
                                // "billingStatus". For example, Container.Engagement makes all
                                // three comparisons false and picks "billingStatus".
                                FieldName = container == Container.CompanyCode || container == Container.Opportunity || container == Container.Request ? "contract.name" : "billingStatus",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new LiteralModel()
                                {
                                    Value = string.Empty
                                }
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "plannedStart",
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 66048 //Start
                                },
                                FieldType = FieldTypeEnum.Date,
                                TooltipConfig = new ContentModel()
                                {
                                    Pcid = 66105 //Planned Start
                                },
                                DateFormat = DateFormatEnum.DateTime
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "manager.name",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 66050 //Manager
                                },
                                TooltipConfig = new ContentModel()
                                {
                                    Pcid = 66106 //Project Manager
                                }
                            },
                        }
                    }
                }
            };
        }

        /// <summary>
        /// Builds the related reports card, or returns null when the container has no reports.
        /// Eight containers, including Budget, are each mapped to a three-letter abbreviation. That
        /// abbreviation is the key for both report lookups.
        /// </summary>
        protected ListCardConfigModel GetProfileRelatedReports(Container container)
        {

            // Holds the three-letter key passed to ReportDesignerReportsNameValueList. Each case
            // sets a distinct value, so the two lookups below never share a key between
            // containers.
            string container_abbreviation;
            switch (container)
            {
                // Budget is accepted only by this switch; every other switch in the class rejects
                // it.
                case Container.Budget:
                    container_abbreviation = "BDG";
                    break;
                case Container.CompanyCode:
                    container_abbreviation = "CUS";
                    break;
                case Container.Engagement:
                    container_abbreviation = "ENG";
                    break;
                case Container.Opportunity:
                    container_abbreviation = "OPP";
                    break;
                case Container.Project:
                    container_abbreviation = "PRJ";
                    break;
                case Container.Request:
                    container_abbreviation = "REQ";
                    break;
                case Container.Resource:
                    container_abbreviation = "RES";
                    break;
                case Container.ResourceRequest:
                    container_abbreviation = "RSQ";
                    break;
                default:
                    // Uses nameof(container) instead of the literal "container" the other switches
                    // pass, with the same resulting parameter name.
                    throw new ArgumentOutOfRangeException(nameof(container), container,
                        string.Format(MissingContainerSwitchCaseException, container,
                            nameof(GetProfileRelatedReports)));
            }

            // Both lookups run before the card is built, and their results are used only to decide
            // whether to build it. The card itself lists reports through its cells at display
            // time, not from these collections.
            var actionMenuReports = ReportDesignerReportsNameValueList.GetActionMenuReports(container_abbreviation);
            // Profile section reports are queried with the same abbreviation; either list being
            // non-empty is enough to produce the card.
            var profileSectionReports = ReportDesignerReportsNameValueList.GetProfileSectionReports(container_abbreviation);

            // Return null if the container has no reports
            if (!actionMenuReports.Any() && !profileSectionReports.Any())
            {
                // Callers must be prepared for null from this method, which is the only builder
                // here that can return no card. For example, a container whose abbreviation yields
                // two empty lists gets null instead of an empty card.
                return null;
            }

            // Construct the card config
            return new ListCardConfigModel()
            {
                Name = "RelatedReports",
                Container = container,
                RequiredFeatures = "VRP",
                LabelConfig = new ContentModel()
                {
                    Pcid = 66035 //Reports
                },
                Minimized = true,
                Item = new ListCardItemConfigModel()
                {
                    Action = new ActionConfigModel()
                    {
                        ActionType = ActionType.LegacyPage,
                        Args = new System.Collections.Generic.Dictionary<string, string>() { { "reportId", "report.id" }, { "profileEntityId", "id" }, { "profileFilterId", "runtimeFilterId" } },
                        Link = new MenuItemModel()
                        {
                            Id = new Guid("0B9550BC-C609-46DA-BC86-8910C3456E1B"),
                            Key = "COGNOSLAUNCH",
                            LaunchInNewWindow = true,
                            Name = "",
                            Order = -1,
                            CloseNavDrawer = false,
                            RenderTarget = Shared.NameValueLists.RenderTarget.Popup,
                            Path = @"/Core/TreeViews/LoadCognosreport.aspx",
                            RequiresCognos = false,
                            RequiredFeatures = "VRP",
                            Legacy = true,
                            Section = "",
                            GenerateUniqueWindowName = true //Should always be unique as it may not be synchronized with cognos through entity switches
                        }
                    },
                    Cells = new[]
                    {
                        new[]
                        {
                            new ListCardCellConfigModel()
                            {
                                // The single row has a single Relationship cell bound to "report"
                                // and has no caption. The item action opens a popup page in a new
                                // window, passing "report.id", the profile entity "id" and
                                // "runtimeFilterId" under the parameter names in Args. Both the
                                // card and its link require "VRP".
                                FieldName = "report",
                                FieldType = FieldTypeEnum.Relationship,
                                LabelConfig = new LiteralModel()
                                {
                                    Value = string.Empty
                                },
                            }
                        }
                    }
                }
            };
        }

        /// <summary>
        /// Builds the related requests card. There is no switch, so every container is accepted
        /// with the fixed requirement "VRQ". It is the only card here that sets both a primary and
        /// a secondary filter resolver and sets ShowAll.
        /// </summary>
        protected ListCardConfigModel GetProfileRelatedRequests(Container container)
        {
            return new ListCardConfigModel()
            {
                Name = "RelatedRequests",
                Container = container,
                RequiredFeatures = "VRQ",
                LabelConfig = new ContentModel()
                {
                    Pcid = 66081 //Requests
                },
                Minimized = false,
                PrimaryFilterResolver = "RequestTypeFilter",
                SecondaryFilterResolver = "RequestStatusFilter",
                ShowAll = true,
                Item = new ListCardItemConfigModel()
                {
                    Action = new ActionConfigModel()
                    {
                        ActionType = ActionType.LegacyTreeviews,
                        Args = new System.Collections.Generic.Dictionary<string, string>() { { "identity", "request" } },
                        Link = new MenuItemModel()
                        {
                            EntityAbbreviation = "req"
                        }
                    },
                    Cells = new[]
                    {
                        new[]
                        {
                            new ListCardCellConfigModel()
                            {
                                // The first row holds three cells: the request name without a
                                // caption, its priority name, and its assignee name.
                                FieldName = "request.name",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new LiteralModel()
                                {
                                    Value = string.Empty
                                }
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "priority.name",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 66118 //Priority
                                }
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "assignee.name",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 66119 //Assignee
                                }
                            }
                        },
                        new[]
                        {
                            new ListCardCellConfigModel()
                            {
                                // The second row holds three cells: the description without a
                                // caption, the request status name, and the creation date in
                                // DateTime format.
                                FieldName = "description",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new LiteralModel()
                                {
                                    Value = string.Empty
                                }
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "status.name",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 66120 //Request Status
                                }
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "createdOn",
                                FieldType = FieldTypeEnum.Date,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 66121 //Created On
                                },
                                DateFormat = DateFormatEnum.DateTime
                            }
                        }
                    }
                }
            };
        }

        /// <summary>
        /// Builds the workflow card. RequiredFeatures is empty rather than a feature code, and any
        /// container is accepted. It is the only card here with a card-level Action, a popup for
        /// WORKFLOWLAYOUT that passes "entityId" as "Id". Its item uses AlternateAction instead of
        /// Action.
        /// </summary>
        protected ListCardConfigModel GetProfileRelatedWorkflow(Container container)
        {
            return new ListCardConfigModel()
            {
                Name = "Workflow",
                Container = container,
                RequiredFeatures = string.Empty,
                LabelConfig = new ContentModel()
                {
                    Pcid = 66077 //Workflow
                },
                Minimized = false,
                Action = new ActionConfigModel()
                {
                    LabelConfig = new ContentModel()
                    {
                        Pcid = 66078 //Process
                    },
                    ActionType = ActionType.LegacyPage,
                    Args = new System.Collections.Generic.Dictionary<string, string>() { { "Id", "entityId" } },
                    Link = new MenuItemModel()
                    {
                        Id = new Guid("DA3AEC17-FAA7-4037-BE81-C39A3E8E2AC2"),
                        Key = "WORKFLOWLAYOUT",
                        LaunchInNewWindow = true,
                        Name = "",
                        Order = -1,
                        CloseNavDrawer = false,
                        RenderTarget = Shared.NameValueLists.RenderTarget.Popup,
                        Path = @"/Core/Views/WorkflowProcess.aspx",
                        RequiresCognos = false,
                        Legacy = true,
                        Section = ""
                    },
                    Icon = Icons.WorkflowShowDialog
                },
                Item = new ListCardItemConfigModel()
                {
                    AlternateAction = new ActionConfigModel()
                    {
                        ActionType = ActionType.LegacyPage,
                        Args = new System.Collections.Generic.Dictionary<string, string>()
                        {{"StepInstanceId", "processStepInstanceId"},
                        {"StepType", "stepType"},
                        {"ProcessId", "wfProcessId"},
                        {"Entity", "entityType"},
                        {"ProcessStepId", "processStep.id"},
                        {"EntityId", "entityId"},
                        {"from", "from"}
                        },
                        Link = new MenuItemModel()
                        {
                            Id = new Guid("B0C88447-867F-4AA0-85F2-E9BA5241621A"),
                            Key = "WORKFLOWACTION",
                            LaunchInNewWindow = true,
                            Name = "",
                            Order = -1,
                            CloseNavDrawer = false,
                            RenderTarget = Shared.NameValueLists.RenderTarget.Popup,
                            RequiresCognos = false,
                            Legacy = true,
                            Section = "",
                            WindowFeatures = new WindowFeatures()
                            {
                                Width = 590,
                                Height = 530
                            }
                        },
                        UsePathOverride = true,
                        UseAccessibleOverride = true,
                        PathOverride = "actionUrl",
                        AccessibleOverride = "actionable",
                        Icon = Icons.WorkflowAction
                    },
                    Cells = new[]
                    {
                        new[]
                        {
                            new ListCardCellConfigModel()
                            {
                                // The item's AlternateAction link has no Path; with
                                // UsePathOverride set, the path is taken from each item's
                                // "actionUrl" field. With UseAccessibleOverride set, the
                                // "actionable" field decides accessibility. The popup opens at 590
                                // by 530, and Args forwards seven step and process values. This
                                // first row shows the process step and its status name.
                                FieldName = "processStep",
                                FieldType = FieldTypeEnum.Relationship,
                                LabelConfig = new LiteralModel()
                                {
                                    Value = string.Empty
                                }
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "stepStatus.name",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 203585
                                }
                            }
                        },
                        new[]
                        {
                            new ListCardCellConfigModel()
                            {
                                // The second row shows the workflow process definition without a
                                // caption and the date the action was performed, using the same
                                // "Last Updated" label id as the contracts and invoices cards.
                                FieldName = "workflowProcessDefinition",
                                FieldType = FieldTypeEnum.Relationship,
                                LabelConfig = new LiteralModel()
                                {
                                    Value = string.Empty
                                }
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "actionPerformedOn",
                                FieldType = FieldTypeEnum.Date,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 66079 //Last Updated
                                },
                                DateFormat = DateFormatEnum.DateTime
                            }
                        }
                    }
                }
            };
        }

        /// <summary>
        /// Builds the team folders card for six containers. It accepts the same set as the
        /// knowledge card minus ResourceRequest, so ResourceRequest and Budget both throw here.
        /// </summary>
        protected ListCardConfigModel GetProfileTeamFoldersCard(Container container)
        {
            // Set by the switch; every accepted container pairs the same first code with its own
            // second code.
            string requiredFeatures;
            switch (container)
            {
                case Container.Engagement:
                    requiredFeatures = "VTF&VE";
                    break;
                case Container.CompanyCode:
                    requiredFeatures = "VTF&VCC";
                    break;
                case Container.Opportunity:
                    requiredFeatures = "VTF&VO";
                    break;
                case Container.Project:
                    requiredFeatures = "VTF&VPJ";
                    break;
                case Container.Request:
                    requiredFeatures = "VTF&VRQ";
                    break;
                // Resource pairs with "VEM", matching the knowledge card's mapping for the same
                // container.
                case Container.Resource:
                    requiredFeatures = "VTF&VEM";
                    break;
                default:
                    throw new ArgumentOutOfRangeException("container", container,
                        string.Format(MissingContainerSwitchCaseException, container,
                            nameof(GetProfileTeamFoldersCard)));
            }

            // Starts minimized. The item action opens a tree view for identity "teamFolder" with
            // abbreviation "tmf", and the cells form two rows of two.
            return new ListCardConfigModel()
            {
                Name = "TeamFolders",
                Container = container,
                RequiredFeatures = requiredFeatures,
                LabelConfig = new ContentModel()
                {
                    Pcid = 60696 //Team Folders
                },
                Minimized = true,
                Item = new ListCardItemConfigModel()
                {
                    Action = new ActionConfigModel()
                    {
                        ActionType = ActionType.LegacyTreeviews,
                        Args =
                            new System.Collections.Generic.Dictionary<string, string>()
                            {{"identity", "teamFolder"}},
                        Link = new MenuItemModel()
                        {
                            EntityAbbreviation = "tmf"
                        }
                    },
                    Cells = new[]
                    {
                        new[]
                        {
                            new ListCardCellConfigModel()
                            {
                                // The first row holds the folder name without a caption and the
                                // leader's name. The leader cell reads "leaderId.name", a path
                                // through a field named leaderId, as written.
                                FieldName = "teamFolder.name",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new LiteralModel()
                                {
                                    Value = string.Empty
                                }
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "leaderId.name",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 66116 // Team Leader
                                },
                                TooltipConfig = new ContentModel()
                                {
                                    Pcid = 66216 // Team Folder Leader
                                }
                            }
                        },
                        new[]
                        {
                            new ListCardCellConfigModel()
                            {
                                // The second row holds the description without a caption and the
                                // "unread" count. That count is typed Currency with Precision set
                                // to 0, the only cell in this class that sets Precision.
                                FieldName = "description",
                                FieldType = FieldTypeEnum.String,
                                LabelConfig = new LiteralModel()
                                {
                                    Value = string.Empty
                                }
                            },
                            new ListCardCellConfigModel()
                            {
                                FieldName = "unread",
                                FieldType = FieldTypeEnum.Currency,
                                LabelConfig = new ContentModel()
                                {
                                    Pcid = 66115 // Discussion Count
                                },
                                TooltipConfig = new ContentModel()
                                {
                                    Pcid = 66215 // Team Folder Discussion Count
                                },
                                Precision = 0
                            }
                        }
                    }
                }
            };
        }
    }

}
