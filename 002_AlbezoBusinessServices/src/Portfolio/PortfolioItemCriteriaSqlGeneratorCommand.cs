/*
 * Turns filter selections into the text of a SQL query that picks project or portfolio ids. One of
 * four static factories fills the criteria properties, tags the command with a SqlType, and runs
 * it through the CSLA data portal. DataPortal_Execute then calls Execute_Execute, which parses
 * each criteria string as XML with XFactory and appends one clause per non-empty list through
 * generateSqlCondition. A shared counter, passed by ref, decides whether a clause needs a leading
 * AND. The query text and its SqlType come back in ExecuteResult; the command only builds the text
 * and never runs it.
 */
using System;
using System.Security;
using System.Security.Permissions;
using Csla;
using Albezo.CommonServices.BO;
using System.Text;
using System.Xml.Linq;

namespace Albezo.BusinessServices.Portfolio
{
    [Serializable()]
    public class PortfolioItemCriteriaSqlGeneratorCommand : CPCommandBase<PortfolioItemCriteriaSqlGeneratorCommand>
    {

        #region Business Properties

        /// <summary>
        /// Execute is the only value, and every factory sets it; DataPortal_Execute does nothing
        /// for any other value.
        /// </summary>
        public enum PortfolioItemCriteriaSqlGeneratorCommandType
        {
            Execute
        }

        /// <summary>
        /// Properties here use ReadProperty and LoadProperty, which in CSLA skip authorization and
        /// rule checks, so values set in the factory initializers pass straight through.
        /// </summary>
        public static readonly PropertyInfo<PortfolioItemCriteriaSqlGeneratorCommandType> CommandTypeProperty = RegisterProperty<PortfolioItemCriteriaSqlGeneratorCommandType>(c => c.CommandType);
        public PortfolioItemCriteriaSqlGeneratorCommandType CommandType
        {
            get { return ReadProperty(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value); }
        }

        /// <summary>
        /// Returns true unconditionally, so the SecurityException guards in the factories never
        /// fire as the code stands.
        /// </summary>
        public static bool CanExecuteCommand()
        {
            return true;
        }

        /// <summary>
        /// SqlType picks the branch in Execute_Execute. Its setter is private, so only the
        /// factories in this class set it, to Project, Scenario, Portfolio or Sql.
        /// </summary>
        public static readonly PropertyInfo<String> SqlTypeProperty = RegisterProperty<String>(c => c.SqlType);
        public String SqlType
        {
            get { return ReadProperty(SqlTypeProperty); }
            private set { LoadProperty(SqlTypeProperty, value); }
        }

        /// <summary>
        /// Each Criteria* string is expected to be empty or an XML fragment with any root element
        /// holding item children, each carrying a value attribute whose text becomes one quoted SQL
        /// value.
        /// </summary>
        public static readonly PropertyInfo<String> CriteriaCustomerProperty = RegisterProperty<String>(c => c.CriteriaCustomer);
        public String CriteriaCustomer
        {
            get { return ReadProperty(CriteriaCustomerProperty); }
            set { LoadProperty(CriteriaCustomerProperty, value); }
        }

        public static readonly PropertyInfo<String> CriteriaEngagementProperty = RegisterProperty<String>(c => c.CriteriaEngagement);
        public String CriteriaEngagement
        {
            get { return ReadProperty(CriteriaEngagementProperty); }
            set { LoadProperty(CriteriaEngagementProperty, value); }
        }

        public static readonly PropertyInfo<String> CriteriaProjectProperty = RegisterProperty<String>(c => c.CriteriaProject);
        public String CriteriaProject
        {
            get { return ReadProperty(CriteriaProjectProperty); }
            set { LoadProperty(CriteriaProjectProperty, value); }
        }

        public static readonly PropertyInfo<String> CriteriaProposedPhaseProperty = RegisterProperty<String>(c => c.CriteriaProposedPhase);
        public String CriteriaProposedPhase
        {
            get { return ReadProperty(CriteriaProposedPhaseProperty); }
            set { LoadProperty(CriteriaProposedPhaseProperty, value); }
        }

        public static readonly PropertyInfo<String> CriteriaResourceProperty = RegisterProperty<String>(c => c.CriteriaResource);
        public String CriteriaResource
        {
            get { return ReadProperty(CriteriaResourceProperty); }
            set { LoadProperty(CriteriaResourceProperty, value); }
        }

        public static readonly PropertyInfo<String> CriteriaProjectStatusProperty = RegisterProperty<String>(c => c.CriteriaProjectStatus);
        public String CriteriaProjectStatus
        {
            get { return ReadProperty(CriteriaProjectStatusProperty); }
            set { LoadProperty(CriteriaProjectStatusProperty, value); }
        }

        public static readonly PropertyInfo<String> CriteriaEngagementCategoryProperty = RegisterProperty<String>(c => c.CriteriaEngagementCategory);
        public String CriteriaEngagementCategory
        {
            get { return ReadProperty(CriteriaEngagementCategoryProperty); }
            set { LoadProperty(CriteriaEngagementCategoryProperty, value); }
        }

        public static readonly PropertyInfo<String> CriteriaScenarioProperty = RegisterProperty<String>(c => c.CriteriaScenario);
        public String CriteriaScenario
        {
            get { return ReadProperty(CriteriaScenarioProperty); }
            set { LoadProperty(CriteriaScenarioProperty, value); }
        }

        public static readonly PropertyInfo<String> CriteriaOpportunityProperty = RegisterProperty<String>(c => c.CriteriaOpportunity);
        public String CriteriaOpportunity
        {
            get { return ReadProperty(CriteriaOpportunityProperty); }
            set { LoadProperty(CriteriaOpportunityProperty, value); }
        }

        public static readonly PropertyInfo<String> CriteriaPortfolioCategoryProperty = RegisterProperty<String>(c => c.CriteriaPortfolioCategory);
        public String CriteriaPortfolioCategory
        {
            get { return ReadProperty(CriteriaPortfolioCategoryProperty); }
            set { LoadProperty(CriteriaPortfolioCategoryProperty, value); }
        }

        public static readonly PropertyInfo<String> CriteriaFiscalPeriodProperty = RegisterProperty<String>(c => c.CriteriaFiscalPeriod);
        public String CriteriaFiscalPeriod
        {
            get { return ReadProperty(CriteriaFiscalPeriodProperty); }
            set { LoadProperty(CriteriaFiscalPeriodProperty, value); }
        }

        public static readonly PropertyInfo<String> CriteriaPortfolioCode1Property = RegisterProperty<String>(c => c.CriteriaPortfolioCode1);
        public String CriteriaPortfolioCode1
        {
            get { return ReadProperty(CriteriaPortfolioCode1Property); }
            set { LoadProperty(CriteriaPortfolioCode1Property, value); }
        }

        public static readonly PropertyInfo<String> CriteriaPortfolioCode2Property = RegisterProperty<String>(c => c.CriteriaPortfolioCode2);
        public String CriteriaPortfolioCode2
        {
            get { return ReadProperty(CriteriaPortfolioCode2Property); }
            set { LoadProperty(CriteriaPortfolioCode2Property, value); }
        }

        public static readonly PropertyInfo<String> CriteriaPortfolioCode3Property = RegisterProperty<String>(c => c.CriteriaPortfolioCode3);
        public String CriteriaPortfolioCode3
        {
            get { return ReadProperty(CriteriaPortfolioCode3Property); }
            set { LoadProperty(CriteriaPortfolioCode3Property, value); }
        }

        public static readonly PropertyInfo<String> CriteriaStdMetricProperty = RegisterProperty<String>(c => c.CriteriaStdMetric);
        public String CriteriaStdMetric
        {
            get { return ReadProperty(CriteriaStdMetricProperty); }
            set { LoadProperty(CriteriaStdMetricProperty, value); }
        }

        /// <summary>
        /// Raw query text used only by the Sql branch, which copies it into the result unchanged.
        /// </summary>
        public static readonly PropertyInfo<String> SqlProperty = RegisterProperty<String>(c => c.CriteriaSql);
        public String CriteriaSql
        {
            get { return ReadProperty(SqlProperty); }
            set { LoadProperty(SqlProperty, value); }
        }

        /// <summary>
        /// Filled at the end of Execute_Execute; read it from the command object that
        /// DataPortal.Execute returns.
        /// </summary>
        public static readonly PropertyInfo<ExecuteResultObject> ExecuteResultProperty = RegisterProperty<ExecuteResultObject>(c => c.ExecuteResult);
        public ExecuteResultObject ExecuteResult
        {
            get { return ReadProperty(ExecuteResultProperty); }
            set { LoadProperty(ExecuteResultProperty, value); }
        }
        #endregion

        #region Factory Methods

        /// <summary>
        /// DataPortal.Execute runs DataPortal_Execute on this new instance and returns the executed
        /// command. Any project filter passed as null, empty or whitespace adds no clause, because
        /// XFactory returns null for it.
        /// </summary>
        public static PortfolioItemCriteriaSqlGeneratorCommand GenerateSqlCriteriaProject(String criteriaCustomer, String criteriaEngagement, String criteriaProject, String criteriaProposedPhase, String criteriaResource, String criteriaProjectStatus, String criteriaEngagementCategory)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            return DataPortal.Execute<PortfolioItemCriteriaSqlGeneratorCommand>(new PortfolioItemCriteriaSqlGeneratorCommand
            {
                CommandType = PortfolioItemCriteriaSqlGeneratorCommandType.Execute,
                SqlType = "Project",
                CriteriaCustomer = criteriaCustomer,
                CriteriaEngagement = criteriaEngagement,
                CriteriaProject = criteriaProject,
                CriteriaProposedPhase = criteriaProposedPhase,
                CriteriaResource = criteriaResource,
                CriteriaProjectStatus = criteriaProjectStatus,
                CriteriaEngagementCategory = criteriaEngagementCategory
            });
        }

        /// <summary>
        /// With both filters empty, the Scenario query keeps only its fixed join and deleted
        /// conditions.
        /// </summary>
        public static PortfolioItemCriteriaSqlGeneratorCommand GenerateSqlCriteriaScenario(String criteriaScenario, String criteriaOpportunity)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            return DataPortal.Execute<PortfolioItemCriteriaSqlGeneratorCommand>(new PortfolioItemCriteriaSqlGeneratorCommand
            {
                CommandType = PortfolioItemCriteriaSqlGeneratorCommandType.Execute,
                SqlType = "Scenario",
                CriteriaScenario = criteriaScenario,
                CriteriaOpportunity = criteriaOpportunity
            });
        }

        /// <summary>
        /// Sets the portfolio filters and tags the command Portfolio; empty filters add no clause.
        /// </summary>
        public static PortfolioItemCriteriaSqlGeneratorCommand GenerateSqlCriteriaPortfolio(String criteriaPortfolioCategory, String criteriaFiscalPeriod,
            String criteriaPortfolioCode1, String criteriaPortfolioCode2, String criteriaPortfolioCode3, String criteriaStdMetric)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            return DataPortal.Execute<PortfolioItemCriteriaSqlGeneratorCommand>(new PortfolioItemCriteriaSqlGeneratorCommand
            {
                CommandType = PortfolioItemCriteriaSqlGeneratorCommandType.Execute,
                SqlType = "Portfolio",
                CriteriaPortfolioCategory = criteriaPortfolioCategory,
                CriteriaFiscalPeriod = criteriaFiscalPeriod,
                CriteriaPortfolioCode1 = criteriaPortfolioCode1,
                CriteriaPortfolioCode2 = criteriaPortfolioCode2,
                CriteriaPortfolioCode3 = criteriaPortfolioCode3,
                CriteriaStdMetric = criteriaStdMetric
            });
        }

        /// <summary>
        /// The given text is copied into the result as is, with no XML parsing or quote doubling on
        /// this path.
        /// </summary>
        public static PortfolioItemCriteriaSqlGeneratorCommand GenerateSqlCriteriaSql(String criteriaSql)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            return DataPortal.Execute<PortfolioItemCriteriaSqlGeneratorCommand>(new PortfolioItemCriteriaSqlGeneratorCommand
            {
                CommandType = PortfolioItemCriteriaSqlGeneratorCommandType.Execute,
                SqlType = "Sql",
                CriteriaSql = criteriaSql
            });
        }

        /// <summary>
        /// Null, empty or whitespace input yields null, which generateSqlCondition treats as no
        /// filter. Anything else must be well-formed XML with a single root, or XElement.Parse
        /// throws XmlException and the command fails.
        /// </summary>
        private XElement XFactory(String xmlContent)
        {
            if (String.IsNullOrWhiteSpace(xmlContent))
                return null;

            return XElement.Parse(xmlContent);
        }

        #region Database Access and Object Creation

        /// <summary>
        /// Called by the data portal when a factory runs DataPortal.Execute; the CommandType check
        /// is the only dispatch.
        /// </summary>
        protected override void DataPortal_Execute()
        {
            if (CommandType == PortfolioItemCriteriaSqlGeneratorCommandType.Execute)
            {
                Execute_Execute();
            }
        }

        /// <summary>
        /// Appends one clause for a criteria element that has child elements; otherwise it does
        /// nothing and leaves count unchanged. count holds how many clauses already follow WHERE:
        /// above zero, the new clause is joined with AND, and it is incremented so later clauses
        /// join too. Example with count 0 and items A and O'Neil under prefix " customerid IN (":
        /// appends customerid IN ('A','O''Neil') and count becomes 1.
        /// </summary>
        private void generateSqlCondition(StringBuilder accumulator, String prefix, XElement xData, String suffix, ref int count)
        {
            if (xData != null && xData.HasElements)
            {
                if (count > 0)
                    accumulator.Append(" AND");

                ++count;

                accumulator.Append(prefix);

                // Only item children are read. Each one must have a value attribute, since a
                // missing one makes Attribute return null and .Value then throws
                // NullReferenceException. Single quotes inside a value are doubled, the SQL way of
                // writing a quote within a quoted literal.
                foreach (XElement xElement in xData.Elements(XName.Get("item")))
                {
                    accumulator.AppendFormat("'{0}',", xElement.Attribute(XName.Get("value")).Value.Replace("'", "''"));
                }

                // Drops the comma left after the last quoted value, before the suffix closes the
                // list.
                accumulator.Remove(accumulator.Length - 1, 1);

                accumulator.Append(suffix);
            }
        }

        /// <summary>
        /// Builds the query in a StringBuilder with a 1024-character starting capacity. iCount is
        /// the clause counter shared by every generateSqlCondition call in one branch. A SqlType
        /// matching no case gives an empty query string.
        /// </summary>
        private void Execute_Execute()
        {
            StringBuilder sbAccumulator = new StringBuilder(1024);
            Int32 iCount = 0;

            switch (SqlType)
            {
                case "Project":
                    {
                        XElement xCustomer = XFactory(CriteriaCustomer);
                        XElement xEngagement = XFactory(CriteriaEngagement);
                        XElement xProject = XFactory(CriteriaProject);
                        XElement xProposedPhase = XFactory(CriteriaProposedPhase);
                        XElement xResource = XFactory(CriteriaResource);
                        XElement xProjectStatus = XFactory(CriteriaProjectStatus);
                        XElement xEngagementCategory = XFactory(CriteriaEngagementCategory);

                        // The WHERE is always completed by the trailing deleted = 0, so the
                        // statement stays complete even when no filter applies.
                        sbAccumulator.Append("SELECT projectid, name FROM project WHERE ");

                        generateSqlCondition(sbAccumulator, " customerid IN (", xCustomer, ")", ref iCount);

                        generateSqlCondition(sbAccumulator, " engagementid IN (", xEngagement, ")", ref iCount);

                        generateSqlCondition(sbAccumulator, " projectid IN (", xProject, ")", ref iCount);

                        // The proposed-phase, resource and engagement-category filters reach
                        // project ids through nested subqueries on other tables; their suffixes
                        // close both the IN list and every open subquery.
                        generateSqlCondition(sbAccumulator, " projectid IN (SELECT projectid FROM project WHERE proposedphase IN (", xProposedPhase, ") AND deleted = 0)", ref iCount);

                        generateSqlCondition(sbAccumulator, " projectid IN (SELECT projectid FROM managemember WHERE resourceid IN (SELECT resourceid FROM workgroupmember WHERE resourceid IN (", xResource, ")))", ref iCount);

                        generateSqlCondition(sbAccumulator, " projectstatus IN (", xProjectStatus, ")", ref iCount);

                        generateSqlCondition(sbAccumulator, " engagementid IN (SELECT engagementid FROM engagement WHERE lineofbusiness IN (", xEngagementCategory, "))", ref iCount);

                        // With one or more filters, deleted = 0 is joined with AND. Example: only
                        // customer A gives SELECT projectid, name FROM project WHERE customerid IN
                        // ('A') AND deleted = 0, with extra spaces. No filters give WHERE deleted
                        // = 0.
                        if (iCount > 0)
                            sbAccumulator.Append(" AND");

                        sbAccumulator.Append(" deleted = 0");
                    }
                    break;
                case "Scenario":
                    {
                        XElement xScenario = XFactory(CriteriaScenario);
                        XElement xOpportunity = XFactory(CriteriaOpportunity);

                        // The base query already has join conditions after WHERE, so iCount is
                        // bumped to 1 and each scenario or opportunity clause is prefixed with
                        // AND.
                        sbAccumulator.Append("SELECT DISTINCT p.projectid, p.name FROM scenariomember sm, opportunity o, project p WHERE o.opportunityid = p.opportunityid AND o.deleted = 0 AND p.deleted = 0 AND sm.scenariomemberid = o.opportunityid ");
                        ++iCount;

                        generateSqlCondition(sbAccumulator, " scenarioid IN (", xScenario, ")", ref iCount);

                        generateSqlCondition(sbAccumulator, " scenariomemberid IN (", xOpportunity, ")", ref iCount);
                    }
                    break;
                case "Portfolio":
                    {
                        XElement xPortfolioCategory = XFactory(CriteriaPortfolioCategory);
                        XElement xFiscalPeriod = XFactory(CriteriaFiscalPeriod);
                        XElement xPortfolioCode1 = XFactory(CriteriaPortfolioCode1);
                        XElement xPortfolioCode2 = XFactory(CriteriaPortfolioCode2);
                        XElement xPortfolioCode3 = XFactory(CriteriaPortfolioCode3);
                        XElement xStdMetric = XFactory(CriteriaStdMetric);

                        // The alias projectid gives the portfolio id the same column name that the
                        // Project and Scenario queries return.
                        sbAccumulator.Append("SELECT DISTINCT p.portfolioid AS projectid FROM portfolio p WHERE ");

                        generateSqlCondition(sbAccumulator, " p.portfoliocategoryid IN (", xPortfolioCategory, ")", ref iCount);

                        // These clauses use = with an empty suffix instead of an IN list, so a
                        // single item gives, for example, p.fpbillingofficeid = 'X'.
                        generateSqlCondition(sbAccumulator, " p.fpbillingofficeid = ", xFiscalPeriod, "", ref iCount);

                        generateSqlCondition(sbAccumulator, " pfcode1 = ", xPortfolioCode1, "", ref iCount);

                        generateSqlCondition(sbAccumulator, " pfcode2 = ", xPortfolioCode2, "", ref iCount);

                        generateSqlCondition(sbAccumulator, " pfcode3 = ", xPortfolioCode3, "", ref iCount);

                        // With no portfolio filter, nothing would follow WHERE, so 1 = 1 keeps the
                        // statement complete.
                        if (iCount == 0)
                            sbAccumulator.Append(" 1 = 1");
                    }
                    break;
                case "Sql":
                    // Copied as given; nothing else is appended on this path.
                    sbAccumulator.Append(CriteriaSql);
                    break;
            }

            // SqlType travels with the text so the caller can tell which branch built it.
            ExecuteResult = new ExecuteResultObject(sbAccumulator.ToString(), SqlType);
        }
        #endregion
        #endregion
        #region ExecuteResult nested class

        /// <summary>
        /// Result pair whose setters are private and set only by the two-argument constructor; the
        /// parameterless constructor leaves both properties unset.
        /// </summary>
        [Serializable()]
        public class ExecuteResultObject : CPReadOnlyBase<ExecuteResultObject>
        {
            #region Business Properties

            public static readonly PropertyInfo<String> SqlTypeProperty = RegisterProperty<String>(c => c.SqlType);
            public String SqlType
            {
                get { return GetProperty(SqlTypeProperty); }
                private set { LoadProperty(SqlTypeProperty, value); }
            }

            public static readonly PropertyInfo<String> GeneratedSqlProperty = RegisterProperty<String>(c => c.GeneratedSql);
            public String GeneratedSql
            {
                get { return GetProperty(GeneratedSqlProperty); }
                private set { LoadProperty(GeneratedSqlProperty, value); }
            }

            #endregion
            public ExecuteResultObject()
            {
            }

            public ExecuteResultObject(String generatedSql, String sqlType)
            {
                GeneratedSql = generatedSql;
                SqlType = sqlType;
            }

        }
        #endregion
    }
}
