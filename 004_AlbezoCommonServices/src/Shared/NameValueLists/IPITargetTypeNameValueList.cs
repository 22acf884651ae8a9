/*
 * Loads the non-deleted rows of the IPITargetType table into a read-only list keyed by
 * TargetTypeId. Each value is a Result carrying the id, name, description, operation and sort
 * order. GetList asks the CSLA data portal for a fetch, which runs DataPortal_Fetch on a new list.
 * That method opens the list for writing, runs one SQL query, adds one pair per row in SortOrder
 * order and then locks the list again.
 */
using System;
using System.Data.Common;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;


namespace Albezo.CommonServices.Shared.NameValueLists
{
	/// <summary>
	/// IPITargetType CPNameValueList
	/// </summary>
	[Serializable()]
    public class IPITargetTypeNameValueList : CPNameValueListBase<System.Guid, IPITargetTypeNameValueList.Result>
    {
        /// <summary>
        /// Builds a new list from the database on every call; nothing is cached here.
        /// </summary>
        public static IPITargetTypeNameValueList GetList()
        {
            return DataPortal.Fetch<IPITargetTypeNameValueList>();
        }

        protected void DataPortal_Fetch()
        {
            // Suppresses change notifications while rows are added one by one, so bound controls
            // are not refreshed for each Add; notifications are switched back on as the last step.
            RaiseListChangedEvents = false;
            // Add is rejected while the list is read-only, so it has to be opened before the loop.
            IsReadOnly = false;
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder commandText = new StringBuilder(512);
            commandText.AppendLine("SELECT      TargetTypeId, ");
            commandText.AppendLine("            Name,  ");
            commandText.AppendLine("            Description,  ");
            commandText.AppendLine("            Operation,  ");
            commandText.AppendLine("            SortOrder  ");
            commandText.AppendLine("FROM        IPITargetType WITH (NOLOCK) ");
            // Only rows with Deleted = 0 are listed, and ORDER BY SortOrder fixes the order in
            // which pairs are added, which is the order callers see.
            commandText.AppendLine("WHERE       Deleted = 0");
            commandText.AppendLine("ORDER BY    SortOrder");
            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
            {
                using (CPSafeDataReader dataReader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    while (dataReader.Read())
                    {
                        // TargetTypeId is read twice: once as the pair's key for lookups and once
                        // inside Result, so the value also carries its own id. The column names
                        // passed to the reader must match the names in the SELECT text.
                        Add(
                            new NameValuePair(
                                dataReader.GetGuid("TargetTypeId"),
                                new Result(
                                    dataReader.GetGuid("TargetTypeId"),
                                    dataReader.GetString("Name"),
                                    dataReader.GetString("Description"),
                                    dataReader.GetString("Operation"),
                                    dataReader.GetInt32("SortOrder"))));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Immutable value for one target type; each property is registered with CSLA, and the
        /// private setters use LoadProperty, so values can only come from the constructor.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {

            #region properties

            public static readonly PropertyInfo<Guid> TargetTypeIdProperty = RegisterProperty<Guid>(c => c.TargetTypeId);
            public Guid TargetTypeId
            {
                get
                {
                    return GetProperty(TargetTypeIdProperty);
                }
                private set
                {
                    LoadProperty(TargetTypeIdProperty, value);
                }
            }

            public static readonly PropertyInfo<String> NameProperty = RegisterProperty<String>(c => c.Name);
            public String Name
            {
                get
                {
                    return GetProperty(NameProperty);
                }
                private set
                {
                    LoadProperty(NameProperty, value);
                }
            }

            public static readonly PropertyInfo<String> DescriptionProperty = RegisterProperty<String>(c => c.Description);
            public String Description
            {
                get
                {
                    return GetProperty(DescriptionProperty);
                }
                private set
                {
                    LoadProperty(DescriptionProperty, value);
                }
            }

            public static readonly PropertyInfo<String> OperationProperty = RegisterProperty<String>(c => c.Operation);
            public String Operation
            {
                get
                {
                    return GetProperty(OperationProperty);
                }
                private set
                {
                    LoadProperty(OperationProperty, value);
                }
            }

            public static readonly PropertyInfo<Int32> SortOrderProperty = RegisterProperty<Int32>(c => c.SortOrder);
            public Int32 SortOrder
            {
                get
                {
                    return GetProperty(SortOrderProperty);
                }
                private set
                {
                    LoadProperty(SortOrderProperty, value);
                }
            }

            #endregion

            #region constructors
            public Result()
            {
                //constructor for deserialization
            }

            /// <summary>
            /// Parameters follow the SELECT column order; adding a column means changing the query,
            /// the reader calls and this signature together.
            /// </summary>
            public Result(
                Guid targetTypeIdField,
                String nameField,
                String descriptionField,
                String operationField,
                Int32 sortOrderField
                )
            {
                TargetTypeId = targetTypeIdField;
                Name = nameField;
                Description = descriptionField;
                Operation = operationField;
                SortOrder = sortOrderField;
            }



            #endregion
        }
    }
}
