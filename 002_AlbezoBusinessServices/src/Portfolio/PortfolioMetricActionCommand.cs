/*
 * Applies one metric edit, sent as a single XML element, to the portfolio metric temp tables
 * IPIMetricTemp, PortfolioMetricsTemp and PortfolioItemMetricsTemp. A caller uses the static
 * Execute factory. It fills CommandType, PortfolioId, Rollup and XmlData and sends the object
 * through the CSLA DataPortal, where DataPortal_Execute dispatches on CommandType to
 * Execute_Execute. That method parses the XML, works out the metric id and the effective action,
 * loads standard metric info, and runs parameterized SQL statements one after another on a single
 * open connection. The outcome is stored in ExecuteResult. It echoes the inputs along with the
 * metric id, the standard metric id and any text returned by the rollup check made during a
 * delete.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.Linq.Expressions;
using System.Reflection;
using System.Security;
using System.Text;
using Albezo.CommonServices.BO;
using Csla;
using Csla.Core;
using Csla.Data;
using Csla.Serialization;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Xml.Linq;

namespace Albezo.BusinessServices.Portfolio
{
    /// <summary>
    /// Serializable lets the DataPortal carry this command and its registered property values to
    /// wherever DataPortal_Execute runs, and carry the filled ExecuteResult back to the caller.
    /// </summary>
    [Serializable]
    public class PortfolioMetricActionCommand : CPCommandBase<PortfolioMetricActionCommand>
    {
        /// <summary>
        /// This is a list of Action Types for the Portfolio Metric Action Business Service
        /// </summary>
        public enum PortfolioMetricActionCommandType
        {
            /// Execute the XML
            Execute
        }

        #region ReadProperties

        /// <summary>
        /// Command
        /// </summary>
        public static readonly PropertyInfo<PortfolioMetricActionCommandType> CommandTypeProperty =
            RegisterProperty<PortfolioMetricActionCommandType>(c => c.CommandType);
        /// <summary>
        ///  CommandType
        /// </summary>
        public PortfolioMetricActionCommandType CommandType
        {
            // ReadProperty and LoadProperty read and store the field value directly, without CSLA
            // authorization or rule checks; every property of this command uses the same pair.
            get => ReadProperty(CommandTypeProperty);
            set => LoadProperty(CommandTypeProperty, value);
        }

        /// <summary>
        /// Security Check
        /// </summary>
        /// <returns></returns>
        public static bool CanExecuteCommand()
        {
            // Returns true without any check, so the SecurityException branch in Execute is not
            // taken as the code stands.
            return true;
        }

        /// <summary>
        /// PortfolioId
        /// </summary>
        public static readonly PropertyInfo<Guid> PortfolioIdProperty =
            RegisterProperty<Guid>(c => c.PortfolioId);
        /// <summary>
        ///  Portfolio Id
        /// </summary>
        public System.Guid PortfolioId
        {
            get => ReadProperty(PortfolioIdProperty);
            set => LoadProperty(PortfolioIdProperty, value);
        }

        /// <summary>
        /// Chooses which of the two target-date rules in Execute_Execute applies during insert and
        /// update; delete ignores it.
        /// </summary>
        public static readonly PropertyInfo<bool> RollupProperty = RegisterProperty<bool>(c => c.Rollup);
        public bool Rollup
        {
            get => ReadProperty(RollupProperty);
            set => LoadProperty(RollupProperty, value);
        }

        /// <summary>
        ///XMLData
        /// </summary>
        public static readonly PropertyInfo<string> XmlDataProperty =
            RegisterProperty<string>(c => c.XmlData);
        /// <summary>
        ///  XML
        /// </summary>
        public string XmlData
        {
            // Must parse as a single XML element carrying the pm_* and action attributes that
            // Execute_Execute reads; XElement.Parse throws an XmlException on anything else,
            // including null or empty text.
            get => ReadProperty(XmlDataProperty);
            set => LoadProperty(XmlDataProperty, value);
        }

        /// <summary>
        /// ExecuteResult
        /// </summary>
        public static readonly PropertyInfo<ExecuteResultObject> ExecuteResultProperty =
            RegisterProperty<ExecuteResultObject>(c => c.ExecuteResult);
        /// <summary>
        /// Execute Result
        /// </summary>
        public ExecuteResultObject ExecuteResult
        {
            // Stays unset until Execute_Execute finishes, and it is assigned only when no
            // statement has thrown before the end of that method.
            get => ReadProperty(ExecuteResultProperty);
            set => LoadProperty(ExecuteResultProperty, value);
        }
        #endregion

        #region Static Factory Methods

        /// <summary>
        /// Read ExecuteResult from the object this method returns, because the instance built in
        /// the initializer is never handed back to the caller.
        /// </summary>
        public static PortfolioMetricActionCommand Execute(Guid portfolioId, bool rollup, string xmlData)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            // CommandType is always set to Execute here, which is the only value
            // DataPortal_Execute acts on.
            return DataPortal.Execute<PortfolioMetricActionCommand>(new PortfolioMetricActionCommand()
            {
                CommandType = PortfolioMetricActionCommandType.Execute,
                PortfolioId = portfolioId,
                Rollup = rollup,
                XmlData = xmlData,
            });
        }

        #endregion

        #region Command methods

        /// <summary>
        /// Server-side entry point that the DataPortal invokes; a CommandType with no matching case
        /// does nothing and leaves ExecuteResult unset.
        /// </summary>
        protected override void DataPortal_Execute()
        {

            switch (this.CommandType)
            {
                case PortfolioMetricActionCommandType.Execute:
                    Execute_Execute();
                    break;

            }

        }


        /// <summary>
        /// This function will add/edit/delete a portfolio metric or target based on the passed in XML.
        /// The XML is a serialization of values entered into the Portfolio Metric and/or Portfolio Metric Target editors.
        /// </summary>
        private void Execute_Execute()
        {
            // Parse XML data
            XElement x = XElement.Parse(this.XmlData);

            // A single builder holds the text of every statement, so each step calls Clear before
            // appending; without that, the previous statement's SQL would be prefixed to the next
            // one.
            StringBuilder updateCommand = new StringBuilder(512);
            // db builds the commands and parameters, but each command has its Connection set to
            // conn so that all statements run on the one connection opened below.
            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();
            // XElement.Attribute returns null for a missing attribute, so reading Value throws
            // NullReferenceException; every attribute read in this method assumes the attribute is
            // present.
            string ipiMetricId = x.Attribute("pm_ipimetricid").Value;
            Guid? metricId = null;
            string action = x.Attribute("action").Value;
            // Examples: id "new" with action "insert" gets a fresh Guid; id "new" with "update" or
            // "delete" leaves metricId null; an existing Guid with "insert" becomes "update" and
            // parses the id; an existing Guid with "update" or "delete" parses the id and keeps
            // the action.
            if (ipiMetricId.Equals("new", StringComparison.OrdinalIgnoreCase))
            {
                if (action.Equals("insert", StringComparison.OrdinalIgnoreCase))
                {
                    metricId = Guid.NewGuid();
                }
            }
            else
            {
                // An existing id means the row is already in the temp tables, so an insert request
                // is turned into an update of that row.
                if (action.Equals("insert", StringComparison.OrdinalIgnoreCase))
                    action = "update";
                metricId = new Guid(ipiMetricId);
            }
            // Required for every action; a missing or badly formed pm_ipistdmetricid makes new
            // Guid throw before any SQL runs.
            Guid stdMetricId = new Guid(x.Attribute("pm_ipistdmetricid").Value);

            //Get std metric 
            IPISTDMetricCommand stdMetricInfo;
            // targetDate feeds IPIMetricTemp and portfolioTargetDate feeds PortfolioMetricsTemp;
            // the delete branch uses neither, so both stay at their default values there.
            SmartDate targetDate = default(SmartDate), portfolioTargetDate = default(SmartDate);


            // The cast relies on the SqlDatabase from CPUtilities creating a SqlConnection; the
            // using block disposes the connection even when a statement throws partway through.
            using (System.Data.SqlClient.SqlConnection conn = ((System.Data.SqlClient.SqlConnection)db.CreateConnection()))
            {
                conn.Open();
                // Holds the Action code read back from PortfolioMetricsTemp in the update and
                // delete branches.
                string actionValue = string.Empty;

                // Retrieve Std metric info
                stdMetricInfo = IPISTDMetricCommand.GetSTDMetricInfo(stdMetricId);

                // deleteOutput stays empty unless the delete branch runs CheckMetricCommand, and
                // it is returned as MetricBelongsToRollups.
                string p, deleteOutput = string.Empty;
                // Lowercased so that "Insert" or "DELETE" reach the matching case; any other
                // action runs no statement but still produces a result below.
                switch (action.ToLower())
                {
                    case "insert":      // Add new item metric
                        // Supplies the name, description and type ids copied from the standard
                        // metric into the new IPIMetricTemp row.
                        stdMetricInfo = IPISTDMetricCommand.GetSTDMetricInfo(stdMetricId);


                        // The category code p decides which target dates are taken from the XML
                        // and which are left empty or set to now.
                        p = x.Attribute("pm_ipicategoryid").Value;

                        // Rollup rule: the categories D0, PSB and PCH take both dates from the
                        // XML; any other category leaves targetDate empty and uses the current
                        // time for the portfolio date.
                        if (Rollup)
                        {
                            bool checkRollups = p.Equals("D0", StringComparison.OrdinalIgnoreCase) ||
                                p.Equals("PSB", StringComparison.OrdinalIgnoreCase) ||
                                p.Equals("PCH", StringComparison.OrdinalIgnoreCase);
                            // SmartDate built from null is an empty date, and its DBValue writes
                            // NULL; for example, category "X" under rollup stores a NULL
                            // TargetDate in IPIMetricTemp.
                            targetDate = new SmartDate(checkRollups ? x.Attribute("pm_ipitargetdate").Value : null);
                            if (checkRollups)
                                portfolioTargetDate = new SmartDate(x.Attribute("pm_pmtargetdate").Value);
                            else
                                portfolioTargetDate = new SmartDate((DateTime.Now));
                        }
                        else
                        {
                            // Non-rollup rule: the metric counts as extended when the category is
                            // D0 or 0 and the standard metric has a non-empty STDMetricExtId. Only
                            // D0 then takes its date from the XML, so category "0" with an ext id
                            // gets a NULL date.
                            bool hasExtendedMetric = (p.Equals("D0", StringComparison.OrdinalIgnoreCase) || p.Equals("0", StringComparison.OrdinalIgnoreCase)) &&
                                stdMetricInfo.STDMetricExtId.HasValue && !stdMetricInfo.STDMetricExtId.Value.Equals(Guid.Empty);
                            if (hasExtendedMetric)
                            {
                                targetDate = new SmartDate(p.Equals("D0", StringComparison.OrdinalIgnoreCase) ? x.Attribute("pm_ipitargetdate").Value : null);
                            }
                            else
                            {
                                // Reached when the metric is not extended. Only D0 with no ext id
                                // (null or Guid.Empty) reads pm_ipitargetdate. For example, "0"
                                // with no ext id and any category other than D0 both give NULL.
                                var isDirectTargetValue = stdMetricInfo.STDMetricExtId == null || stdMetricInfo.STDMetricExtId.Value.Equals(Guid.Empty);
                                targetDate = new SmartDate(p.Equals("D0", StringComparison.OrdinalIgnoreCase) && isDirectTargetValue ? x.Attribute("pm_ipitargetdate").Value : null);
                            }
                            // Outside rollup mode the portfolio-level date is always the current
                            // local time, whatever the XML holds.
                            portfolioTargetDate = new SmartDate((DateTime.Now));
                        }
                        updateCommand.Clear();
                        // New IPIMetricTemp row built mostly from the standard metric; Deleted is
                        // written as the literal 0 rather than as a parameter.
                        updateCommand.AppendLine("INSERT INTO [IPIMetricTemp] (");
                        updateCommand.AppendLine("         MetricId");
                        updateCommand.AppendLine("        ,MetricTypeId");
                        updateCommand.AppendLine("        ,Name");
                        updateCommand.AppendLine("        ,Description");
                        updateCommand.AppendLine("        ,STDMetricId");
                        updateCommand.AppendLine("        ,FreqTypeId");
                        updateCommand.AppendLine("        ,TeamMetricCalcTypeId");
                        updateCommand.AppendLine("        ,CategoryTypeId");
                        updateCommand.AppendLine("        ,MetricUnitTypeId");
                        updateCommand.AppendLine("        ,TargetValue");
                        updateCommand.AppendLine("        ,TargetTypeId");
                        updateCommand.AppendLine("        ,ThresholdOnTargetTypeId");
                        updateCommand.AppendLine("        ,ThresholdOnTargetStart");
                        updateCommand.AppendLine("        ,ThresholdOnTargetEnd");
                        updateCommand.AppendLine("        ,ThresholdOnProblemTypeId");
                        updateCommand.AppendLine("        ,ThresholdProblemStart");
                        updateCommand.AppendLine("        ,ThresholdProblemEnd");
                        updateCommand.AppendLine("        ,SysDef");
                        updateCommand.AppendLine("        ,Active");
                        updateCommand.AppendLine("        ,Weighting");
                        updateCommand.AppendLine("        ,refId");
                        updateCommand.AppendLine("        ,TargetDate");
                        updateCommand.AppendLine("        ,LowerLevelThresholds");
                        updateCommand.AppendLine("        ,IsThresholdAbsolute");
                        updateCommand.AppendLine("        ,Deleted");
                        updateCommand.AppendLine(") VALUES (");
                        updateCommand.AppendLine("         @MetricId");
                        updateCommand.AppendLine("        ,@MetricTypeId");
                        updateCommand.AppendLine("        ,@Name");
                        updateCommand.AppendLine("        ,@Description");
                        updateCommand.AppendLine("        ,@STDMetricId");
                        updateCommand.AppendLine("        ,@FreqTypeId");
                        updateCommand.AppendLine("        ,@TeamMetricCalcTypeId");
                        updateCommand.AppendLine("        ,@CategoryTypeId");
                        updateCommand.AppendLine("        ,@MetricUnitTypeId");
                        updateCommand.AppendLine("        ,@TargetValue");
                        updateCommand.AppendLine("        ,@TargetTypeId");
                        updateCommand.AppendLine("        ,@ThresholdOnTargetTypeId");
                        updateCommand.AppendLine("        ,@ThresholdOnTargetStart");
                        updateCommand.AppendLine("        ,@ThresholdOnTargetEnd");
                        updateCommand.AppendLine("        ,@ThresholdOnProblemTypeId");
                        updateCommand.AppendLine("        ,@ThresholdProblemStart");
                        updateCommand.AppendLine("        ,@ThresholdProblemEnd");
                        updateCommand.AppendLine("        ,@SysDef");
                        updateCommand.AppendLine("        ,@Active");
                        updateCommand.AppendLine("        ,@Weighting");
                        updateCommand.AppendLine("        ,@refId");
                        updateCommand.AppendLine("        ,@TargetDate");
                        updateCommand.AppendLine("        ,@LowerLevelThresholds");
                        updateCommand.AppendLine("        ,@IsThresholdAbsolute");
                        updateCommand.AppendLine("        ,0");
                        updateCommand.AppendLine(")");

                        // GetSqlStringCommand only builds the command; assigning conn is what runs
                        // it on the already-open connection instead of opening a new one.
                        using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, updateCommand.ToString()))
                        {
                            cmd.Connection = conn;
                            // For an insert, metricId is the Guid generated above, and the same
                            // value links the rows written in the next two steps.
                            db.AddInParameter(cmd, "@MetricId", System.Data.DbType.Guid, metricId);
                            db.AddInParameter(cmd, "@MetricTypeId", System.Data.DbType.Guid, stdMetricInfo.MetricTypeId);
                            db.AddInParameter(cmd, "@Name", System.Data.DbType.String, stdMetricInfo.Name);
                            db.AddInParameter(cmd, "@Description", System.Data.DbType.String, stdMetricInfo.Description);
                            db.AddInParameter(cmd, "@STDMetricId", System.Data.DbType.Guid, stdMetricId);
                            db.AddInParameter(cmd, "@FreqTypeId", System.Data.DbType.Guid, stdMetricInfo.FreqTypeId);
                            db.AddInParameter(cmd, "@TeamMetric", System.Data.DbType.Boolean, Convert.ToBoolean(stdMetricInfo.TeamMetric));
                            db.AddInParameter(cmd, "@TeamMetricCalcTypeId", System.Data.DbType.Guid, stdMetricInfo.TeamMetricCalcTypeId);
                            db.AddInParameter(cmd, "@CategoryTypeId", System.Data.DbType.Guid, stdMetricInfo.CategoryTypeId);
                            db.AddInParameter(cmd, "@MetricUnitTypeId", System.Data.DbType.Guid, stdMetricInfo.MetricUnitTypeId);
                            // An empty pm_ipitargetvalue stores 0; otherwise Convert.ToDecimal
                            // parses with the current culture, so "12.5" stores 12.5 and
                            // non-numeric text throws FormatException.
                            db.AddInParameter(cmd, "@TargetValue", System.Data.DbType.Decimal, x.Attribute("pm_ipitargetvalue").Value.Equals(string.Empty) ? decimal.Zero : Convert.ToDecimal(x.Attribute("pm_ipitargetvalue").Value));
                            db.AddInParameter(cmd, "@TargetTypeId", System.Data.DbType.Guid, stdMetricInfo.TargetTypeId);
                            // Both the on-target and the problem threshold type ids come from the
                            // same pm_ipithresholdtargettypeid attribute.
                            db.AddInParameter(cmd, "@ThresholdOnTargetTypeId", System.Data.DbType.Guid, new Guid(x.Attribute("pm_ipithresholdtargettypeid").Value));
                            // The green and red values become the start thresholds and the end
                            // thresholds are fixed at zero; unlike the target value, an empty
                            // string here throws FormatException instead of defaulting to zero.
                            db.AddInParameter(cmd, "@ThresholdOnTargetStart", System.Data.DbType.Decimal, Convert.ToDecimal(x.Attribute("pm_ipigreen").Value));
                            db.AddInParameter(cmd, "@ThresholdOnTargetEnd", System.Data.DbType.Decimal, decimal.Zero);
                            db.AddInParameter(cmd, "@ThresholdOnProblemTypeId", System.Data.DbType.Guid, new Guid(x.Attribute("pm_ipithresholdtargettypeid").Value));
                            db.AddInParameter(cmd, "@ThresholdProblemStart", System.Data.DbType.Decimal, Convert.ToDecimal(x.Attribute("pm_ipired").Value));
                            db.AddInParameter(cmd, "@ThresholdProblemEnd", System.Data.DbType.Decimal, decimal.Zero);
                            db.AddInParameter(cmd, "@SysDef", System.Data.DbType.Boolean, stdMetricInfo.SysDef);
                            db.AddInParameter(cmd, "@Active", System.Data.DbType.Boolean, stdMetricInfo.Active);
                            db.AddInParameter(cmd, "@Weighting", System.Data.DbType.Decimal, decimal.Zero);
                            db.AddInParameter(cmd, "@refId", System.Data.DbType.Guid, PortfolioId);
                            // DBValue gives NULL for an empty SmartDate and the date itself
                            // otherwise.
                            db.AddInParameter(cmd, "@TargetDate", System.Data.DbType.DateTime, targetDate.DBValue);
                            // Convert.ToBoolean on a string accepts only "True" or "False",
                            // ignoring case; values such as "1" or "" throw FormatException.
                            db.AddInParameter(cmd, "@LowerLevelThresholds", System.Data.DbType.Boolean, Convert.ToBoolean(x.Attribute("pm_lowerlevelthresholds").Value));
                            db.AddInParameter(cmd, "@IsThresholdAbsolute", System.Data.DbType.Boolean, Convert.ToBoolean(x.Attribute("pm_ipiabsolute").Value));
                            cmd.ExecuteNonQuery();
                        }

                        updateCommand.Clear();
                        // Links the metric to the portfolio with Action 'A'; the update and delete
                        // branches later read this code to tell rows added in this session from
                        // existing ones.
                        updateCommand.AppendLine("INSERT INTO  [PortfolioMetricsTemp] (");
                        updateCommand.AppendLine("             PortfolioId " );
                        updateCommand.AppendLine("            ,MetricId " );
                        updateCommand.AppendLine("            ,Weighting " );
                        updateCommand.AppendLine("            ,TargetDate " );
                        updateCommand.AppendLine("            ,TargetValue " );
                        updateCommand.AppendLine("            ,PortfolioThresholdGreen " );
                        updateCommand.AppendLine("            ,PortfolioThresholdRed " );
                        updateCommand.AppendLine("            ,IsThresholdAbsolute " );
                        updateCommand.AppendLine("            ,Action " );
                        updateCommand.AppendLine(") VALUES (" );
                        updateCommand.AppendLine("             @PortfolioId ");
                        updateCommand.AppendLine("            ,@MetricId ");
                        updateCommand.AppendLine("            ,@Weighting ");
                        updateCommand.AppendLine("            ,@TargetDate ");
                        updateCommand.AppendLine("            ,@TargetValue ");
                        updateCommand.AppendLine("            ,@PortfolioThresholdGreen ");
                        updateCommand.AppendLine("            ,@PortfolioThresholdRed ");
                        updateCommand.AppendLine("            ,@IsThresholdAbsolute ");
                        updateCommand.AppendLine("            ,'A' ");
                        updateCommand.AppendLine(")");

                        using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, updateCommand.ToString()))
                        {
                            cmd.Connection = conn;
                            db.AddInParameter(cmd, "@PortfolioId", System.Data.DbType.Guid, PortfolioId);
                            db.AddInParameter(cmd, "@MetricId", System.Data.DbType.Guid, metricId);
                            // Weighting is required and must be numeric; there is no empty-string
                            // fallback.
                            db.AddInParameter(cmd, "@Weighting", System.Data.DbType.Decimal, Convert.ToDecimal(x.Attribute("pm_pmweighting").Value));
                            // Uses the portfolio-level date chosen by the Rollup rules above, not
                            // targetDate.
                            db.AddInParameter(cmd, "@TargetDate", System.Data.DbType.DateTime, portfolioTargetDate.DBValue);
                            db.AddInParameter(cmd, "@TargetValue", System.Data.DbType.Decimal, x.Attribute("pm_pmtargetvalue").Value.Equals(string.Empty) ? decimal.Zero : Convert.ToDecimal(x.Attribute("pm_pmtargetvalue").Value));
                            db.AddInParameter(cmd, "@PortfolioThresholdGreen", System.Data.DbType.Decimal, Convert.ToDecimal(x.Attribute("pm_pmgreen").Value));
                            db.AddInParameter(cmd, "@PortfolioThresholdRed", System.Data.DbType.Decimal, Convert.ToDecimal(x.Attribute("pm_pmred").Value));
                            db.AddInParameter(cmd, "@IsThresholdAbsolute", System.Data.DbType.Boolean, Convert.ToBoolean(x.Attribute("pm_pmabsolute").Value));
                            cmd.ExecuteNonQuery();
                        }

                        updateCommand.Clear();
                        // Called last in the insert, with only the portfolio and metric ids, after
                        // both temp rows above have been written on the same connection.
                        updateCommand.Append("[dbo].[daPortfolio_PortfolioItemMetricsTempInsert]");
                        using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, updateCommand.ToString()))
                        {
                            cmd.Connection = conn;
                            db.AddInParameter(cmd, "@PortfolioId", System.Data.DbType.Guid, PortfolioId);
                            db.AddInParameter(cmd, "@MetricId", System.Data.DbType.Guid, metricId);
                            cmd.ExecuteNonQuery();
                        }
                        break;

                    // Update path: reads the link row's current Action and rewrites both temp rows
                    // with the edited thresholds, targets and dates, then propagates the values to
                    // the item rows.
                    case "update":
                        updateCommand.Clear();
                        updateCommand.Append("SELECT Action FROM PortfolioMetricsTemp WHERE PortfolioId = @PortfolioId AND MetricId = @MetricId" );
                        using (DbCommand sagCmd = CPUtilities.GetSqlStringCommand(db, updateCommand.ToString()))
                        {
                            sagCmd.Connection = conn;
                            db.AddInParameter(sagCmd, "@PortfolioId", System.Data.DbType.Guid, PortfolioId);
                            db.AddInParameter(sagCmd, "@MetricId", System.Data.DbType.Guid, metricId);
                            // ExecuteScalar returns the first column of the first row, so this
                            // reads the Action code of the matching link row.
                            actionValue = (string)db.ExecuteScalar(sagCmd);
                        }
                        // Ordinal, case-sensitive check: 'A' is kept so a row added in this
                        // session still counts as added, and any other value becomes 'E'. For
                        // example, '' or 'D' both become 'E'.
                        if (!actionValue.Equals("A"))
                            actionValue = "E";

                        // Retrieve Std metric info
                        stdMetricInfo = IPISTDMetricCommand.GetSTDMetricInfo(stdMetricId);

                        // Same target-date rules as the insert branch, applied again to the edited
                        // XML values.
                        p = x.Attribute("pm_ipicategoryid").Value;
                        if (Rollup)
                        {
                            bool checkRollups = p.Equals("D0", StringComparison.OrdinalIgnoreCase) ||
                            p.Equals("PSB", StringComparison.OrdinalIgnoreCase) ||
                            p.Equals("PCH", StringComparison.OrdinalIgnoreCase);
                            targetDate = new SmartDate(checkRollups ? x.Attribute("pm_ipitargetdate").Value : null);
                            if (checkRollups)
                                portfolioTargetDate = new SmartDate(x.Attribute("pm_pmtargetdate").Value);
                            else
                                portfolioTargetDate = new SmartDate((DateTime.Now));
                        }
                        else
                        {
                            bool hasExtendedMetric = (p.Equals("D0", StringComparison.OrdinalIgnoreCase) || p.Equals("0", StringComparison.OrdinalIgnoreCase)) &&
                                stdMetricInfo.STDMetricExtId.HasValue && !stdMetricInfo.STDMetricExtId.Value.Equals(Guid.Empty);
                            if (hasExtendedMetric)
                            {
                                targetDate = new SmartDate(p.Equals("D0", StringComparison.OrdinalIgnoreCase) ? x.Attribute("pm_ipitargetdate").Value : null);
                            }
                            else
                            {
                                var isDirectTargetValue = stdMetricInfo.STDMetricExtId == null || stdMetricInfo.STDMetricExtId.Value.Equals(Guid.Empty);
                                targetDate = new SmartDate(p.Equals("D0", StringComparison.OrdinalIgnoreCase) && isDirectTargetValue ? x.Attribute("pm_ipitargetdate").Value : null);
                            }
                            portfolioTargetDate = new SmartDate((DateTime.Now));
                        }

                        updateCommand.Clear();
                        // Only the threshold, target and flag columns change; name, description,
                        // standard metric and the Deleted flag keep their stored values.
                        updateCommand.AppendLine("UPDATE   [IPIMetricTemp] SET " );
                        updateCommand.AppendLine("         ThresholdOnTargetTypeId = @ThresholdOnTargetTypeId " );
                        updateCommand.AppendLine("         ,ThresholdOnProblemTypeId = @ThresholdOnProblemTypeId " );
                        updateCommand.AppendLine("         ,ThresholdOnTargetStart = @ThresholdOnTargetStart " );
                        // The column ThresholdProblemStart is fed from the parameter named
                        // @ThresholdOnProblemStart, so the parameter added below must keep that
                        // name.
                        updateCommand.AppendLine("         ,ThresholdProblemStart = @ThresholdOnProblemStart " );
                        updateCommand.AppendLine("         ,TargetDate = @TargetDate " );
                        updateCommand.AppendLine("         ,TargetValue = @TargetValue " );
                        updateCommand.AppendLine("         ,LowerLevelThresholds = @LowerLevelThresholds " );
                        updateCommand.AppendLine("         ,IsThresholdAbsolute = @IsThresholdAbsolute " );
                        updateCommand.AppendLine("WHERE MetricId = @MetricId AND RefId = @PortfolioId");

                        using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, updateCommand.ToString()))
                        {
                            cmd.Connection = conn;
                            db.AddInParameter(cmd, "@MetricId", System.Data.DbType.Guid, metricId);
                            db.AddInParameter(cmd, "@PortfolioId", System.Data.DbType.Guid, PortfolioId);
                            db.AddInParameter(cmd, "@TargetValue", System.Data.DbType.Decimal, x.Attribute("pm_ipitargetvalue").Value.Equals(string.Empty) ? decimal.Zero : Convert.ToDecimal(x.Attribute("pm_ipitargetvalue").Value));
                            db.AddInParameter(cmd, "@ThresholdOnTargetTypeId", System.Data.DbType.Guid, new Guid(x.Attribute("pm_ipithresholdtargettypeid").Value));
                            db.AddInParameter(cmd, "@ThresholdOnTargetStart", System.Data.DbType.Decimal, Convert.ToDecimal(x.Attribute("pm_ipigreen").Value));
                            db.AddInParameter(cmd, "@ThresholdOnProblemTypeId", System.Data.DbType.Guid, new Guid(x.Attribute("pm_ipithresholdtargettypeid").Value));
                            db.AddInParameter(cmd, "@ThresholdOnProblemStart", System.Data.DbType.Decimal, Convert.ToDecimal(x.Attribute("pm_ipired").Value));
                            db.AddInParameter(cmd, "@Targetdate", System.Data.DbType.DateTime, targetDate.DBValue);
                            db.AddInParameter(cmd, "@LowerLevelThresholds", System.Data.DbType.Boolean, Convert.ToBoolean(x.Attribute("pm_lowerlevelthresholds").Value));
                            db.AddInParameter(cmd, "@IsThresholdAbsolute", System.Data.DbType.Boolean, Convert.ToBoolean(x.Attribute("pm_ipiabsolute").Value));
                            cmd.ExecuteNonQuery();
                        }
                        updateCommand.Clear();
                        updateCommand.AppendLine("UPDATE PortfolioMetricsTemp SET ");
                        updateCommand.AppendLine("       Weighting = @Weighting ");
                        updateCommand.AppendLine("       ,TargetDate = @TargetDate ");
                        updateCommand.AppendLine("       ,TargetValue = @TargetValue ");
                        updateCommand.AppendLine("       ,PortfolioThresholdGreen = @PortfolioThresholdGreen ");
                        updateCommand.AppendLine("       ,PortfolioThresholdRed = @PortfolioThresholdRed ");
                        updateCommand.AppendLine("       ,IsThresholdAbsolute = @IsThresholdAbsolute ");
                        updateCommand.AppendLine("       ,Action = @Action ");
                        updateCommand.AppendLine("WHERE metricId = @MetricId AND PortfolioId = @PortfolioId");

                        // The WHERE clause matches on both metric and portfolio, so the same
                        // metric linked to other portfolios is untouched.
                        using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, updateCommand.ToString()))
                        {
                            cmd.Connection = conn;
                            db.AddInParameter(cmd, "@MetricId", System.Data.DbType.Guid, metricId);
                            db.AddInParameter(cmd, "@PortfolioId", System.Data.DbType.Guid, PortfolioId);
                            db.AddInParameter(cmd, "@Weighting", System.Data.DbType.Decimal, Convert.ToDecimal(x.Attribute("pm_pmweighting").Value));
                            db.AddInParameter(cmd, "@TargetDate", System.Data.DbType.DateTime, portfolioTargetDate.DBValue);
                            db.AddInParameter(cmd, "@TargetValue", System.Data.DbType.Decimal, x.Attribute("pm_pmtargetvalue").Value.Equals(string.Empty) ? decimal.Zero : Convert.ToDecimal(x.Attribute("pm_pmtargetvalue").Value));
                            db.AddInParameter(cmd, "@PortfolioThresholdGreen", System.Data.DbType.Decimal, Convert.ToDecimal(x.Attribute("pm_pmgreen").Value));
                            db.AddInParameter(cmd, "@PortfolioThresholdRed", System.Data.DbType.Decimal, Convert.ToDecimal(x.Attribute("pm_pmred").Value));
                            db.AddInParameter(cmd, "@IsThresholdAbsolute", System.Data.DbType.Boolean, Convert.ToBoolean(x.Attribute("pm_pmabsolute").Value));
                            // Writes the code worked out above: 'A' for rows added in this session
                            // and 'E' for everything else.
                            db.AddInParameter(cmd, "@Action", System.Data.DbType.String, actionValue);

                            cmd.ExecuteNonQuery();
                        }
                        // Only the exact string "1" triggers the copy; any other value skips it,
                        // but the attribute must still be present.
                        if (x.Attribute("weighting_changed").Value == "1")
                        {
                            updateCommand.Clear();
                            updateCommand.AppendLine("UPDATE	pimt ");
                            updateCommand.AppendLine("SET		Weighting = pmt.Weighting, ");
                            // Copies the portfolio weighting to every item row of this metric;
                            // rows with an empty Action are marked 'E', and rows already marked
                            // 'A', 'E' or 'D' keep their code.
                            updateCommand.AppendLine("        pimt.Action = CASE pimt.Action WHEN '' THEN 'E' ELSE pimt.Action END ");
                            updateCommand.AppendLine("FROM	PortfolioItemMetricsTemp pimt ");
                            updateCommand.AppendLine("        INNER JOIN PortfolioMetricsTemp pmt ON pimt.MetricId = pmt.MetricId AND pimt.PortfolioId = pmt.PortfolioId ");
                            updateCommand.AppendLine("WHERE	pimt.PortfolioId = @PortfolioId ");
                            updateCommand.AppendLine("        AND pmt.MetricId = @MetricId ");

                            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, updateCommand.ToString()))
                            {
                                cmd.Connection = conn;
                                db.AddInParameter(cmd, "@MetricId", System.Data.DbType.Guid, metricId);
                                db.AddInParameter(cmd, "@PortfolioId", System.Data.DbType.Guid, PortfolioId);
                                cmd.ExecuteNonQuery();
                            }
                        }

                        // Runs after the IPIMetricTemp update so it copies the new values, and
                        // only into item rows with Action 'A'; ISNULL stores the server's current
                        // time when the metric has no target date.
                        updateCommand.Clear();
                        updateCommand.AppendLine("UPDATE	pimt ");
                        updateCommand.AppendLine("SET		SName = ipimt.Name, ");
                        updateCommand.AppendLine("        SDesc = ipimt.Description, ");
                        updateCommand.AppendLine("        ThresholdOnTargetStart = ipimt.ThresholdOnTargetStart, ");
                        updateCommand.AppendLine("        ThresholdOnProblemStart = ipimt.ThresholdProblemStart, ");
                        updateCommand.AppendLine("        TargetValue = ipimt.TargetValue, ");
                        updateCommand.AppendLine("        TargetDate = ISNULL(ipimt.TargetDate, GETDATE()), ");
                        updateCommand.AppendLine("        IsThresholdAbsolute = ipimt.IsThresholdAbsolute ");
                        updateCommand.AppendLine("FROM	PortfolioItemMetricsTemp pimt ");
                        updateCommand.AppendLine("        INNER JOIN IPIMetricTemp ipimt ON ipimt.MetricId = pimt.MetricId AND ipimt.RefId = pimt.PortfolioId ");
                        updateCommand.AppendLine("WHERE	pimt.PortfolioId = @PortfolioId ");
                        updateCommand.AppendLine("        AND pimt.MetricId = @MetricId ");
                        updateCommand.AppendLine("        AND Action = 'A'");

                        using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, updateCommand.ToString()))
                        {
                            cmd.Connection = conn;
                            db.AddInParameter(cmd, "@MetricId", System.Data.DbType.Guid, metricId);
                            db.AddInParameter(cmd, "@PortfolioId", System.Data.DbType.Guid, PortfolioId);
                            cmd.ExecuteNonQuery();
                        }
                        break;

                    // Delete path: a row added in this session (Action 'A') is removed from all
                    // three tables. Otherwise CheckMetricCommand decides, and an empty answer
                    // soft-deletes the row, while a non-empty answer changes nothing and is
                    // returned to the caller.
                    case "delete":
                        updateCommand.Clear();
                        updateCommand.AppendLine("SELECT Action FROM PortfolioMetricsTemp WHERE PortfolioId = @PortfolioId AND MetricId = @MetricId");
                        using (DbCommand sagCmd = CPUtilities.GetSqlStringCommand(db, updateCommand.ToString()))
                        {
                            sagCmd.Connection = conn;
                            db.AddInParameter(sagCmd, "@PortfolioId", System.Data.DbType.Guid, PortfolioId);
                            db.AddInParameter(sagCmd, "@MetricId", System.Data.DbType.Guid, metricId);
                            actionValue = (string)db.ExecuteScalar(sagCmd);
                        }
                        // Ordinal, case-sensitive comparison, so only an exact "A" takes the
                        // hard-delete path.
                        if (actionValue.Equals("A"))
                        {
                            updateCommand.Clear();
                            // The three deletes match on the same portfolio and metric ids, and
                            // each removes only this metric's rows for this portfolio.
                            updateCommand.AppendLine("DELETE [IPIMetricTemp] WHERE RefId = @PortfolioId AND MetricId = @MetricId");
                            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, updateCommand.ToString()))
                            {
                                cmd.Connection = conn;
                                db.AddInParameter(cmd, "@PortfolioId", System.Data.DbType.Guid, PortfolioId);
                                db.AddInParameter(cmd, "@MetricId", System.Data.DbType.Guid, metricId);
                                cmd.ExecuteNonQuery();
                            }

                            updateCommand.Clear();
                            updateCommand.Append("DELETE  [PortfolioMetricsTemp] WHERE PortfolioId = @PortfolioId AND MetricId = @MetricId");
                            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, updateCommand.ToString()))
                            {
                                cmd.Connection = conn;
                                db.AddInParameter(cmd, "@PortfolioId", System.Data.DbType.Guid, PortfolioId);
                                db.AddInParameter(cmd, "@MetricId", System.Data.DbType.Guid, metricId);
                                cmd.ExecuteNonQuery();
                            }

                            updateCommand.Clear();
                            updateCommand.AppendLine("DELETE [PortfolioItemMetricsTemp] WHERE PortfolioId = @PortfolioId AND MetricId = @MetricId");
                            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, updateCommand.ToString()))
                            {
                                cmd.Connection = conn;
                                db.AddInParameter(cmd, "@PortfolioId", System.Data.DbType.Guid, PortfolioId);
                                db.AddInParameter(cmd, "@MetricId", System.Data.DbType.Guid, metricId);
                                cmd.ExecuteNonQuery();
                            }
                        }
                        else
                        {
                            // The check uses the standard metric id rather than metricId, and its
                            // Items text both gates the soft delete and becomes
                            // MetricBelongsToRollups in the result.
                            deleteOutput = CheckMetricCommand.Execute(PortfolioId, stdMetricId).ExecuteResult.Items;

                            // Only an empty Items string lets the delete proceed. With text
                            // present, none of the three tables change and the caller receives
                            // that text.
                            if (deleteOutput.Length.Equals(0))
                            {
                                updateCommand.Clear();
                                // Soft delete: the IPIMetricTemp row stays but is flagged
                                // Deleted=1, while the link and item rows below are marked 'D'.
                                updateCommand.AppendLine("UPDATE [IPIMetricTemp] SET Deleted=1 WHERE RefId = @PortfolioId AND MetricId = @MetricId");
                                using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, updateCommand.ToString()))
                                {
                                    cmd.Connection = conn;
                                    db.AddInParameter(cmd, "@PortfolioId", System.Data.DbType.Guid, PortfolioId);
                                    db.AddInParameter(cmd, "@MetricId", System.Data.DbType.Guid, metricId);
                                    cmd.ExecuteNonQuery();
                                }

                                updateCommand.Clear();
                                updateCommand.Append("UPDATE [PortfolioMetricsTemp] SET Action = 'D' WHERE PortfolioId = @PortfolioId AND MetricId = @MetricId" );
                                using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, updateCommand.ToString()))
                                {
                                    cmd.Connection = conn;
                                    db.AddInParameter(cmd, "@PortfolioId", System.Data.DbType.Guid, PortfolioId);
                                    db.AddInParameter(cmd, "@MetricId", System.Data.DbType.Guid, metricId);
                                    cmd.ExecuteNonQuery();
                                }

                                updateCommand.Clear();
                                updateCommand.AppendLine("UPDATE [PortfolioItemMetricsTemp] SET Action = 'D' WHERE PortfolioId = @PortfolioId AND MetricId = @MetricId ");
                                using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, updateCommand.ToString()))
                                {
                                    cmd.Connection = conn;
                                    db.AddInParameter(cmd, "@PortfolioId", System.Data.DbType.Guid, PortfolioId);
                                    db.AddInParameter(cmd, "@MetricId", System.Data.DbType.Guid, metricId);
                                    cmd.ExecuteNonQuery();
                                }
                            }
                        }
                        break;
                }
                // Built after whichever branch ran; it echoes the inputs and carries the metric
                // id, the standard metric id and deleteOutput, which is empty except after a
                // blocked or checked delete.
                ExecuteResult = new ExecuteResultObject(this.PortfolioId, this.Rollup, this.XmlData, metricId.Value, stdMetricId, deleteOutput);
                // Closes the connection explicitly; the enclosing using would also dispose it if
                // an earlier statement threw.
                conn.Close();
            }
        }

        #endregion

        #region Result

        /// <summary>
        /// Result of the metric action
        /// </summary>
        [Serializable]
        public class ExecuteResultObject : CPReadOnlyBase<ExecuteResultObject>
        {
            /// <summary>
            /// GetProperty applies CSLA's read authorization, unlike the ReadProperty used by the
            /// command itself; the private setters leave the constructor as the only place values
            /// are set.
            /// </summary>
            public static readonly PropertyInfo<Guid> PortfolioIdProperty =
                RegisterProperty<Guid>(c => c.PortfolioId);
            public Guid PortfolioId
            {
                get => GetProperty(PortfolioIdProperty);
                private set => LoadProperty(PortfolioIdProperty, value);
            }

            public static readonly PropertyInfo<bool> RollupProperty =
                RegisterProperty<bool>(c => c.Rollup);
            public bool Rollup
            {
                get => GetProperty(RollupProperty);
                private set => LoadProperty(RollupProperty, value);
            }

            public static readonly PropertyInfo<string> XmlDataProperty =
                RegisterProperty<string>(c => c.XmlData);
            public string XmlData
            {
                get => GetProperty(XmlDataProperty);
                private set => LoadProperty(XmlDataProperty, value);
            }

            /// <summary>
            /// The metric id resolved in Execute_Execute, which for an insert is the newly
            /// generated Guid.
            /// </summary>
            public static readonly PropertyInfo<Guid> IPIMetricIdProperty =
                RegisterProperty<Guid>(c => c.IPIMetricId);
            public Guid IPIMetricId
            {
                get => GetProperty(IPIMetricIdProperty);
                private set => LoadProperty(IPIMetricIdProperty, value);
            }

            public static readonly PropertyInfo<Guid> IPISTDMetricIdProperty =
                RegisterProperty<Guid>(c => c.IPISTDMetricId);
            public Guid IPISTDMetricId
            {
                get => GetProperty(IPISTDMetricIdProperty);
                private set => LoadProperty(IPISTDMetricIdProperty, value);
            }

            /// <summary>
            /// Receives the CheckMetricCommand text from a delete of a row not added in this
            /// session, and is empty in every other case.
            /// </summary>
            public static readonly PropertyInfo<string> MetricBelongsToRollupsProperty =
                RegisterProperty<string>(c => c.MetricBelongsToRollups);
            public string MetricBelongsToRollups
            {
                get => GetProperty(MetricBelongsToRollupsProperty);
                private set => LoadProperty(MetricBelongsToRollupsProperty, value);
            }

            /// <summary>
            /// Leaves every property at its default: Guid.Empty, false or null.
            /// </summary>
            public ExecuteResultObject()
            {
            }

            /// <summary>
            /// Used only at the end of Execute_Execute; it copies each argument straight into the
            /// matching read-only property.
            /// </summary>
            public ExecuteResultObject(Guid portfolioId, bool rollup, string xmlData, Guid ipiMetricId, Guid ipiStdMetricId, string metricBelongsToRollups)
            {
                PortfolioId = portfolioId;
                Rollup = rollup;
                XmlData = xmlData;
                IPIMetricId = ipiMetricId;
                IPISTDMetricId = ipiStdMetricId;
                MetricBelongsToRollups = metricBelongsToRollups;
            }
        }

        #endregion
    }
}
