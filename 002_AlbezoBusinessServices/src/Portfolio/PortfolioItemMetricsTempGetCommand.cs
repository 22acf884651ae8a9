/*
 * Loads one staged portfolio item, picked by a portfolio id and an item id, into a read-only
 * snapshot through a CSLA command. The static Execute factory sets the command's parameter
 * properties and passes the command to the data portal. The data portal calls DataPortal_Execute,
 * which branches on CommandType and calls Execute_Execute. That method queries PortfolioItemsTemp
 * for the matching row, copies its columns into an ExecuteResultObject and attaches the item's
 * metrics list, which it fetches separately. Callers read the outcome from ExecuteResult on the
 * command instance the data portal returns.
 */
using System;
using System.Data.Common;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Portfolio
{
    [Serializable()]
    public class PortfolioItemMetricsTempGetCommand : CPCommandBase<PortfolioItemMetricsTempGetCommand>
    {
        #region Enum

        /// <summary>
        /// Chooses the work DataPortal_Execute does; Execute is the only value declared and the
        /// only case the switch handles.
        /// </summary>
        public enum PortfolioItemMetricsTempGetCommandType
        {
            Execute
        }
        #endregion

        #region Nested Classes
        /// <summary>
        /// Read-only snapshot of one PortfolioItemsTemp row plus its metrics. Every setter is
        /// private, so values arrive only through the full constructor.
        /// </summary>
        [Serializable()]
        public class ExecuteResultObject : CPReadOnlyBase<ExecuteResultObject>
        {
            #region Properties

            /// <summary>
            /// Each value is a CSLA managed property. The public getters go through GetProperty,
            /// which applies the framework's read-authorization checks. The private setters use
            /// LoadProperty, which stores the value without running business rules.
            /// </summary>
            public static readonly PropertyInfo<Guid> PortfolioIdProperty = RegisterProperty<Guid>(c => c.PortfolioId);
            public Guid PortfolioId
            {
                get { return GetProperty(PortfolioIdProperty); }
                private set { LoadProperty(PortfolioIdProperty, value); }
            }
            public static readonly PropertyInfo<Guid> PortfolioItemIdProperty = RegisterProperty<Guid>(c => c.PortfolioItemId);
            public Guid PortfolioItemId
            {
                get { return GetProperty(PortfolioItemIdProperty); }
                private set { LoadProperty(PortfolioItemIdProperty, value); }
            }

            public static readonly PropertyInfo<string> ProjectNameProperty = RegisterProperty<string>(c => c.ProjectName);
            public string ProjectName
            {
                get { return GetProperty(ProjectNameProperty); }
                private set { LoadProperty(ProjectNameProperty, value); }
            }

            public static readonly PropertyInfo<Guid?> ItemCode1Property = RegisterProperty<Guid?>(c => c.ItemCode1);
            public Guid? ItemCode1
            {
                get { return GetProperty(ItemCode1Property); }
                private set { LoadProperty(ItemCode1Property, value); }
            }

            public static readonly PropertyInfo<Guid?> ItemCode2Property = RegisterProperty<Guid?>(c => c.ItemCode2);
            public Guid? ItemCode2
            {
                get { return GetProperty(ItemCode2Property); }
                private set { LoadProperty(ItemCode2Property, value); }
            }
            public static readonly PropertyInfo<Guid?> ItemCode3Property = RegisterProperty<Guid?>(c => c.ItemCode3);
            public Guid? ItemCode3
            {
                get { return GetProperty(ItemCode3Property); }
                private set { LoadProperty(ItemCode3Property, value); }
            }
            public static readonly PropertyInfo<string> ItemCode1DescProperty = RegisterProperty<string>(c => c.ItemCode1Desc);
            public string ItemCode1Desc
            {
                get { return GetProperty(ItemCode1DescProperty); }
                private set { LoadProperty(ItemCode1DescProperty, value); }
            }

            public static readonly PropertyInfo<string> ItemCode2DescProperty = RegisterProperty<string>(c => c.ItemCode2Desc);
            public string ItemCode2Desc
            {
                get { return GetProperty(ItemCode2DescProperty); }
                private set { LoadProperty(ItemCode2DescProperty, value); }
            }
            public static readonly PropertyInfo<string> ItemCode3DescProperty = RegisterProperty<string>(c => c.ItemCode3Desc);
            public string ItemCode3Desc
            {
                get { return GetProperty(ItemCode3DescProperty); }
                private set { LoadProperty(ItemCode3DescProperty, value); }
            }

            public static readonly PropertyInfo<string> ItemText1Property = RegisterProperty<string>(c => c.ItemText1);
            public string ItemText1
            {
                get { return GetProperty(ItemText1Property); }
                private set { LoadProperty(ItemText1Property, value); }
            }
            public static readonly PropertyInfo<string> ItemText2Property = RegisterProperty<string>(c => c.ItemText2);
            public string ItemText2
            {
                get { return GetProperty(ItemText2Property); }
                private set { LoadProperty(ItemText2Property, value); }
            }
            public static readonly PropertyInfo<string> ItemText3Property = RegisterProperty<string>(c => c.ItemText3);
            public string ItemText3
            {
                get { return GetProperty(ItemText3Property); }
                private set { LoadProperty(ItemText3Property, value); }
            }

            /// <summary>
            /// Holds a list fetched separately for the item, not a column of the queried row;
            /// Execute_Execute fills it through PortfolioItemMetricsNameValueList.GetList.
            /// </summary>
            public static readonly PropertyInfo<PortfolioItemMetricsNameValueList> MetricsProperty = RegisterProperty<PortfolioItemMetricsNameValueList>(c => c.Metrics);
            public PortfolioItemMetricsNameValueList Metrics
            {
                get { return GetProperty(MetricsProperty); }
                private set { LoadProperty(MetricsProperty, value); }
            }

            public static readonly PropertyInfo<string> ItemActionProperty = RegisterProperty<string>(c => c.ItemAction);
            public string ItemAction
            {
                get { return GetProperty(ItemActionProperty); }
                private set { LoadProperty(ItemActionProperty, value); }
            }

            /// <summary>
            /// Comes from the RowNo column, the same column PortfolioItemsNameValueList uses to
            /// order its entries.
            /// </summary>
            public static readonly PropertyInfo<int> ItemRowNoProperty = RegisterProperty<int>(c => c.ItemRowNo);
            public int ItemRowNo
            {
                get { return GetProperty(ItemRowNoProperty); }
                private set { LoadProperty(ItemRowNoProperty, value); }
            }

            #endregion

            #region Constructors
            public ExecuteResultObject()
            {
            }

            /// <summary>
            /// Takes every value by position, and Execute_Execute passes them in exactly this
            /// order. Adding or reordering parameters must be matched at that call, or values land
            /// in the wrong properties without a compile error wherever the types agree.
            /// </summary>
            public ExecuteResultObject(Guid portfolioId, Guid portfolioItemId, string projectName,
                Guid? itemCode1, Guid? itemCode2, Guid? itemCode3, string itemCode1Desc, string itemCode2Desc, string itemCode3Desc, 
                string itemText1, string itemText2, string itemText3, PortfolioItemMetricsNameValueList metrics, string itemAction, int itemRowNo)
            {
                PortfolioId = portfolioId;
                PortfolioItemId = portfolioItemId;
                ProjectName = projectName;
                ItemCode1 = itemCode1;
                ItemCode2 = itemCode2;
                ItemCode3 = itemCode3;
                ItemCode1Desc = itemCode1Desc;
                ItemCode2Desc = itemCode2Desc;
                ItemCode3Desc = itemCode3Desc;
                ItemText1 = itemText1;
                ItemText2 = itemText2;
                ItemText3 = itemText3;
                Metrics = metrics;
                ItemAction = itemAction;
                ItemRowNo = itemRowNo;
            }
            #endregion
        }

        #endregion

        #region Properties

        /// <summary>
        /// Read with ReadProperty and written with LoadProperty, so the command's own properties
        /// skip authorization checks. The factory sets this before the data portal runs the
        /// command.
        /// </summary>
        public static readonly PropertyInfo<PortfolioItemMetricsTempGetCommandType> CommandTypeProperty = RegisterProperty<PortfolioItemMetricsTempGetCommandType>(c => c.CommandType);
        public PortfolioItemMetricsTempGetCommandType CommandType
        {
            get { return ReadProperty(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value); }
        }
        #endregion

        #region Authorization Rules

        /// <summary>
        /// Returns true unconditionally, so the SecurityException in Execute is never thrown while
        /// the code stands as shown.
        /// </summary>
        public static bool CanExecuteCommand()
        {
            return true;
        }
        #endregion

        #region Parameters

        /// <summary>
        /// Input keys, set by the factory. They feed both SQL parameters and are copied straight
        /// into the result object.
        /// </summary>
        public static readonly PropertyInfo<Guid> PortfolioIdProperty = RegisterProperty<Guid>(c => c.PortfolioId);
        public Guid PortfolioId
        {
            get { return ReadProperty(PortfolioIdProperty); }
            set { LoadProperty(PortfolioIdProperty, value); }
        }

        public static readonly PropertyInfo<Guid> PortfolioItemIdProperty = RegisterProperty<Guid>(c => c.PortfolioItemId);
        public Guid PortfolioItemId
        {
            get { return ReadProperty(PortfolioItemIdProperty); }
            set { LoadProperty(PortfolioItemIdProperty, value); }
        }
        #endregion

        #region Results

        /// <summary>
        /// Stays unset when no row matches. When several rows match, each read replaces the
        /// previous object, so the last row returned wins.
        /// </summary>
        public static readonly PropertyInfo<ExecuteResultObject> ExecuteResultProperty = RegisterProperty<ExecuteResultObject>(c => c.ExecuteResult);
        public ExecuteResultObject ExecuteResult
        {
            get { return ReadProperty(ExecuteResultProperty); }
            set { LoadProperty(ExecuteResultProperty, value); }
        }
        #endregion

        #region Public

        /// <summary>
        /// Builds a command carrying both ids and runs it through DataPortal.Execute, which invokes
        /// DataPortal_Execute. It returns the command instance that holds ExecuteResult, so callers
        /// must read the returned object rather than one they built themselves.
        /// </summary>
        public static PortfolioItemMetricsTempGetCommand Execute(Guid portfolioId, Guid portfolioItemId)
        {
            if (!CanExecuteCommand()) throw new System.Security.SecurityException("Not authorized to execute command");
            return DataPortal.Execute(new PortfolioItemMetricsTempGetCommand
            {
                CommandType = PortfolioItemMetricsTempGetCommandType.Execute,
                PortfolioId = portfolioId,
                PortfolioItemId = portfolioItemId,
            });
        }
        #endregion

        #region Data Access
        protected override void DataPortal_Execute()
        {
            // Any CommandType other than Execute matches no case and leaves ExecuteResult
            // untouched.
            switch (CommandType)
            {
                case PortfolioItemMetricsTempGetCommandType.Execute:
                    Execute_Execute();
                    break;
            }
        }

        private void Execute_Execute()
        {
            StringBuilder sql = null;
            // Database handle from CPUtilities. The command and reader built from it are disposed
            // by the using blocks below, even if reading throws.
            SqlDatabase main = CPUtilities.CreateDatabase();

            #region Build SQL

            sql = new StringBuilder(512);
            sql.AppendLine("SELECT	pit.PortfolioId, ");
            sql.AppendLine("		pit.PortfolioItemId, ");
            sql.AppendLine("        pit.ProjectName, ");
            sql.AppendLine("		pit.PfItemType, ");
            sql.AppendLine("		pit.PfItemCode1, ");
            sql.AppendLine("		pit.PfItemCode2, ");
            sql.AppendLine("		pit.PfItemCode3, ");
            sql.AppendLine("		pit.PfItemDesc1, ");
            sql.AppendLine("		pit.PfItemDesc2, ");
            sql.AppendLine("		pit.PfItemDesc3, ");
            sql.AppendLine("		pit.PfItemText1, ");
            sql.AppendLine("		pit.PfItemText2, ");
            sql.AppendLine("		pit.PfItemText3, ");
            sql.AppendLine("		pit.Action AS ItemAction, ");
            sql.AppendLine("		pit.RowNo AS ItemRowNo ");
            // NOLOCK reads without taking shared locks, so the query can return rows that other
            // transactions have not yet committed.
            sql.AppendLine("FROM	PortfolioItemsTemp pit WITH (NOLOCK) ");
            // Both ids are bound as typed Guid parameters rather than spliced into the SQL text.
            sql.AppendLine("WHERE	pit.PortfolioId = @PortfolioId ");
            sql.AppendLine("		AND pit.PortfolioItemId = @PortfolioItemId ");

            #endregion

            using (var command = CPUtilities.GetSqlStringCommand(main, sql.ToString()))
            {
                main.AddInParameter(command, "@PortfolioId", System.Data.DbType.Guid, PortfolioId);
                main.AddInParameter(command, "@PortfolioItemId", System.Data.DbType.Guid, PortfolioItemId);
                // The raw reader is wrapped in CPSafeDataReader, whose getters read each column by
                // its name or alias, as selected above.
                using (var cpdr = new CPSafeDataReader(main.ExecuteReader(command)))
                {
                    while (cpdr.Read())
                    {
                        // PortfolioId and PortfolioItemId come from the command, not the reader;
                        // the WHERE clause makes them equal to the row's values. The metrics list
                        // is fetched through PortfolioItemMetricsNameValueList.GetList with the
                        // same two ids, once for each row read.
                        ExecuteResult = new ExecuteResultObject
                        (
                            PortfolioId,
                            PortfolioItemId,
                            cpdr.GetString("ProjectName"),
                            cpdr.GetNullableGuid("PfItemCode1"),
                            cpdr.GetNullableGuid("PfItemCode2"),
                            cpdr.GetNullableGuid("PfItemCode3"),
                            cpdr.GetString("PfItemDesc1"),
                            cpdr.GetString("PfItemDesc2"),
                            cpdr.GetString("PfItemDesc3"),
                            cpdr.GetString("PfItemText1"),
                            cpdr.GetString("PfItemText2"),
                            cpdr.GetString("PfItemText3"),
                            PortfolioItemMetricsNameValueList.GetList(PortfolioId, PortfolioItemId),
                            cpdr.GetString("ItemAction"),
                            cpdr.GetInt32("ItemRowNo")
                        );
                    }
                }
            }
        }
        #endregion
    }
}
