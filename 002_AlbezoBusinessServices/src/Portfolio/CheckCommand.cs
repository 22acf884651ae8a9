/*
 * Runs one of many small portfolio, project, caption and survey lookups against a SQL Server
 * database, choosing the lookup by the CommandType string. Each static factory method checks
 * CanExecuteCommand, builds a new instance with CommandType and only the inputs that lookup needs,
 * then calls DataPortal_Execute directly on that instance. DataPortal_Execute switches on
 * CommandType and runs either inline SQL or a stored procedure through an Enterprise Library
 * SqlDatabase. It writes the outcome into one of the shared result properties (ReturnString,
 * ReturnBoolean, ReturnGuid, ReturnDecimal, ProjectMetrics, MetricsHeader, the caption labels or
 * the disable flags). Callers read the result from the returned instance, and which property holds
 * it depends on the command.
 */
using System;
using System.Security;
using System.Text;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;

using Csla;
using Csla.Data;

using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;


namespace Albezo.BusinessServices.Portfolio
{
    /// <summary>
    /// Check Rollup Portfolio By Portfolio ID
    /// </summary>
    [Serializable()]
    public class CheckCommand : Albezo.CommonServices.BO.CPCommandBase<CheckCommand>
    {

        /// <summary>
        /// Switch key for DataPortal_Execute. Each factory stores one exact case label here, and a
        /// value matching no label reaches the default branch, which throws
        /// NotImplementedException, so a factory string and its case label must always change
        /// together.
        /// </summary>
        public static readonly PropertyInfo<string> CommandTypeProperty = RegisterProperty<string>(c => c.CommandType);
        public static readonly PropertyInfo<Guid> FiscalYearIdProperty = RegisterProperty<Guid>(c => c.FiscalYearId);
        /// <summary>
        /// Input only, bound under the period parameter name that each query or procedure expects;
        /// it travels with FiscalYearId in every portfolio summary command.
        /// </summary>
        public static readonly PropertyInfo<Guid> FiscalPeriodIdProperty = RegisterProperty<Guid>(c => c.FiscalPeriodId);
        /// <summary>
        /// Portfolio key used by most commands. GetScenario matches it against Scenario.EntityId
        /// rather than a PortfolioId column.
        /// </summary>
        public static readonly PropertyInfo<Guid> PortFolioIdProperty = RegisterProperty<Guid>(c => c.PortFolioId);
        /// <summary>
        /// Status filter string, named prjstat or status in the factory signatures. Only
        /// GetFilterproStatus replaces null with an empty string; every other command binds it
        /// exactly as set.
        /// </summary>
        public static readonly PropertyInfo<string> pstatusProperty = RegisterProperty<string>(c => c.pstatus);
        public static readonly PropertyInfo<decimal> PageNoProperty = RegisterProperty<decimal>(c => c.PageNo);
        /// <summary>
        /// Rows per page for the paged metric status procedure, bound as Int32 and ignored by every
        /// other command.
        /// </summary>
        public static readonly PropertyInfo<int> PageSizeProperty = RegisterProperty<int>(c => c.PageSize);
        public static readonly PropertyInfo<string> typeProperty = RegisterProperty<string>(c => c.type);
        /// <summary>
        /// Language passed to the two MTS_ code-text procedures, and to no other command.
        /// </summary>
        public static readonly PropertyInfo<string> languageProperty = RegisterProperty<string>(c => c.language);
        public static readonly PropertyInfo<Boolean> ITDFlagProperty = RegisterProperty<Boolean>(c => c.ITDFlag);
        /// <summary>
        /// Registered like the other inputs, but DataPortal_Execute never binds it in any of its
        /// cases.
        /// </summary>
        public static readonly PropertyInfo<Guid> CodeIdProperty = RegisterProperty<Guid>(c => c.CodeId);

        public static readonly PropertyInfo<string> ItemProperty = RegisterProperty<string>(c => c.Item);
        /// <summary>
        /// Project key for the per-project lookups (phase, status, competitor, objective) and for
        /// the single-project metric procedure.
        /// </summary>
        public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);

        /// <summary>
        /// Carries three different meanings by command: the pipe-separated caption key for
        /// GetCaption, the procedure name checked by CustomSPExists, and the procedure name that
        /// RunOverallHealthSP actually executes.
        /// </summary>
        public static readonly PropertyInfo<string> KeyProperty = RegisterProperty<string>(c => c.Key);

        public static readonly PropertyInfo<string> CurrencyProperty = RegisterProperty<string>(c => c.Currency);
        public static readonly PropertyInfo<int> CapitalProperty = RegisterProperty<int>(c => c.Capital);
        /// <summary>
        /// Comparison operation text passed first to dbo.FPF_VarianceStatus.
        /// </summary>
        public static readonly PropertyInfo<string> OperationProperty = RegisterProperty<string>(c => c.Operation);
        /// <summary>
        /// This and the next three decimals are inputs to GetVarianceStatus only. They are bound as
        /// DbType.Double, so they are sent as floating-point values rather than exact decimals.
        /// </summary>
        public static readonly PropertyInfo<decimal> VarianceProperty = RegisterProperty<decimal>(c => c.Variance);
        public static readonly PropertyInfo<decimal> TargetStartProperty = RegisterProperty<decimal>(c => c.TargetStart);
        public static readonly PropertyInfo<decimal> ProblemStartProperty = RegisterProperty<decimal>(c => c.ProblemStart);
        public static readonly PropertyInfo<decimal> TargetvalueProperty = RegisterProperty<decimal>(c => c.Targetvalue);

        /// <summary>
        /// Metric key used only by IPITeamMetricCalcType to find the metric's calculation type
        /// code.
        /// </summary>
        public static readonly PropertyInfo<Guid> MetricIdProperty = RegisterProperty<Guid>(c => c.MetricId);
        public static readonly PropertyInfo<Guid> SurveyIdProperty = RegisterProperty<Guid>(c => c.SurveyId);


        /// <summary>
        /// This and the next three properties are result slots shared by many commands; each
        /// command fills at most the ones it needs and leaves the rest untouched.
        /// </summary>
        public static readonly PropertyInfo<string> ReturnStringProperty = RegisterProperty<string>(c => c.ReturnString);
        public static readonly PropertyInfo<bool> ReturnBooleanProperty = RegisterProperty<bool>(c => c.ReturnBoolean);
        public static readonly PropertyInfo<Guid> ReturnGuidProperty = RegisterProperty<Guid>(c => c.ReturnGuid);
        public static readonly PropertyInfo<decimal> ReturnDecimalProperty = RegisterProperty<decimal>(c => c.ReturnDecimal);

        public static readonly PropertyInfo<decimal> ScenarioTotalProperty = RegisterProperty<decimal>(c => c.ScenarioTotal);
        public static readonly PropertyInfo<decimal> SefforttotalProperty = RegisterProperty<decimal>(c => c.Sefforttotal);

        /// <summary>
        /// This and the next five flags are filled only by IsCodeTextUnUsed, one for each of the
        /// Code1–Code3 and Text1–Text3 items of the requested type.
        /// </summary>
        public static readonly PropertyInfo<bool> mbDisableCode1Property = RegisterProperty<bool>(c => c.mbDisableCode1);
        public static readonly PropertyInfo<bool> mbDisableCode2Property = RegisterProperty<bool>(c => c.mbDisableCode2);
        public static readonly PropertyInfo<bool> mbDisableCode3Property = RegisterProperty<bool>(c => c.mbDisableCode3);
        public static readonly PropertyInfo<bool> mbDisableText1Property = RegisterProperty<bool>(c => c.mbDisableText1);
        public static readonly PropertyInfo<bool> mbDisableText2Property = RegisterProperty<bool>(c => c.mbDisableText2);
        public static readonly PropertyInfo<bool> mbDisableText3Property = RegisterProperty<bool>(c => c.mbDisableText3);
        /// <summary>
        /// This and the next five labels are filled only by GetCodeTextCaptions, using the same six
        /// item suffixes as the disable flags.
        /// </summary>
        public static readonly PropertyInfo<string> LblCode1Property = RegisterProperty<string>(c => c.LblCode1);
        public static readonly PropertyInfo<string> LblCode2Property = RegisterProperty<string>(c => c.LblCode2);
        public static readonly PropertyInfo<string> LblCode3Property = RegisterProperty<string>(c => c.LblCode3);
        public static readonly PropertyInfo<string> LblText1Property = RegisterProperty<string>(c => c.LblText1);
        public static readonly PropertyInfo<string> LblText2Property = RegisterProperty<string>(c => c.LblText2);
        public static readonly PropertyInfo<string> LblText3Property = RegisterProperty<string>(c => c.LblText3);

        /// <summary>
        /// DataSet result reused by several unrelated commands (metric status, summaries,
        /// scenarios, surveys, calc type), so its tables and columns depend on which command ran.
        /// </summary>
        public static readonly PropertyInfo<DataSet> ProjectMetricsProperty = RegisterProperty<DataSet>(c => c.ProjectMetrics);
        /// <summary>
        /// Filled only by GetMetricsHeader, and kept separate from ProjectMetrics so a caller can
        /// hold headers and metric rows at once.
        /// </summary>
        public static readonly PropertyInfo<DataSet> MetricsHeaderProperty = RegisterProperty<DataSet>(c => c.MetricsHeader);

        /// <summary>
        /// This and Mandatory are filled only by GetTitleSetting from the matching TitleDefinition
        /// row.
        /// </summary>
        public static readonly PropertyInfo<Boolean> UnusedProperty = RegisterProperty<Boolean>(c => c.Unused);
        public static readonly PropertyInfo<Boolean> MandatoryProperty = RegisterProperty<Boolean>(c => c.Mandatory);


        public static readonly PropertyInfo<Guid> UserIdProperty = RegisterProperty<Guid>(c => c.UserId);


        private const string NULLID = "00000000-0000-0000-0000-000000000000";

        /// <summary>
        /// Executability test.  Always returns true.
        /// </summary>
        /// <returns><code><b>true</b></code></returns>
        public static Boolean CanExecuteCommand()
        {
            // Returns true unconditionally, so the SecurityException guard in each factory never
            // fires; changing this one method gates every factory at once.
            return true;
        }


        /// <summary>
        /// Like every property below, the getter uses ReadProperty and the setter uses
        /// LoadProperty, so assignments skip CSLA property authorization and business-rule checks;
        /// that lets object initializers in the factories set values freely.
        /// </summary>
        public string CommandType
        {
            get { return ReadProperty(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value); }
        }

        public Guid FiscalYearId
        {
            get { return ReadProperty(FiscalYearIdProperty); }
            set { LoadProperty(FiscalYearIdProperty, value); }
        }

        public Guid FiscalPeriodId
        {
            get { return ReadProperty(FiscalPeriodIdProperty); }
            set { LoadProperty(FiscalPeriodIdProperty, value); }
        }

        public Guid PortFolioId
        {
            get { return ReadProperty(PortFolioIdProperty); }
            set { LoadProperty(PortFolioIdProperty, value); }
        }
        /// <summary>
        /// Its lowercase name is the one the factories' object initializers assign to, so renaming
        /// it touches every status-filtered factory.
        /// </summary>
        public string pstatus
        {
            get { return ReadProperty(pstatusProperty); }
            set { LoadProperty(pstatusProperty, value); }
        }

        /// <summary>
        /// Holds the widened page number; set only by the paged metric status factory.
        /// </summary>
        public decimal PageNo
        {
            get { return ReadProperty(PageNoProperty); }
            set { LoadProperty(PageNoProperty, value); }
        }
        public int PageSize
        {
            get { return ReadProperty(PageSizeProperty); }
            set { LoadProperty(PageSizeProperty, value); }
        }
        public string type
        {
            get { return ReadProperty(typeProperty); }
            set { LoadProperty(typeProperty, value); }
        }
        public string language
        {
            get { return ReadProperty(languageProperty); }
            set { LoadProperty(languageProperty, value); }
        }
        public Boolean ITDFlag
        {
            get { return ReadProperty(ITDFlagProperty); }
            set { LoadProperty(ITDFlagProperty, value); }
        }
        public Guid CodeId
        {
            get { return ReadProperty(CodeIdProperty); }
            set { LoadProperty(CodeIdProperty, value); }
        }


        public string Item
        {
            get { return ReadProperty(ItemProperty); }
            set { LoadProperty(ItemProperty, value); }
        }
        public Guid ProjectId
        {
            get { return ReadProperty(ProjectIdProperty); }
            set { LoadProperty(ProjectIdProperty, value); }
        }
        /// <summary>
        /// Shared by three commands with different meanings; see KeyProperty.
        /// </summary>
        public string Key
        {
            get { return ReadProperty(KeyProperty); }
            set { LoadProperty(KeyProperty, value); }
        }

        public string Currency
        {
            get { return ReadProperty(CurrencyProperty); }
            set { LoadProperty(CurrencyProperty, value); }
        }
        public int Capital
        {
            get { return ReadProperty(CapitalProperty); }
            set { LoadProperty(CapitalProperty, value); }
        }
        public string Operation
        {
            get { return ReadProperty(OperationProperty); }
            set { LoadProperty(OperationProperty, value); }
        }
        public decimal Variance
        {
            get { return ReadProperty(VarianceProperty); }
            set { LoadProperty(VarianceProperty, value); }
        }
        public decimal TargetStart
        {
            get { return ReadProperty(TargetStartProperty); }
            set { LoadProperty(TargetStartProperty, value); }
        }
        public decimal ProblemStart
        {
            get { return ReadProperty(ProblemStartProperty); }
            set { LoadProperty(ProblemStartProperty, value); }
        }
        public decimal Targetvalue
        {
            get { return ReadProperty(TargetvalueProperty); }
            set { LoadProperty(TargetvalueProperty, value); }
        }

        public Guid MetricId
        {
            get { return ReadProperty(MetricIdProperty); }
            set { LoadProperty(MetricIdProperty, value); }
        }
        public Guid SurveyId
        {
            get { return ReadProperty(SurveyIdProperty); }
            set { LoadProperty(SurveyIdProperty, value); }
        }

        /// <summary>
        /// GetFilterproStatus and GetSurveyaccesscode append to this value instead of replacing it.
        /// Since each factory uses a fresh instance, accumulation starts from the initial value,
        /// and C# string concatenation treats null as empty.
        /// </summary>
        public string ReturnString
        {
            get { return ReadProperty(ReturnStringProperty); }
            set { LoadProperty(ReturnStringProperty, value); }
        }
        public Boolean ReturnBoolean
        {
            get { return ReadProperty(ReturnBooleanProperty); }
            set { LoadProperty(ReturnBooleanProperty, value); }
        }
        /// <summary>
        /// Set by GetCandidatePrmObj and GetObjective from the last row their readers return.
        /// </summary>
        public Guid ReturnGuid
        {
            get { return ReadProperty(ReturnGuidProperty); }
            set { LoadProperty(ReturnGuidProperty, value); }
        }
        /// <summary>
        /// Receives the converted output parameter from the engagement effort, cost and billing
        /// procedures.
        /// </summary>
        public decimal ReturnDecimal
        {
            get { return ReadProperty(ReturnDecimalProperty); }
            set { LoadProperty(ReturnDecimalProperty, value); }
        }
        public decimal ScenarioTotal
        {
            get { return ReadProperty(ScenarioTotalProperty); }
            set { LoadProperty(ScenarioTotalProperty, value); }
        }
        public decimal Sefforttotal
        {
            get { return ReadProperty(SefforttotalProperty); }
            set { LoadProperty(SefforttotalProperty, value); }
        }

        public Boolean mbDisableCode1
        {
            get { return ReadProperty(mbDisableCode1Property); }
            set { LoadProperty(mbDisableCode1Property, value); }
        }
        public Boolean mbDisableCode2
        {
            get { return ReadProperty(mbDisableCode2Property); }
            set { LoadProperty(mbDisableCode2Property, value); }
        }
        public Boolean mbDisableCode3
        {
            get { return ReadProperty(mbDisableCode3Property); }
            set { LoadProperty(mbDisableCode3Property, value); }
        }

        public Boolean mbDisableText1
        {
            get { return ReadProperty(mbDisableText1Property); }
            set { LoadProperty(mbDisableText1Property, value); }
        }
        public Boolean mbDisableText2
        {
            get { return ReadProperty(mbDisableText2Property); }
            set { LoadProperty(mbDisableText2Property, value); }
        }
        public Boolean mbDisableText3
        {
            get { return ReadProperty(mbDisableText3Property); }
            set { LoadProperty(mbDisableText3Property, value); }
        }

        public string LblCode1
        {
            get { return ReadProperty(LblCode1Property); }
            set { LoadProperty(LblCode1Property, value); }
        }
        public string LblCode2
        {
            get { return ReadProperty(LblCode2Property); }
            set { LoadProperty(LblCode2Property, value); }
        }
        public string LblCode3
        {
            get { return ReadProperty(LblCode3Property); }
            set { LoadProperty(LblCode3Property, value); }
        }
        public string LblText1
        {
            get { return ReadProperty(LblText1Property); }
            set { LoadProperty(LblText1Property, value); }
        }
        public string LblText2
        {
            get { return ReadProperty(LblText2Property); }
            set { LoadProperty(LblText2Property, value); }
        }
        public string LblText3
        {
            get { return ReadProperty(LblText3Property); }
            set { LoadProperty(LblText3Property, value); }
        }

        /// <summary>
        /// Assigned the whole DataSet returned by ExecuteDataSet, so every result set a procedure
        /// produces appears as a separate table.
        /// </summary>
        public DataSet ProjectMetrics
        {
            get { return ReadProperty(ProjectMetricsProperty); }
            set { LoadProperty(ProjectMetricsProperty, value); }
        }

        public DataSet MetricsHeader
        {
            get { return ReadProperty(MetricsHeaderProperty); }
            set { LoadProperty(MetricsHeaderProperty, value); }
        }

        public Boolean Unused
        {
            get { return ReadProperty(UnusedProperty); }
            set { LoadProperty(UnusedProperty, value); }
        }
        public Boolean Mandatory
        {
            get { return ReadProperty(MandatoryProperty); }
            set { LoadProperty(MandatoryProperty, value); }
        }

        /// <summary>
        /// Despite its name, several commands bind this as a resource or operator id.
        /// </summary>
        public Guid UserId
        {
            get { return ReadProperty(UserIdProperty); }
            set { LoadProperty(UserIdProperty, value); }
        }


        #region Factory Methods

        /// <summary>
        /// Factory method.  Executes a CheckCommand. which returns a CheckCommand object containing the executed paramenters
        /// </summary>
        /// <param name="fiscalYearId"></param>
        /// <returns></returns>
        public static CheckCommand GetFiscalYearName(Guid fiscalYearId)
        {

            // The check comes before any object is built, so a future denial throws before any
            // database work starts.
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // Read ReturnString afterwards; it stays unset when no non-deleted fiscal year has
            // this id.
            var cmdReturn = new CheckCommand{ CommandType = "GetFiscalYearName", FiscalYearId = fiscalYearId};
            cmdReturn.DataPortal_Execute();
            return cmdReturn;
        }

        public static CheckCommand GetFiscalPeriodName(Guid fiscalPeriodId)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // Read ReturnString afterwards, filled from the Period column of the first matching
            // non-deleted row.
            var cmdReturn = new CheckCommand{ CommandType = "GetFiscalPeriodName", FiscalPeriodId = fiscalPeriodId};
            cmdReturn.DataPortal_Execute();
            return cmdReturn;
        }

        public static CheckCommand IsRollupPortfolio(Guid portFolioId)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // ReturnBoolean becomes true only when a Portfolio row with this id also has
            // portfoliotype 'POR'; an unknown id and a non-'POR' portfolio both give false.
            var cmdReturn = new CheckCommand{ CommandType = "IsRollupPortfolio", PortFolioId = portFolioId};
            cmdReturn.DataPortal_Execute();
            return cmdReturn;
        }

        public static CheckCommand GetFilterproStatus(String pstatus)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // ReturnString collects every Description the filter function returns, each followed
            // by "<BR>"; for example, two rows "Open" and "Closed" give "Open<BR>Closed<BR>".
            var cmdReturn = new CheckCommand{ CommandType = "GetFilterproStatus", pstatus = pstatus};
            cmdReturn.DataPortal_Execute();
            return cmdReturn;
        }

        public static CheckCommand IsCodeTextUnUsed(String type, String language)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // Fills the six mbDisable flags; read them afterwards rather than any Return property.
            var cmdReturn = new CheckCommand{ CommandType = "IsCodeTextUnUsed", type = type, language = language};
            cmdReturn.DataPortal_Execute();
            return cmdReturn;
        }

        public static CheckCommand GetCodeTextCaptions(String type, String language, Boolean itdFlag)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // Fills LblCode1–3 and LblText1–3 with captions in the given language; labels with no
            // matching row keep their initial value.
            var cmdReturn = new CheckCommand{ CommandType = "GetCodeTextCaptions", type = type, language = language, ITDFlag = itdFlag};
            cmdReturn.DataPortal_Execute();
            return cmdReturn;
        }

        public static CheckCommand PFProjectMetricStatus(Guid fiscalYearId, Guid fiscalPeriodId, Guid portfolioId, string prjstat, int pageNo, int pageSize)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // Paged variant; its rows arrive in ProjectMetrics, and pageNo is widened to decimal
            // before it is stored.
            var cmdReturn = new CheckCommand
            {
                CommandType = "PFProjectMetricStatus",
                FiscalYearId = fiscalYearId,
                FiscalPeriodId = fiscalPeriodId,
                PortFolioId = portfolioId,
                pstatus = prjstat,
                PageNo = Convert.ToDecimal(pageNo),
                PageSize = pageSize
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;
        }

        public static CheckCommand PFProjectMetricStatusNoPaging(Guid fiscalYearId, Guid fiscalPeriodId, Guid portfolioId, string prjstat)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // Same inputs as the paged variant minus paging, but it runs the
            // PFProjectMetricStatus_NoPaging procedure.
            var cmdReturn = new CheckCommand
            {
                CommandType = "PFProjectMetricStatusNoPaging",
                FiscalYearId = fiscalYearId,
                FiscalPeriodId = fiscalPeriodId,
                PortFolioId = portfolioId,
                pstatus = prjstat
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;
        }

        public static CheckCommand PfProjectmetric(Guid fiscalYearId, Guid fiscalPeriodId, Guid portfolioId, Guid projectId)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // Metric rows for one project within a portfolio and fiscal period, returned in
            // ProjectMetrics.
            var cmdReturn = new CheckCommand
            {
                CommandType = "PfProjectmetric",
                FiscalYearId = fiscalYearId,
                FiscalPeriodId = fiscalPeriodId,
                PortFolioId = portfolioId,
                ProjectId = projectId
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;

        }

        public static CheckCommand GetPfProjectmetricSummary(Guid portfolioId, Guid fiscalYearId, Guid fiscalPeriodId, string status)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // The signature takes portfolioId first, unlike PFProjectMetricStatus, which takes
            // fiscalYearId first; callers must match each order, since all three are Guids and the
            // compiler cannot tell them apart.
            var cmdReturn = new CheckCommand
            {
                CommandType = "GetPfProjectmetricSummary",
                FiscalYearId = fiscalYearId,
                FiscalPeriodId = fiscalPeriodId,
                PortFolioId = portfolioId,
                pstatus = status
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;

        }

        public static CheckCommand GetPfProjectmetricSummary_Rollup(Guid portfolioId, Guid fiscalYearId, Guid fiscalPeriodId)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // Takes no status, unlike the non-rollup summary; it reads precomputed
            // PortfolioSummary rows with inline SQL instead of calling a procedure.
            var cmdReturn = new CheckCommand
            {
                CommandType = "GetPfProjectmetricSummary_Rollup",
                PortFolioId = portfolioId,
                FiscalYearId = fiscalYearId,
                FiscalPeriodId = fiscalPeriodId
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;

        }

        public static CheckCommand GetMetricsHeader(Guid portFolioId)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // The result lands in MetricsHeader, not ProjectMetrics.
            var cmdReturn = new CheckCommand
            {
                CommandType = "GetMetricsHeader",
                PortFolioId = portFolioId
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;
        }

        public static CheckCommand GetTitleSetting(String type, String item)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // Read Unused and Mandatory afterwards; both keep their initial values when no
            // TitleDefinition row matches.
            var cmdReturn = new CheckCommand
            {
                CommandType = "GetTitleSetting",
                type = type,
                Item = item
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;
        }

        public static CheckCommand GetProPhase(Guid projectId)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // ReturnString receives the phase text computed by a scalar database function for this
            // project.
            var cmdReturn = new CheckCommand
            {
                CommandType = "GetProPhase",
                ProjectId = projectId
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;
        }

        public static CheckCommand GetproStatus(Guid projectId)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // ReturnString receives the description of the project's status code.
            var cmdReturn = new CheckCommand
            {
                CommandType = "GetproStatus",
                ProjectId = projectId
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;
        }

        public static CheckCommand GetCaption(string key, string type, Boolean itdFlag)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // The caption text arrives in ReturnString; key is split on '|' during execution.
            var cmdReturn = new CheckCommand
            {
                CommandType = "GetCaption",
                Key = key,
                type = type,
                ITDFlag = itdFlag
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;


        }

        public static CheckCommand EditPortfolio(Guid portfolioId, Guid userId)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // ReturnBoolean tells whether userId may edit the portfolio; see the EditPortfolio
            // case for the two-step check.
            var cmdReturn = new CheckCommand
            {
                CommandType = "EditPortfolio",
                PortFolioId = portfolioId,
                UserId = userId
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;

        }

        public static CheckCommand GetCandidatePrmObj(Guid projectId)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // ReturnGuid receives the competitor the project's opportunity was awarded to; it
            // stays unset when there is none.
            var cmdReturn = new CheckCommand
            {
                CommandType = "GetCandidatePrmObj",
                ProjectId = projectId
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;

        }

        public static CheckCommand GetObjective(Guid projectId)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // Fills both ReturnString (name) and ReturnGuid (objective id) from the project's
            // primary objective.
            var cmdReturn = new CheckCommand
            {
                CommandType = "GetObjective",
                ProjectId = projectId
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;

        }

        public static CheckCommand GetEngagementEffort(Guid portfolioId, Guid fiscalYearId, Guid fiscalPeriodId, String status)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // ReturnDecimal receives the @EngagementEffort output value.
            var cmdReturn = new CheckCommand
            {
                CommandType = "GetEngagementEffort",
                PortFolioId = portfolioId,
                FiscalYearId = fiscalYearId,
                FiscalPeriodId = fiscalPeriodId,
                pstatus = status
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;

        }

        public static CheckCommand GetEngagementRequestCost(Guid portfolioId, String currency, int capital, Guid fiscalYearId, Guid fiscalPeriodId, String status)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // ReturnDecimal receives the @Erequestcost output value. Scenario and source ids are
            // fixed inside DataPortal_Execute, not taken from the caller.
            var cmdReturn = new CheckCommand
            {
                CommandType = "GetEngagementRequestCost",
                PortFolioId = portfolioId,
                Currency = currency,
                Capital = capital,
                FiscalYearId = fiscalYearId,
                FiscalPeriodId = fiscalPeriodId,
                pstatus = status
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;

        }

        public static CheckCommand GetEngagementRequestBillingAmt(Guid portfolioId, String currency, int capital, Guid fiscalYearId, Guid fiscalPeriodId, String status)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // The stored CommandType is "PFEngagementRequestBillingAmt", not the factory's name;
            // the case label in DataPortal_Execute uses that same string.
            var cmdReturn = new CheckCommand
            {
                CommandType = "PFEngagementRequestBillingAmt",
                PortFolioId = portfolioId,
                Currency = currency,
                Capital = capital,
                FiscalYearId = fiscalYearId,
                FiscalPeriodId = fiscalPeriodId,
                pstatus = status
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;
        }

        public static CheckCommand GetPFScenarioSourceSummary(Guid portfolioId, int capital, Guid userId, Guid fiscalYearId, Guid fiscalPeriodId)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // Produces three results at once: rows in ProjectMetrics, ScenarioTotal and
            // Sefforttotal from output parameters, and ReturnBoolean from @Scenariooutput.
            var cmdReturn = new CheckCommand
            {
                CommandType = "GetPFScenarioSourceSummary",
                PortFolioId = portfolioId,
                Capital = capital,
                UserId = userId,
                FiscalYearId = fiscalYearId,
                FiscalPeriodId = fiscalPeriodId
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;

        }

        public static CheckCommand GetVarianceStatus(String operation, decimal variance, decimal targetStart, decimal problemStart, decimal targetvalue)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // ReturnString receives the status text that dbo.FPF_VarianceStatus computes from
            // these five inputs.
            var cmdReturn = new CheckCommand
            {
                CommandType = "GetVarianceStatus",
                Operation = operation,
                Variance = variance,
                TargetStart = targetStart,
                ProblemStart = problemStart,
                Targetvalue = targetvalue
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;
        }

        public static CheckCommand IPITeamMetricCalcType(Guid matricId)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // The calculation type code comes back as a one-column table in ProjectMetrics rather
            // than in ReturnString.
            var cmdReturn = new CheckCommand
            {
                CommandType = "IPITeamMetricCalcType",
                MetricId = matricId
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;

        }

        public static CheckCommand CustomSPExists(String name)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // The procedure name travels in Key; ReturnBoolean reports whether a stored procedure
            // with that name exists.
            var cmdReturn = new CheckCommand
            {
                CommandType = "CustomSPExists",
                Key = name
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;

        }

        public static CheckCommand RunOverallHealthSP(String key, Guid fiscalYearId, Guid fiscalPeriodId, Guid portfolioId, String status)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // Key names the stored procedure to run, so a caller can pass a name to CustomSPExists
            // first and only then run it here; the procedure must accept the four inputs and the
            // @Overallcolor output bound below.
            var cmdReturn = new CheckCommand
            {
                CommandType = "RunOverallHealthSP",
                Key = key,
                FiscalYearId = fiscalYearId,
                FiscalPeriodId = fiscalPeriodId,
                PortFolioId = portfolioId,
                pstatus = status
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;
        }

        public static CheckCommand GetScenario(Guid portfolioId)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // ProjectMetrics receives the portfolio's non-deleted scenarios, ordered by name.
            var cmdReturn = new CheckCommand
            {
                CommandType = "GetScenario",
                PortFolioId = portfolioId
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;
        }

        public static CheckCommand GetSurvey(Guid portfolioId)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // ProjectMetrics receives one row per metric and survey pairing for the portfolio.
            var cmdReturn = new CheckCommand
            {
                CommandType = "GetSurvey",
                PortFolioId = portfolioId
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;
        }

        public static CheckCommand GetSurveyaccesscode(Guid surveyid, Guid userId)
        {

            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // ReturnString receives the concatenated access codes for this survey and operator.
            var cmdReturn = new CheckCommand
            {
                CommandType = "GetSurveyaccesscode",
                SurveyId = surveyid,
                UserId = userId
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;
        }

        public static CheckCommand IsInDashboard(Guid resourceId, Guid portfolioId)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // resourceId is stored in UserId, which the IsInDashboard case binds as @resourceId.
            var cmdReturn = new CheckCommand
            {
                CommandType = "IsInDashboard",
                UserId = resourceId,
                PortFolioId = portfolioId
            };
            cmdReturn.DataPortal_Execute();
            return cmdReturn;

        }


        #endregion

        /// <summary>
        /// Runs the lookup chosen by CommandType and stores its outcome on this instance; the
        /// factories call it synchronously, so its result is ready when they return.
        /// </summary>
        protected override void DataPortal_Execute()
        {

            // A fresh SqlDatabase is created for every execution, and each case obtains its own
            // commands and connections from it.
            SqlDatabase db = CPUtilities.CreateDatabase();
            // One builder serves whichever case runs; the EditPortfolio case clears it and reuses
            // it for a second query.
            StringBuilder sb = new StringBuilder("");


            // Case labels must match the CommandType strings set by the factories exactly, because
            // the comparison is ordinal and case-sensitive.
            switch (this.CommandType)
            {
                #region "GetFiscalYearName"

                case "GetFiscalYearName":

                    // Deleted = 0x0 skips soft-deleted rows. WITH (NOLOCK) reads without shared
                    // locks, so the read can see uncommitted data.
                    sb.Append("SELECT name FROM FiscalYear  WITH (NOLOCK) WHERE Deleted = 0x0 and FiscalYearId = @FiscalYearId");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {

                        // The Guid is sent as a typed parameter; its value is never written into
                        // the SQL text.
                        db.AddInParameter(cmd, "@FiscalYearId", DbType.Guid, this.FiscalYearId);

                        if (cmd != null)
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            {
                                // Only the first row is read; a missing fiscal year leaves
                                // ReturnString unchanged.
                                if (dr.Read())
                                {
                                    this.ReturnString = dr.GetString("Name");
                                }
                            }
                    }

                    break;

                #endregion

                #region "GetFiscalPeriodName"

                case "GetFiscalPeriodName":

                    sb.Append("SELECT Period  FROM FiscalPeriod  WITH (NOLOCK)  WHERE Deleted = 0x0 and FiscalPeriodId = @FiscalPeriodId");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {

                        db.AddInParameter(cmd, "@FiscalPeriodId", DbType.Guid, this.FiscalPeriodId);

                        if (cmd != null)
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            {
                                if (dr.Read())
                                {
                                    this.ReturnString = dr.GetString("Period");
                                }
                            }
                    }

                    break;


                #endregion

                #region "IsRollupPortfolio"

                case "IsRollupPortfolio":

                    // The row's existence is all that matters; the selected PortfolioId column
                    // itself is never read.
                    sb.Append("SELECT PortfolioId FROM Portfolio  WITH (NOLOCK) WHERE PortfolioId = @PortFolioId and portfoliotype = 'POR'");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {

                        db.AddInParameter(cmd, "@PortFolioId", DbType.Guid, this.PortFolioId);

                        if (cmd != null)
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            {
                                // Both outcomes assign ReturnBoolean, so the result never depends
                                // on its earlier value.
                                if (dr.Read())
                                {
                                    this.ReturnBoolean = true;
                                }
                                else
                                    this.ReturnBoolean = false;

                            }
                    }

                    break;

                #endregion

                #region "GetFilterproStatus"
                case "GetFilterproStatus":
                    sb.Append("select * from dbo.FT_PF_GetFilterProStatus(@pstatus)");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {

                        // A null status is sent as an empty string so the table-valued function
                        // always receives a non-null argument.
                        db.AddInParameter(cmd, "@pstatus", DbType.String, this.pstatus ?? "");

                        if (cmd != null)
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            {
                                while (dr.Read())
                                {
                                    // Appends rather than assigns, so every returned description
                                    // is kept in row order.
                                    this.ReturnString = this.ReturnString + dr.GetString("Description").ToString() + "<BR>";
                                }
                            }
                    }

                    break;
                #endregion

                #region "IsCodeTextUnUsed"

                case "IsCodeTextUnUsed":
                    // The procedure-based cases create a SqlConnection themselves, open it and
                    // attach it to the command; the cast relies on db being a SqlDatabase.
                    using (System.Data.SqlClient.SqlConnection conn = (System.Data.SqlClient.SqlConnection)db.CreateConnection())
                    {
                        conn.Open();

                        using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "MTS_GetCodeTextMandatoryUnused"))
                        {
                            cmd.Connection = conn;

                            db.AddInParameter(cmd, "@Language", DbType.String, this.language);
                            db.AddInParameter(cmd, "@Type", DbType.String, this.type);
                            // @Mandatory is always false here, whatever the caller passed.
                            db.AddInParameter(cmd, "@Mandatory", DbType.Boolean, false);

                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            {
                                while (dr.Read())
                                {
                                    // Item is compared with type plus a fixed suffix; with type
                                    // "Project", a row whose Item is "ProjectCode1" sets
                                    // mbDisableCode1. Rows with any other Item are ignored, and a
                                    // later duplicate Item overwrites the earlier one.
                                    if (dr.GetString("Item") == this.type + "Code1")
                                        this.mbDisableCode1 = dr.GetBoolean("UnUsed");
                                    else if (dr.GetString("Item") == this.type + "Code2")
                                        this.mbDisableCode2 = dr.GetBoolean("UnUsed");
                                    else if (dr.GetString("Item") == this.type + "Code3")
                                        this.mbDisableCode3 = dr.GetBoolean("UnUsed");
                                    else if (dr.GetString("Item") == this.type + "Text1")
                                        this.mbDisableText1 = dr.GetBoolean("UnUsed");
                                    else if (dr.GetString("Item") == this.type + "Text2")
                                        this.mbDisableText2 = dr.GetBoolean("UnUsed");
                                    else if (dr.GetString("Item") == this.type + "Text3")
                                        this.mbDisableText3 = dr.GetBoolean("UnUsed");
                                }


                            }
                        }

                        // Close runs before the using block ends; disposing the connection at the
                        // end of the block would close it as well.
                        conn.Close();
                    }

                    break;

                #endregion

                #region "GetCodeTextCaptions"

                // Uses the same Item-suffix matching as IsCodeTextUnUsed but copies Caption text
                // instead of the UnUsed flag.
                case "GetCodeTextCaptions":
                    using (System.Data.SqlClient.SqlConnection conn = (System.Data.SqlClient.SqlConnection)db.CreateConnection())
                    {
                        conn.Open();

                        using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "MTS_GetCodeTextCaptions"))
                        {
                            cmd.Connection = conn;

                            db.AddInParameter(cmd, "@Language", DbType.String, this.language);
                            db.AddInParameter(cmd, "@Type", DbType.String, this.type);
                            db.AddInParameter(cmd, "@ITDFlag", DbType.Boolean, this.ITDFlag);

                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            {
                                while (dr.Read())
                                {
                                    // Each matching row writes one label; when several rows share
                                    // an Item, the last one wins.
                                    if (dr.GetString("Item") == this.type + "Code1") this.LblCode1 = dr.GetString("Caption");
                                    else if (dr.GetString("Item") == this.type + "Code2") this.LblCode2 = dr.GetString("Caption");
                                    else if (dr.GetString("Item") == this.type + "Code3") this.LblCode3 = dr.GetString("Caption");
                                    else if (dr.GetString("Item") == this.type + "Text1") this.LblText1 = dr.GetString("Caption");
                                    else if (dr.GetString("Item") == this.type + "Text2") this.LblText2 = dr.GetString("Caption");
                                    else if (dr.GetString("Item") == this.type + "Text3") this.LblText3 = dr.GetString("Caption");
                                }

                            }
                        }

                        conn.Close();
                    }

                    break;

                #endregion

                #region "PFProjectMetricStatus"

                case "PFProjectMetricStatus":


                    using (System.Data.SqlClient.SqlConnection conn = (System.Data.SqlClient.SqlConnection)db.CreateConnection())
                    {
                        conn.Open();
                        using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "PFProjectMetricStatus"))
                        {
                            cmd.Connection = conn;

                            db.AddInParameter(cmd, "@FiscalYear", DbType.Guid, this.FiscalYearId);
                            db.AddInParameter(cmd, "@FiscalPeriod", DbType.Guid, this.FiscalPeriodId);
                            db.AddInParameter(cmd, "@PortfolioID", DbType.Guid, this.PortFolioId);
                            db.AddInParameter(cmd, "@PrjStats", DbType.String, this.pstatus);
                            db.AddInParameter(cmd, "@PageNo", DbType.Decimal, this.PageNo);
                            db.AddInParameter(cmd, "@PageSize", DbType.Int32, this.PageSize);
                            // @For is fixed at 1 for both the paged and unpaged metric status
                            // procedures.
                            db.AddInParameter(cmd, "@For", DbType.Int32, 1);

                            // ExecuteDataSet returns every result set of the procedure, each as
                            // its own table.
                            this.ProjectMetrics = db.ExecuteDataSet(cmd);

                        }

                        conn.Close();
                    }
                    break;

                #endregion

                #region "PFProjectMetricStatusNoPaging"

                // Same parameters as the paged case except @PageNo and @PageSize, which this
                // procedure does not take.
                case "PFProjectMetricStatusNoPaging":


                    using (System.Data.SqlClient.SqlConnection conn = (System.Data.SqlClient.SqlConnection)db.CreateConnection())
                    {
                        conn.Open();
                        using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "PFProjectMetricStatus_NoPaging"))
                        {
                            cmd.Connection = conn;

                            db.AddInParameter(cmd, "@FiscalYear", DbType.Guid, this.FiscalYearId);
                            db.AddInParameter(cmd, "@FiscalPeriod", DbType.Guid, this.FiscalPeriodId);
                            db.AddInParameter(cmd, "@PortfolioID", DbType.Guid, this.PortFolioId);
                            db.AddInParameter(cmd, "@PrjStats", DbType.String, this.pstatus);
                            db.AddInParameter(cmd, "@For", DbType.Int32, 1);

                            // Replaces ProjectMetrics with this procedure's result sets.
                            this.ProjectMetrics = db.ExecuteDataSet(cmd);

                        }

                        conn.Close();
                    }
                    break;



                #endregion

                #region "PfProjectmetric"

                // Binds lowercase parameter names, which this procedure expects, instead of the
                // @FiscalYear style used above.
                case "PfProjectmetric":

                    using (System.Data.SqlClient.SqlConnection conn = (System.Data.SqlClient.SqlConnection)db.CreateConnection())
                    {
                        conn.Open();
                        using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "PfProjectmetric"))
                        {
                            cmd.Connection = conn;

                            db.AddInParameter(cmd, "@fiscalyearid", DbType.Guid, this.FiscalYearId);
                            db.AddInParameter(cmd, "@fiscalperiodid", DbType.Guid, this.FiscalPeriodId);
                            db.AddInParameter(cmd, "@portfolioid", DbType.Guid, this.PortFolioId);
                            db.AddInParameter(cmd, "@projectid", DbType.Guid, this.ProjectId);

                            // Replaces ProjectMetrics with the single-project metric rows.
                            this.ProjectMetrics = db.ExecuteDataSet(cmd);

                        }

                        conn.Close();
                    }
                    break;

                #endregion

                #region "GetMetricsHeader"

                case "GetMetricsHeader":

                    // TruncateName cuts names longer than 20 characters to their first 20
                    // characters plus "..."; a 25-character name becomes 23 characters, while a
                    // name of exactly 20 stays unchanged.
                    sb.Append("SELECT  i.Name, i.MetricId, case when len(i.Name) > 20 then left( i.Name,20) + '...' else i.Name end AS TruncateName ");
                    // The inner joins drop metrics that lack a category type, or that are not
                    // linked to the portfolio.
                    sb.Append(" FROM IPIMetric i  WITH (NOLOCK) INNER JOIN IPICategoryType it  WITH (NOLOCK) ON i.CategoryTypeId = it.CategoryTypeId INNER JOIN ");
                    sb.Append(" PortfolioMetrics p  WITH (NOLOCK) ON i.MetricId = p.MetricId INNER JOIN ");
                    sb.Append(" Portfolio po  WITH (NOLOCK) ON p.PortfolioId = po.PortfolioId ");
                    sb.Append(" WHERE   p.PortfolioId =@PortfolioId ");
                    // Ordering by category SortOrder and then by name fixes the column order a
                    // caller builds from these headers.
                    sb.Append(" ORDER BY it.SortOrder, i.Name ");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {

                        db.AddInParameter(cmd, "@PortFolioId", DbType.Guid, this.PortFolioId);

                        // Uses the database's own connection handling; unlike the procedure cases,
                        // no explicit connection is opened here.
                        this.MetricsHeader = db.ExecuteDataSet(cmd);

                    }
                    break;

                #endregion

                #region "GetTitleSetting"

                case "GetTitleSetting":

                    // Both values are bound as parameters; Unused and Mandatory come from the
                    // matching TitleDefinition row.
                    sb.Append("select Unused, Mandatory from TitleDefinition where TitleDefinitionType=@type and Item=@item");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {

                        if (cmd != null)
                        {

                            db.AddInParameter(cmd, "@type", DbType.String, this.type);
                            db.AddInParameter(cmd, "@item", DbType.String, this.Item);


                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            {
                                // When several rows match, the last row's flags win; with no rows,
                                // both properties keep their initial values.
                                while (dr.Read())
                                {
                                    this.Unused = dr.GetBoolean("Unused");
                                    this.Mandatory = dr.GetBoolean("Mandatory");
                                }
                            }
                        }
                    }

                    break;

                #endregion

                #region "GetProPhase"

                case "GetProPhase":

                    // The ProjectId Guid is written into the SQL text as a quoted literal in
                    // Guid.ToString's hyphenated form, instead of being bound as a parameter.
                    sb.Append("select dbo.F_GetProCurrentPhase ('" + this.ProjectId.ToString() + "') as phase");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {

                        if (cmd != null)
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            {
                                while (dr.Read())
                                {
                                    // The function's scalar result, aliased phase, becomes
                                    // ReturnString.
                                    this.ReturnString = dr.GetString("phase");
                                }
                            }
                    }

                    break;

                #endregion

                #region "GetproStatus"
                case "GetproStatus":
                    // Joins the project's projectstatus code to ProjectStatus.code to obtain the
                    // readable description.
                    sb.Append("SELECT ps.Description FROM ProjectStatus ps  WITH (NOLOCK) join project p  WITH (NOLOCK) on p.projectstatus = ps.code WHERE p.projectid = @projectid");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {

                        if (cmd != null)
                        {
                            db.AddInParameter(cmd, "@projectid", DbType.Guid, this.ProjectId);

                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            {
                                while (dr.Read())
                                {

                                    // A project that is not found, or whose status code matches no
                                    // ProjectStatus row, leaves ReturnString unchanged.
                                    this.ReturnString = dr.GetString("Description");

                                }
                            }
                        }
                    }

                    break;
                #endregion

                #region "GetCaption"

                case "GetCaption":

                    // The parts of Key are indexed below: the first is bound as
                    // @TitleDefinitionType and the second as @item.
                    string[] strKey = this.Key.Split('|');
                    if (strKey.Length == 2)
                    {
                        sb.Append("select dbo.F_GetCaption(" + strKey[2] + "," + strKey[0] + "," + strKey[1] + "," + this.ITDFlag.ToString() + ") as value1 from TitleDefinitionDescription ");
                        sb.Append("where TitleDefinitionType=@TitleDefinitionType and item=@item");
                    }
                    else
                    {
                        // The caption column is aliased value1, so the reader loop reads the same
                        // column name whichever query text was built.
                        sb.Append("select caption as value1 from TitleDefinitionDescription ");
                        sb.Append("where TitleDefinitionType=@TitleDefinitionType and item=@item");
                    }

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {

                        if (cmd != null)
                        {
                            // Both parameters come from the split key rather than from the type
                            // property.
                            db.AddInParameter(cmd, "@TitleDefinitionType", DbType.String, strKey[0]);
                            db.AddInParameter(cmd, "@item", DbType.String, strKey[1]);

                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            {
                                while (dr.Read())
                                {

                                    // Last matching row wins; with no match, ReturnString keeps
                                    // its earlier value.
                                    this.ReturnString = dr.GetString("value1");
                                }
                            }
                        }
                    }

                    break;

                #endregion

                #region "EditPortfolio"

                case "EditPortfolio":

                    // The first query asks whether the portfolio has any edit-level access entry
                    // at all; upper() makes the 'E' comparison case-insensitive.
                    sb.Append("select portfolioId from portfolioAccess where upper(Accesslevel)='E' and portfolioId=@portfolioId");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {

                        if (cmd != null)
                        {
                            db.AddInParameter(cmd, "@portfolioId", DbType.Guid, this.PortFolioId);
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            {
                                // With at least one edit entry, editing is restricted and the user
                                // must be checked; with none, the else branch allows everyone.
                                if (dr.Read())
                                {
                                    // Clears the builder so the second query's text does not
                                    // follow the first query's.
                                    sb.Clear();
                                    // First half of the union: a direct 'RES' edit grant whose
                                    // useraccessid is the user.
                                    sb.Append("select portfolioid from portfolioaccess  WITH (NOLOCK) where useraccessid =@rid and PortfolioAccessType='RES' and Accesslevel='E' and portfolioid=@pid ");
                                    sb.Append("union select portfolioid from portfolioaccess  WITH (NOLOCK) where upper(PortfolioAccessType)='WG' and upper(Accesslevel)='E' and portfolioid=@pid and ");
                                    sb.Append("useraccessid in (Select workgroupid from WorkgroupMember  WITH (NOLOCK) where resourceid=@rid and historical=0x0 ");
                                    sb.Append("or exists(select * from workgroup ");
                                    // The EXISTS test looks for a workgroup whose obs starts with
                                    // the obs of the workgroup named in this access row (LIKE with
                                    // a trailing '%') and that the user currently belongs to.
                                    sb.Append("where obs like (select obs from workgroup where workgroupid=portfolioaccess.UserAccessId) + '%' and ");
                                    sb.Append("workgroupid in (select workgroupid from WorkgroupMember ");
                                    sb.Append("where resourceid= @rid and historical=0x0))) ");

                                    using (DbCommand cmd2 = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                                    {
                                        // @rid and @pid each appear several times in the text; one
                                        // binding per name serves every occurrence.
                                        db.AddInParameter(cmd2, "@rid", DbType.Guid, this.UserId);
                                        db.AddInParameter(cmd2, "@pid", DbType.Guid, this.PortFolioId);
                                        using (CPSafeDataReader dr2 = new CPSafeDataReader(db.ExecuteReader(cmd2)))
                                        {
                                            // Read returns true when at least one grant row
                                            // exists, so that result becomes the answer directly.
                                            this.ReturnBoolean = dr2.Read();
                                        }
                                    }
                                }
                                else
                                    this.ReturnBoolean = true;
                            }
                        }
                    }

                    break;

                #endregion

                #region "GetCandidatePrmObj"

                case "GetCandidatePrmObj":

                    // Follows Project to Opportunity to the competitor the opportunity was awarded
                    // to, skipping soft-deleted competitors.
                    sb.Append("SELECT DISTINCT C.CompetitorId CompetitorId ");
                    sb.Append(" FROM Project P  WITH (NOLOCK), Opportunity O  WITH (NOLOCK), Competitors C  WITH (NOLOCK) ");
                    sb.Append(" WHERE P.OpportunityId = O.OpportunityId AND O.AwardedToCompetitorId = C.CompetitorId ");
                    sb.Append(" AND C.Deleted = 0x0 AND P.ProjectId = @projectid");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        if (cmd != null)
                        {
                            db.AddInParameter(cmd, "@projectid", DbType.Guid, this.ProjectId);
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            {
                                while (dr.Read())
                                {
                                    // With DISTINCT, several awarded competitors would still give
                                    // several rows, and the last one read wins.
                                    this.ReturnGuid = dr.GetGuid("CompetitorId");
                                }
                            }
                        }
                    }

                    break;

                #endregion

                #region "GetObjective"

                case "GetObjective":

                    // Objective names come from the Competitors table, joined on CompetitorId =
                    // ObjectiveId.
                    sb.Append("SELECT DISTINCT PO.ObjectiveId AS ObjectiveId, C.Name AS Name ");
                    sb.Append(" FROM   Competitors C  WITH (NOLOCK) INNER JOIN ProjectObjectives PO  WITH (NOLOCK) ON C.CompetitorId = PO.ObjectiveId ");
                    // PrimaryObj = 0x1 keeps only objectives flagged as primary for the project.
                    sb.Append(" WHERE  PO.PrimaryObj = 0x1 AND C.Deleted = 0x0 AND PO.ProjectId = @projectid ");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        if (cmd != null)
                        {
                            db.AddInParameter(cmd, "@projectid", DbType.Guid, this.ProjectId);
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            {
                                while (dr.Read())
                                {
                                    this.ReturnString = dr.GetString("Name");
                                    // Name and id come from the same row, so they always belong
                                    // together; the last row wins.
                                    this.ReturnGuid = dr.GetGuid("ObjectiveId");
                                }
                            }
                        }
                    }

                    break;

                #endregion

                #region "GetEngagementEffort"

                case "GetEngagementEffort":

                    using (System.Data.SqlClient.SqlConnection conn = (System.Data.SqlClient.SqlConnection)db.CreateConnection())
                    {
                        conn.Open();

                        using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "PFEngagementRequestEffort"))
                        {
                            cmd.Connection = conn;

                            db.AddInParameter(cmd, "@portfolioid", DbType.Guid, this.PortFolioId);
                            db.AddInParameter(cmd, "@fiscalyearid", DbType.Guid, this.FiscalYearId);
                            db.AddInParameter(cmd, "@fiscalperiodid", DbType.Guid, this.FiscalPeriodId);
                            db.AddInParameter(cmd, "@status", DbType.String, this.pstatus);
                            // Output parameter of type Double with size 21; its value is read only
                            // after ExecuteNonQuery completes.
                            db.AddOutParameter(cmd, "@EngagementEffort", DbType.Double, 21);

                            db.ExecuteNonQuery(cmd);
                            // Convert.ToDecimal turns the double into a decimal. If the procedure
                            // leaves the output as DBNull, this conversion throws
                            // InvalidCastException.
                            this.ReturnDecimal = Convert.ToDecimal(db.GetParameterValue(cmd, "@EngagementEffort"));
                        }

                        conn.Close();
                    }
                    break;

                #endregion

                #region "GetEngagementRequestCost"

                case "GetEngagementRequestCost":

                    using (System.Data.SqlClient.SqlConnection conn = (System.Data.SqlClient.SqlConnection)db.CreateConnection())
                    {
                        conn.Open();

                        using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "PFEngagementRequestCost"))
                        {
                            cmd.Connection = conn;

                            db.AddInParameter(cmd, "@portfolioid", DbType.Guid, this.PortFolioId);
                            db.AddInParameter(cmd, "@pfcurrency", DbType.String, this.Currency);
                            // Scenario and source ids are fixed to the NULLID value for this
                            // command, whatever the caller holds.
                            db.AddInParameter(cmd, "@scenarioid", DbType.Guid, new Guid(NULLID));
                            db.AddInParameter(cmd, "@sourceId", DbType.Guid, new Guid(NULLID));
                            db.AddInParameter(cmd, "@capital", DbType.Int32, this.Capital);
                            db.AddInParameter(cmd, "@fiscalyearid", DbType.Guid, this.FiscalYearId);
                            db.AddInParameter(cmd, "@fiscalperiodid", DbType.Guid, this.FiscalPeriodId);
                            db.AddInParameter(cmd, "@status", DbType.String, this.pstatus);
                            // Output declared as Double with size 30 and converted to decimal
                            // after execution, as in the effort case.
                            db.AddOutParameter(cmd, "@Erequestcost", DbType.Double, 30);

                            db.ExecuteNonQuery(cmd);
                            this.ReturnDecimal = Convert.ToDecimal(db.GetParameterValue(cmd, "@Erequestcost"));
                        }
                        conn.Close();
                    }
                    break;

                #endregion

                #region "GetEngagementRequestBillingAmt"

                // Matches the CommandType string set by GetEngagementRequestBillingAmt, not that
                // method's name.
                case "PFEngagementRequestBillingAmt":

                    using (System.Data.SqlClient.SqlConnection conn = (System.Data.SqlClient.SqlConnection)db.CreateConnection())
                    {
                        conn.Open();

                        using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "PFEngagementRequestBillingAmt"))
                        {
                            cmd.Connection = conn;

                            db.AddInParameter(cmd, "@portfolioid", DbType.Guid, this.PortFolioId);
                            db.AddInParameter(cmd, "@pfcurrency", DbType.String, this.Currency);
                            // This procedure takes @scenarioId with a capital I, unlike
                            // @scenarioid in the cost case.
                            db.AddInParameter(cmd, "@scenarioId", DbType.Guid, new Guid(NULLID));
                            db.AddInParameter(cmd, "@sourceId", DbType.Guid, new Guid(NULLID));
                            db.AddInParameter(cmd, "@capital", DbType.Int32, this.Capital);
                            db.AddInParameter(cmd, "@fiscalyearid", DbType.Guid, this.FiscalYearId);
                            db.AddInParameter(cmd, "@fiscalperiodid", DbType.Guid, this.FiscalPeriodId);
                            db.AddInParameter(cmd, "@status", DbType.String, this.pstatus);
                            db.AddOutParameter(cmd, "@ErequestBillingAmt", DbType.Double, 30);

                            db.ExecuteNonQuery(cmd);
                            // Same conversion and DBNull behaviour as the cost case.
                            this.ReturnDecimal = Convert.ToDecimal(db.GetParameterValue(cmd, "@ErequestBillingAmt"));
                        }
                        conn.Close();
                    }
                    break;

                #endregion

                #region "GetPfProjectmetricSummary"

                case "GetPfProjectmetricSummary":

                    using (System.Data.SqlClient.SqlConnection conn = (System.Data.SqlClient.SqlConnection)db.CreateConnection())
                    {
                        conn.Open();

                        using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "PfProjectmetricSummary"))
                        {
                            cmd.Connection = conn;
                            // This procedure names its portfolio parameter @pid.
                            db.AddInParameter(cmd, "@pid", DbType.Guid, this.PortFolioId);
                            db.AddInParameter(cmd, "@fiscalyearid", DbType.Guid, this.FiscalYearId);
                            db.AddInParameter(cmd, "@fiscalperiodid", DbType.Guid, this.FiscalPeriodId);
                            db.AddInParameter(cmd, "@status", DbType.String, this.pstatus);
                            // Replaces ProjectMetrics with the summary rows filtered by status.
                            this.ProjectMetrics = db.ExecuteDataSet(cmd);
                        }

                        conn.Close();
                    }
                    break;

                #endregion

                #region "GetPfProjectmetricSummary_Rollup"

                case "GetPfProjectmetricSummary_Rollup":

                    // Literal columns (0 thresholds, '' Operation, 0 targetdatevariance) and
                    // repeated source columns (portfoliotarget as both target and avgtarget,
                    // portfoliovariance three times) give the result named columns for each of
                    // these values.
                    sb.Append("select it.SortOrder, pm.name, ps.metricid, ps.metriccode as code,ps.rawcode as rawdatacode,0 as portfoliothresholdgreen,0 as portfoliothresholdred,'' as Operation,ps.yearid,ps.periodid,ps.portfoliotarget as target,ps.projectactuals as actual, ");
                    sb.Append("ps.targetdate,ps.actualdate,ps.portfoliotarget as avgtarget,ps.projectactuals as avgactual,ps.portfoliovariance as variancenum, ps.portfoliovariance as variancedate,0 as targetdatevariance,ps.portfoliovariance as varianceavg,ps.portfolioVarianceStatus, ");
                    sb.Append("ps.ScenarioTarget,ps.Scenariovariance,ps.ScenariovarianceStatus,ps.SourceTarget,ps.Sourcevariance,ps.SourcevarianceStatus ");
                    sb.Append("from PortfolioSummary ps  WITH (NOLOCK) INNER JOIN ");
                    // pm.deleted=0 in the join condition drops summaries of deleted metrics; the
                    // inner joins also drop metrics that have no category type.
                    sb.Append("IPIMetric pm  WITH (NOLOCK) ON ps.MetricId = pm.MetricId and pm.deleted=0 INNER JOIN ");
                    sb.Append("IPICategoryType it  WITH (NOLOCK) ON pm.CategoryTypeId = it.CategoryTypeId ");
                    // Only rows with currentdata = 0x0 for this portfolio, year and period are
                    // returned, ordered by category and then metric name.
                    sb.Append("where ps.currentdata = 0x0 and ps.portfolioid=@portfolioid and YearId=@fiscalyearid and PeriodId =@fiscalperiodid order by it.SortOrder,pm.name");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@portfolioid", DbType.Guid, this.PortFolioId);
                        db.AddInParameter(cmd, "@fiscalyearid", DbType.Guid, this.FiscalYearId);
                        db.AddInParameter(cmd, "@fiscalperiodid", DbType.Guid, this.FiscalPeriodId);

                        this.ProjectMetrics = db.ExecuteDataSet(cmd);

                    }
                    break;

                #endregion

                #region "GetPFScenarioSourceSummary"

                case "GetPFScenarioSourceSummary":

                    using (System.Data.SqlClient.SqlConnection conn = (System.Data.SqlClient.SqlConnection)db.CreateConnection())
                    {
                        conn.Open();

                        using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "PFScenarioSourceSummary"))
                        {
                            cmd.Connection = conn;

                            db.AddInParameter(cmd, "@Portfolioid", DbType.Guid, this.PortFolioId);
                            db.AddInParameter(cmd, "@capital", DbType.Int32, this.Capital);
                            db.AddInParameter(cmd, "@ResourceId", DbType.Guid, this.UserId);
                            db.AddInParameter(cmd, "@FiscalYearId", DbType.Guid, this.FiscalYearId);
                            db.AddInParameter(cmd, "@FiscalPeriodId", DbType.Guid, this.FiscalPeriodId);
                            // Three output parameters; the two totals are Doubles and the flag is
                            // a Boolean, and all three are read back after the data set is filled.
                            db.AddOutParameter(cmd, "@ScenarioTotal", DbType.Double, 0);
                            db.AddOutParameter(cmd, "@EffortTotal", DbType.Double, 0);
                            db.AddOutParameter(cmd, "@Scenariooutput", DbType.Boolean, 1);
                            // The outputs are read only after ExecuteDataSet has returned, because
                            // output values are filled when the procedure completes.
                            this.ProjectMetrics = db.ExecuteDataSet(cmd);
                            this.ScenarioTotal = Convert.ToDecimal(db.GetParameterValue(cmd, "@ScenarioTotal"));
                            this.Sefforttotal = Convert.ToDecimal(db.GetParameterValue(cmd, "@EffortTotal"));
                            // Convert.ToBoolean of the @Scenariooutput value becomes
                            // ReturnBoolean.
                            this.ReturnBoolean = Convert.ToBoolean(db.GetParameterValue(cmd, "@Scenariooutput"));

                        }

                        conn.Close();
                    }
                    break;

                #endregion

                #region "GetVarianceStatus"

                case "GetVarianceStatus":

                    // A scalar function call wrapped in SELECT returns one row, whose single
                    // column is aliased status.
                    sb.Append("select dbo.FPF_VarianceStatus(@operation, @Variance, @targetStart, @problemStart, @targetvalue) as status ");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        if (cmd != null)
                        {
                            db.AddInParameter(cmd, "@operation", DbType.String, this.Operation);
                            // The decimal inputs are bound as DbType.Double to match what the
                            // function receives.
                            db.AddInParameter(cmd, "@Variance", DbType.Double, this.Variance);
                            db.AddInParameter(cmd, "@targetStart", DbType.Double, this.TargetStart);
                            db.AddInParameter(cmd, "@problemStart", DbType.Double, this.ProblemStart);
                            db.AddInParameter(cmd, "@targetvalue", DbType.Double, this.Targetvalue);

                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            {
                                while (dr.Read())
                                {
                                    // With a scalar SELECT there is one row, so ReturnString takes
                                    // the function's result.
                                    this.ReturnString = dr.GetString("status");
                                }
                            }
                        }
                    }
                    break;

                #endregion

                #region "IPITeamMetricCalcType"

                case "IPITeamMetricCalcType":

                    // The metric id is part of the join condition; the query returns the code of
                    // the metric's team calculation type.
                    sb.Append("select c.code from IPITeamMetricCalcType c  WITH (NOLOCK) join IPIMetric m  WITH (NOLOCK) on m.TeamMetricCalcTypeId=c.TeamMetricCalcTypeId and m.metricid=@metricid");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {

                        if (cmd != null)
                        {

                            db.AddInParameter(cmd, "@metricid", DbType.Guid, this.MetricId);

                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            {
                                // The result arrives in ProjectMetrics as a DataSet, not in
                                // ReturnString.
                                this.ProjectMetrics = db.ExecuteDataSet(cmd);
                            }
                        }
                    }
                    break;

                #endregion

                #region "CustomSPExists"

                case "CustomSPExists":

                    // sysobjects rows with xtype 'P' are stored procedures, so this tests whether
                    // a procedure with the given name exists.
                    sb.Append("Select 1 from sysobjects  WITH (NOLOCK) where xtype='P' and name = @name");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {

                        if (cmd != null)
                        {

                            db.AddInParameter(cmd, "@name", DbType.String, this.Key);

                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            {
                                // Both outcomes assign ReturnBoolean, so it always reflects this
                                // lookup.
                                if (dr.Read())
                                {
                                    this.ReturnBoolean = true;
                                }
                                else
                                {
                                    this.ReturnBoolean = false;
                                }
                            }
                        }
                    }

                    break;
                #endregion

                #region "RunOverallHealthSP"

                case "RunOverallHealthSP":
                    using (SqlConnection conn = (SqlConnection)db.CreateConnection())
                    {
                        conn.Open();

                        // Key is used as the stored procedure name itself.
                        using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, Key))
                        {
                            cmd.Connection = conn;
                            db.AddInParameter(cmd, "@fiscalyearid", DbType.Guid, this.FiscalYearId);
                            db.AddInParameter(cmd, "@fiscalperiodid", DbType.Guid, this.FiscalPeriodId);
                            db.AddInParameter(cmd, "@portfolioid", DbType.Guid, this.PortFolioId);
                            db.AddInParameter(cmd, "@status", DbType.String, this.pstatus);
                            // String output of size 30 that receives the overall colour text.
                            db.AddOutParameter(cmd, "@Overallcolor", DbType.String, 30);

                            db.ExecuteNonQuery(cmd);
                            // Convert.ToString turns a DBNull output into an empty string rather
                            // than null.
                            ReturnString = Convert.ToString(db.GetParameterValue(cmd, "@Overallcolor"));

                        }

                        conn.Close();
                    }
                    break;


                #endregion

                #region "GetScenario"
                case "GetScenario":

                    // Scenarios are matched on EntityId, skip soft-deleted rows and are ordered by
                    // name.
                    sb.Append("SELECT ScenarioId, Name, Description, FiscalYearID, FiscalPeriodID FROM Scenario  WITH (NOLOCK) WHERE EntityId = @portfolioid and Deleted = 0x0 Order by Name");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@portfolioid", DbType.Guid, this.PortFolioId);
                        this.ProjectMetrics = db.ExecuteDataSet(cmd);
                    }
                    break;

                #endregion

                #region "GetSurvey"

                case "GetSurvey":

                    sb.Append("select m.name as metric,pm.metricid,i.surveyname as surveyname,i.surveyid,s.expiredate,s.surveystatus ");
                    sb.Append("from portfoliometrics pm  WITH (NOLOCK) join ipimetric m  WITH (NOLOCK) on pm.metricid=m.metricid ");
                    // Surveys attach through the metric's stdmetricid rather than through
                    // metricid.
                    sb.Append("join ipimetricsurvey i  WITH (NOLOCK) on i.stdmetricid=m.stdmetricid ");
                    sb.Append("join survey s  WITH (NOLOCK) on s.surveyid=i.surveyid ");
                    sb.Append("where pm.portfolioid=@portfolioid ");
                    // Ordering uses the aliases metric and surveyname declared in the SELECT.
                    sb.Append("order by metric,surveyname");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@portfolioid", DbType.Guid, this.PortFolioId);
                        this.ProjectMetrics = db.ExecuteDataSet(cmd);
                    }
                    break;
                #endregion

                #region "GetSurveyaccesscode"

                case "GetSurveyaccesscode":

                    // Only non-deleted access rows for this operator and survey are read.
                    sb.Append("select accesscode from SurveyAccess  WITH (NOLOCK) where deleted=0x0 and operatorId=@operatorId and surveyid=@surveyId");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@operatorId", DbType.Guid, this.UserId);
                        db.AddInParameter(cmd, "@surveyId", DbType.Guid, this.SurveyId);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            while (dr.Read())
                            {
                                // Codes are joined with no separator, so two rows "AB" and "CD"
                                // give "ABCD".
                                this.ReturnString = this.ReturnString + dr.GetString("accesscode");
                            }
                        }
                    }
                    break;
                #endregion

                #region "IsInDashboard"

                case "IsInDashboard":
                    // Only whether a row exists is checked; none of the selected columns is read.
                    sb.Append("select * from MyPortfolioDashboard where resourceId=@resourceId and portfolioId=@portfolioId");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        if (cmd != null)
                        {
                            db.AddInParameter(cmd, "@resourceId", DbType.Guid, this.UserId);
                            db.AddInParameter(cmd, "@portfolioId", DbType.Guid, this.PortFolioId);

                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            {
                                // A match sets ReturnBoolean to true. There is no else branch, so
                                // with no row it keeps its earlier value.
                                if (dr.Read())
                                {
                                    this.ReturnBoolean = true;
                                }
                            }
                        }
                    }
                    break;
                #endregion

                default:
                    // Any CommandType without a case label ends here, and nothing is queried.
                    throw new NotImplementedException();
            }




        }




    }
}
