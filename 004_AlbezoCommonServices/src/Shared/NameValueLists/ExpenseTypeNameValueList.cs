/*
 * Loads read-only lists of expense types from the ExpenseType table, keyed by ExpenseTypeId with a
 * Result object as each value; one query also joins ExpenseCategory. Each public static method
 * packs its arguments into its own nested criteria class and passes it to the CSLA
 * DataPortal.Fetch, which calls the DataPortal_Fetch overload whose parameter type matches that
 * criteria. Every fetch overload lifts the read-only lock and turns off change events, builds
 * parameterized SQL text, reads rows through CPSafeDataReader and adds one pair per row, then
 * locks the list and turns events back on. The overloads fill different subsets of Result, so
 * which fields carry data depends on which factory was called.
 */
namespace Albezo.CommonServices.Shared.NameValueLists
{
    using System;
    using System.Data;
    using System.Data.Common;
    using System.Diagnostics;
    using System.Text;

    using Csla;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;
    using System.Runtime.CompilerServices;

    /// <summary>
    ///     This list class is used to store Expense Types that can be associated with Expense Category
    /// </summary>
    [Serializable]
    public class ExpenseTypeNameValueList : CPNameValueListBase<Guid, ExpenseTypeNameValueList.Result>
    {
        /// <summary>
        /// Returns every non-deleted expense type in the category, ordered by description, with no
        /// row limit and only TypeId and TypeName set in each Result. Guid.Empty is sent as-is, so
        /// it matches only rows whose CategoryId is the empty Guid.
        /// </summary>
        public static ExpenseTypeNameValueList GetList(Guid expenseCategoryId)
        {
            return DataPortal.Fetch<ExpenseTypeNameValueList>(new CriteriaGetExpenseType(expenseCategoryId));
        }

        /// <summary>
        /// Returns up to maxRecords rows: the category's non-deleted types, plus the given type
        /// even when it is deleted, provided it belongs to that category. Each Result has only
        /// TypeId and TypeName.
        /// </summary>
        public static ExpenseTypeNameValueList GetExpenseTypesByExpenseTypeId(Guid expenseCategoryId, Guid expenseTypeId, int maxRecords)
        {
            return DataPortal.Fetch<ExpenseTypeNameValueList>(new CriteriaGetExpenseTypesByExpenseTypeId(expenseCategoryId, expenseTypeId, maxRecords));
        }
        /// <summary>
        /// When expenseTypeId is not Guid.Empty, fetches just that type, deleted or not, and
        /// ignores the category. Otherwise it fetches all non-deleted types of the category. Each
        /// Result carries only UnitCost and Quantity.
        /// </summary>
        public static ExpenseTypeNameValueList GetExpenseTypeDefaultValues(Guid expenseCategoryId, Guid expenseTypeId, int maxRecords)
        {
            return DataPortal.Fetch<ExpenseTypeNameValueList>(new CriteriaGetExpenseTypeDefaultValues(expenseCategoryId, expenseTypeId, maxRecords));
        }
        /// <summary>
        /// Searches expense types by description text. If expenseCategoryId is Guid.Empty it
        /// searches all categories, otherwise one category. It fills every Result field, and the
        /// list may hold one entry more than maxRecords.
        /// </summary>
        public static ExpenseTypeNameValueList GetExpenseTypeForExpense(Guid expenseCategoryId, string searchString, short maxRecords)
        {
            return DataPortal.Fetch<ExpenseTypeNameValueList>(new CriteriaGetExpenseTypeForExpense(expenseCategoryId, searchString, maxRecords));
        }
        /// <summary>
        /// Searches the non-deleted types of one category whose description contains searchString
        /// and returns at most maxRecords rows with TypeId and TypeName. Unlike
        /// GetExpenseTypeForExpense, the category filter is always applied and the limit is used as
        /// given.
        /// </summary>
        public static ExpenseTypeNameValueList GetExpenseTypeByExpenseCategoryId(Guid expenseCategoryId, string searchString, short maxRecords)
        {
            return DataPortal.Fetch<ExpenseTypeNameValueList>(new CriteriaGetExpenseTypeByExpenseCategoryId(expenseCategoryId, searchString, maxRecords));
        }
        /// <summary>
        /// Carries the arguments of GetExpenseTypeDefaultValues through the data portal. The
        /// runtime type of this object is what selects the matching DataPortal_Fetch overload.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetExpenseTypeDefaultValues : CPCriteriaBase<CriteriaGetExpenseTypeDefaultValues>
        {

            /// <summary>
            /// ExpenseCategoryId
            /// </summary>
            public static readonly PropertyInfo<Guid> ExpenseCategoryIdProperty = RegisterProperty<Guid>(c => c.ExpenseCategoryId);
            /// <summary>
            /// ReadProperty and LoadProperty go straight to the managed field store, without the
            /// authorization and rule checks that GetProperty and SetProperty apply.
            /// </summary>
            internal Guid ExpenseCategoryId
            {
                [DebuggerStepThrough]
                get { return ReadProperty(ExpenseCategoryIdProperty); }
                [DebuggerStepThrough]
                set { LoadProperty(ExpenseCategoryIdProperty, value); }
            }
            /// <summary>
            /// ExpenseTypeId
            /// </summary>
            public static readonly PropertyInfo<Guid> ExpenseTypeIdProperty = RegisterProperty<Guid>(c => c.ExpenseTypeId);
            /// <summary>
            /// Guid.Empty here switches the fetch from a single-type lookup to a query over the
            /// whole category.
            /// </summary>
            internal Guid ExpenseTypeId
            {
                [DebuggerStepThrough]
                get { return ReadProperty(ExpenseTypeIdProperty); }
                [DebuggerStepThrough]
                set { LoadProperty(ExpenseTypeIdProperty, value); }
            }

            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                [DebuggerStepThrough]
                get { return ReadProperty(MaxRecordsProperty); }
                [DebuggerStepThrough]
                set { LoadProperty(MaxRecordsProperty, value); }
            }
            /// <summary>
            /// The factory methods shown use only the value constructor below, never this
            /// parameterless one.
            /// </summary>
            internal CriteriaGetExpenseTypeDefaultValues()
            { }
            internal CriteriaGetExpenseTypeDefaultValues(Guid categoryId, Guid expenseTypeId, int maxRecords)
            {
                this.ExpenseCategoryId = categoryId;
                this.ExpenseTypeId = expenseTypeId;
                this.MaxRecords = maxRecords;
            }

        }

        /// <summary>
        /// Carries category, type and row limit for GetExpenseTypesByExpenseTypeId. Both Guids are
        /// always bound, because the second branch of the query's union needs the type id.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetExpenseTypesByExpenseTypeId : CPCriteriaBase<CriteriaGetExpenseTypesByExpenseTypeId>
        {

            /// <summary>
            /// ExpenseCategoryId
            /// </summary>
            public static readonly PropertyInfo<Guid> ExpenseCategoryIdProperty = RegisterProperty<Guid>(c => c.ExpenseCategoryId);
            internal Guid ExpenseCategoryId
            {
                [DebuggerStepThrough]
                get { return ReadProperty(ExpenseCategoryIdProperty); }
                [DebuggerStepThrough]
                set { LoadProperty(ExpenseCategoryIdProperty, value); }
            }
            /// <summary>
            /// ExpenseTypeId
            /// </summary>
            public static readonly PropertyInfo<Guid> ExpenseTypeIdProperty = RegisterProperty<Guid>(c => c.ExpenseTypeId);
            internal Guid ExpenseTypeId
            {
                [DebuggerStepThrough]
                get { return ReadProperty(ExpenseTypeIdProperty); }
                [DebuggerStepThrough]
                set { LoadProperty(ExpenseTypeIdProperty, value); }
            }

            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                [DebuggerStepThrough]
                get { return ReadProperty(MaxRecordsProperty); }
                [DebuggerStepThrough]
                set { LoadProperty(MaxRecordsProperty, value); }
            }
            internal CriteriaGetExpenseTypesByExpenseTypeId()
            { }
            internal CriteriaGetExpenseTypesByExpenseTypeId(Guid categoryId, Guid expenseTypeId, int maxRecords)
            {
                this.ExpenseCategoryId = categoryId;
                this.ExpenseTypeId = expenseTypeId;
                this.MaxRecords = maxRecords;
            }

        }

        /// <summary>
        /// Holds only the category id, the single input of GetList.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetExpenseType : CPCriteriaBase<CriteriaGetExpenseType>
        {
            public static readonly PropertyInfo<Guid> ExpenseCategoryIdProperty = RegisterProperty<Guid>(c => c.ExpenseCategoryId);
            internal Guid ExpenseCategoryId
            {
                [DebuggerStepThrough]
                get { return ReadProperty(ExpenseCategoryIdProperty); }
                [DebuggerStepThrough]
                set { LoadProperty(ExpenseCategoryIdProperty, value); }
            }

            internal CriteriaGetExpenseType()
            { }

            internal CriteriaGetExpenseType(Guid expenseCategoryId)
            {
                this.ExpenseCategoryId = expenseCategoryId;
            }
        }

        /// <summary>
        /// Carries the search inputs for GetExpenseTypeForExpense. searchString goes unchanged into
        /// a LIKE pattern, so any wildcard characters in it act as wildcards unless escaped with
        /// '|'.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetExpenseTypeForExpense : CPCriteriaBase<CriteriaGetExpenseTypeForExpense>
        {
            public static readonly PropertyInfo<Guid> ExpenseCategoryIdProperty = RegisterProperty<Guid>(c => c.ExpenseCategoryId);
            internal Guid ExpenseCategoryId
            {
                [DebuggerStepThrough]
                get { return ReadProperty(ExpenseCategoryIdProperty); }
                [DebuggerStepThrough]
                set { LoadProperty(ExpenseCategoryIdProperty, value); }
            }
            /// <summary>
            /// Holds the raw search text. Nothing between the factory and the SQL parameter escapes
            /// or trims it.
            /// </summary>
            public static readonly PropertyInfo<string> searchStringProperty = RegisterProperty<string>(c => c.searchString);
            internal string searchString
            {
                [DebuggerStepThrough]
                get { return ReadProperty(searchStringProperty); }
                [DebuggerStepThrough]
                set { LoadProperty(searchStringProperty, value); }
            }

            /// <summary>
            /// Held as a short. The fetch adds one in int arithmetic, so even 32767 becomes a TOP
            /// of 32768 without overflow.
            /// </summary>
            public static readonly PropertyInfo<short> maxRecordsProperty = RegisterProperty<short>(c => c.maxRecords);
            internal short maxRecords
            {
                [DebuggerStepThrough]
                get { return ReadProperty(maxRecordsProperty); }
                [DebuggerStepThrough]
                set { LoadProperty(maxRecordsProperty, value); }
            }

            internal CriteriaGetExpenseTypeForExpense()
            { }

            /// <summary>
            /// Stores the arguments without validation. For example, maxRecords -1 becomes TOP 0
            /// after the fetch adds one, which yields an empty list.
            /// </summary>
            internal CriteriaGetExpenseTypeForExpense(Guid expenseCategoryId, string searchString, short maxRecords)
            {
                this.ExpenseCategoryId = expenseCategoryId;
                this.searchString = searchString;
                this.maxRecords = maxRecords;
            }
        }

        /// <summary>
        /// Same three inputs as CriteriaGetExpenseTypeForExpense, but its fetch always filters on
        /// the category and applies no adjustment to the limit.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetExpenseTypeByExpenseCategoryId : CPCriteriaBase<CriteriaGetExpenseTypeByExpenseCategoryId>
        {
            internal static PropertyInfo<Guid> ExpenseCategoryIdProperty = RegisterProperty<Guid>(c => c.ExpenseCategoryId);
            internal Guid ExpenseCategoryId
            {
                [DebuggerStepThrough]
                get { return ReadProperty(ExpenseCategoryIdProperty); }
                [DebuggerStepThrough]
                set { LoadProperty(ExpenseCategoryIdProperty, value); }
            }
            internal static PropertyInfo<string> searchStringProperty = RegisterProperty<string>(c => c.searchString);
            internal string searchString
            {
                [DebuggerStepThrough]
                get { return ReadProperty(searchStringProperty); }
                [DebuggerStepThrough]
                set { LoadProperty(searchStringProperty, value); }
            }

            internal static PropertyInfo<short> maxRecordsProperty = RegisterProperty<short>(c => c.maxRecords);
            internal short maxRecords
            {
                [DebuggerStepThrough]
                get { return ReadProperty(maxRecordsProperty); }
                [DebuggerStepThrough]
                set { LoadProperty(maxRecordsProperty, value); }
            }

            internal CriteriaGetExpenseTypeByExpenseCategoryId()
            { }

            /// <summary>
            /// The limit is passed on unchanged, so maxRecords 0 yields an empty list.
            /// </summary>
            internal CriteriaGetExpenseTypeByExpenseCategoryId(Guid expenseCategoryId, string searchString, short maxRecords)
            {
                this.ExpenseCategoryId = expenseCategoryId;
                this.searchString = searchString;
                this.maxRecords = maxRecords;
            }
        }


        /// <summary>
        /// The value stored for each list entry. Each constructor sets a different subset of
        /// properties and the rest keep their defaults (Guid.Empty, null, 0, false), so a consumer
        /// must know which factory produced the list before reading a field.
        /// </summary>
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            /// <summary>
            /// Set only by the for-expense fetch, from ExpenseCategory.Id; every other fetch leaves
            /// it Guid.Empty.
            /// </summary>
            public static readonly PropertyInfo<Guid> CategoryIdProperty = RegisterProperty<Guid>(c => c.CategoryId);
            public Guid CategoryId
            {
                get
                {
                    // GetProperty applies CSLA read authorization, unlike the ReadProperty used in
                    // the criteria classes.
                    return GetProperty(CategoryIdProperty);
                }
                // The private setter uses LoadProperty, so values are set only by the constructors
                // below, and no business rules run.
                private set
                {
                    LoadProperty(CategoryIdProperty, value);
                }
            }

            /// <summary>
            /// Set only by the for-expense fetch, from ExpenseCategory.Name; other fetches leave it
            /// null.
            /// </summary>
            public static readonly PropertyInfo<string> CategoryNameProperty = RegisterProperty<string>(c => c.CategoryName);
            public string CategoryName
            {
                get
                {
                    return GetProperty(CategoryNameProperty);
                }
                private set
                {
                    LoadProperty(CategoryNameProperty, value);
                }
            }

            public static readonly PropertyInfo<Guid> TypeIdProperty = RegisterProperty<Guid>(c => c.TypeId);
            public Guid TypeId
            {
                get
                {
                    return GetProperty(TypeIdProperty);
                }
                private set
                {
                    LoadProperty(TypeIdProperty, value);
                }
            }

            /// <summary>
            /// Filled from ExpenseType.Description in every fetch that sets it.
            /// </summary>
            public static readonly PropertyInfo<string> TypeNameProperty = RegisterProperty<string>(c => c.TypeName);
            public string TypeName
            {
                get
                {
                    return GetProperty(TypeNameProperty);
                }
                private set
                {
                    LoadProperty(TypeNameProperty, value);
                }
            }

            /// <summary>
            /// Default quantity read from ExpenseType. Only the default-values and for-expense
            /// fetches fill it.
            /// </summary>
            public static readonly PropertyInfo<decimal> QuantityProperty = RegisterProperty<decimal>(c => c.Quantity);
            public decimal Quantity
            {
                get
                {
                    return GetProperty(QuantityProperty);
                }
                private set
                {
                    LoadProperty(QuantityProperty, value);
                }
            }

            public static readonly PropertyInfo<decimal> UnitCostProperty = RegisterProperty<decimal>(c => c.UnitCost);
            public decimal UnitCost
            {
                get
                {
                    return GetProperty(UnitCostProperty);
                }
                private set
                {
                    LoadProperty(UnitCostProperty, value);
                }
            }

            /// <summary>
            /// Currency Id for UnitCost
            /// </summary>
            public static readonly PropertyInfo<string> CurrencyCodeProperty = RegisterProperty<string>(c => c.CurrencyCode);
            public string CurrencyCode
            {
                get
                {
                    return GetProperty(CurrencyCodeProperty);
                }
                private set
                {
                    LoadProperty(CurrencyCodeProperty, value);
                }
            }

            /// <summary>
            /// FixedQuantity
            /// </summary>
            public static readonly PropertyInfo<bool> FixedQuantityProperty = RegisterProperty<bool>(c => c.FixedQuantity);
            public bool FixedQuantity
            {
                get
                {
                    return GetProperty(FixedQuantityProperty);
                }
                private set
                {
                    LoadProperty(FixedQuantityProperty, value);
                }
            }

            /// <summary>
            /// FixedUnitCost
            /// </summary>
            public static readonly PropertyInfo<bool> FixedUnitCostProperty = RegisterProperty<bool>(c => c.FixedUnitCost);
            public bool FixedUnitCost
            {
                get
                {
                    return GetProperty(FixedUnitCostProperty);
                }
                private set
                {
                    LoadProperty(FixedUnitCostProperty, value);
                }
            }

            /// <summary>
            /// EnableCurrency
            /// </summary>
            public static readonly PropertyInfo<bool> EnableCurrencyProperty = RegisterProperty<bool>(c => c.EnableCurrency);
            public bool EnableCurrency
            {
                get
                {
                    return GetProperty(EnableCurrencyProperty);
                }
                private set
                {
                    LoadProperty(EnableCurrencyProperty, value);
                }
            }

            /// <summary>
            /// Read from ExpenseType.AttachmentRequired. Like AttachmentThreshold and
            /// AttachThresholdCur, it is set only by the full constructor that the for-expense
            /// fetch uses.
            /// </summary>
            public static readonly PropertyInfo<bool> AttachmentRequiredProperty = RegisterProperty<bool>(p => p.AttachmentRequired);
            public bool AttachmentRequired
            {
                get { return GetProperty(AttachmentRequiredProperty); }
                private set { LoadProperty(AttachmentRequiredProperty, value); }
            }

            public static readonly PropertyInfo<decimal> AttachmentThresholdProperty = RegisterProperty<decimal>(p => p.AttachmentThreshold);
            public decimal AttachmentThreshold
            {
                get { return GetProperty(AttachmentThresholdProperty); }
                private set { LoadProperty(AttachmentThresholdProperty, value); }
            }

            /// <summary>
            /// Read from the AttachThresholdCurrency column. Unlike the default currency code, the
            /// query does not wrap this column in IsNull.
            /// </summary>
            public static readonly PropertyInfo<string> AttachThresholdCurProperty = RegisterProperty<string>(p => p.AttachThresholdCur);
            public string AttachThresholdCur
            {
                get { return GetProperty(AttachThresholdCurProperty); }
                private set { LoadProperty(AttachThresholdCurProperty, value); }
            }

            /// <summary>
            /// Leaves every property at its default value.
            /// </summary>
            public Result()
            { }
            /// <summary>
            /// Used by the three fetches that list only id and description.
            /// </summary>
            public Result(Guid TypeId, string TypeName)
            {
                this.TypeId = TypeId;
                this.TypeName = TypeName;
            }
            /// <summary>
            /// UnitCost comes first and Quantity second, matching the default-values fetch, which
            /// reads UnitCost before Quantity.
            /// </summary>
            public Result(decimal UnitCost, decimal Quantity)
            {
                this.Quantity = Quantity;
                this.UnitCost = UnitCost;
            }

            /// <summary>
            /// Fills all thirteen properties, in the column order of the for-expense query.
            /// </summary>
            public Result(Guid CategoryId, string CategoryName , Guid TypeId, string TypeName, decimal Quantity, decimal UnitCost, string CurrencyCode, bool FixedQuantity, bool FixedUnitCost, bool EnableCurrency, bool AttachmentRequired, decimal AttachmentThreshold, string AttachThresholdCur)

            {
                this.CategoryId = CategoryId;
                this.CategoryName = CategoryName;
                this.TypeId = TypeId;
                this.TypeName = TypeName;
                this.Quantity = Quantity;
                this.UnitCost = UnitCost;
                this.CurrencyCode = CurrencyCode;
                this.FixedQuantity = FixedQuantity;
                this.FixedUnitCost = FixedUnitCost;
                this.EnableCurrency = EnableCurrency;
                this.AttachmentRequired = AttachmentRequired;
                this.AttachmentThreshold = AttachmentThreshold;
                this.AttachThresholdCur = AttachThresholdCur;
            }
        }

        protected void DataPortal_Fetch(CriteriaGetExpenseTypeDefaultValues criteria)
        {
            // Change events are suppressed and the read-only lock is lifted because Add is refused
            // while the list is read-only.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder queryString = new StringBuilder();

            // With a specific type id, the one row for that type comes back even if its Deleted
            // flag is 1, because this branch has no Deleted filter.
            if (!criteria.ExpenseTypeId.Equals(Guid.Empty))
            {
                queryString.Append("Select ExpenseTypeId, UnitCost, Quantity ");
                queryString.Append(" From ExpenseType where ");
                queryString.Append(" ExpenseTypeId=@ExpenseTypeId order by Description");
            }
            else
            {
                queryString.Append("Select ExpenseTypeId, UnitCost, Quantity ");
                queryString.Append(" From ExpenseType where ");
                queryString.Append("Deleted=0 and CategoryId = @CategoryId order by Description");
            }
            // Values reach the query only through the named parameters added below; the text
            // itself holds placeholders only.
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(database, queryString.ToString()))
            {
                if (!criteria.ExpenseTypeId.Equals(Guid.Empty))
                {
                    database.AddInParameter(cmd, "@ExpenseTypeId", DbType.Guid, criteria.ExpenseTypeId);
                }
                else
                {
                    database.AddInParameter(cmd, "@CategoryId", DbType.Guid, criteria.ExpenseCategoryId);
                }
                // The using blocks dispose the reader wrapper and the command before the list is
                // locked again.
                using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // The key is the ExpenseTypeId, and the value holds only the default
                        // amounts; TypeId and TypeName inside Result stay unset.
                        this.Add(new NameValuePair(dr.GetGuid("ExpenseTypeId"), new  Result (dr.GetDecimal("UnitCost"), dr.GetDecimal("Quantity"))));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Unions the category's live types with the requested type when that type is deleted, then
        /// applies TOP and ORDER BY to the combined set.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetExpenseTypesByExpenseTypeId criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder queryString = new StringBuilder();

            // Example: with MaxRecords 5, a category of 6 live types and a deleted requested type,
            // the union has 7 rows. Only the 5 with the lowest descriptions come back, so the
            // requested type appears only if it sorts among them.
            queryString.Append("SELECT TOP (@MaxRecords) ExpenseTypeId, Description FROM ");
            queryString.Append("(SELECT ExpenseTypeId, Description ");
            // WITH (NOLOCK) reads without shared locks, so rows that other transactions are still
            // changing may be read before they are committed.
            queryString.Append("FROM ExpenseType WITH (NOLOCK) ");
            queryString.Append("WHERE Deleted=0 AND CategoryId = @CategoryId ");
            // UNION drops duplicate rows. The second branch matches only deleted rows, so it
            // cannot repeat a row from the first branch.
            queryString.Append(" UNION ");
            queryString.Append(" SELECT ExpenseTypeId, Description ");
            queryString.Append("FROM ExpenseType WITH (NOLOCK) ");
            queryString.Append("WHERE Deleted= CAST(1 AS BIT) AND CategoryId=@CategoryId and ExpenseTypeId=@ExpenseTypeId ");
            queryString.Append(") AS T ");
            queryString.Append(" ORDER BY Description");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(database, queryString.ToString()))
            {
                database.AddInParameter(cmd, "@CategoryId", DbType.Guid, criteria.ExpenseCategoryId);
                database.AddInParameter(cmd, "@ExpenseTypeId", DbType.Guid, criteria.ExpenseTypeId);
                database.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // The same ExpenseTypeId serves as the list key and as Result.TypeId.
                        this.Add(new NameValuePair(dr.GetGuid("ExpenseTypeId"), new Result(dr.GetGuid("ExpenseTypeId"), dr.GetString("Description"))));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;

        }

        /// <summary>
        /// Unlimited list of a category's non-deleted types, with no TOP clause and no search
        /// filter.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetExpenseType criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder queryString = new StringBuilder();

            queryString.Append("SELECT ExpenseTypeId, ");
            queryString.Append("       Description  ");
            queryString.Append("FROM   ExpenseType WITH (NOLOCK) ");
            queryString.Append("WHERE Deleted = CAST(0 AS BIT) AND CategoryId = @CategoryId ");
            queryString.Append("ORDER BY Description");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(database, queryString.ToString()))
            {
                database.AddInParameter(cmd, "@CategoryId", DbType.Guid, criteria.ExpenseCategoryId);
                using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("ExpenseTypeId"), new Result(dr.GetGuid("ExpenseTypeId"), dr.GetString("Description"))));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// The only fetch that joins ExpenseCategory and fills the whole Result; both the category
        /// and the type must be non-deleted.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetExpenseTypeForExpense criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder queryString = new StringBuilder();

            queryString.Append("SELECT top (@MaxRecords) ExpCate.Id, ExpCate.Name, ExpType.ExpenseTypeId, ExpType.Description ExpTypeName, ExpType.Quantity, ExpType.UnitCost, ");
            // IsNull turns a missing default currency into an empty string before the value
            // reaches the reader.
            queryString.Append("IsNull(ExpType.DefaultCurrencyCode,'') CurrencyCode, ");
            queryString.Append("ExpType.FixedQuantity, ExpType.FixedUnitCost, ExpType.EnableCurrency, ExpType.AttachmentRequired, ExpType.AttachmentThreshold, ExpType.AttachThresholdCurrency ");
            queryString.Append("FROM \tExpenseCategory ExpCate  WITH (NOLOCK)  INNER JOIN ExpenseType ExpType  WITH (NOLOCK)  ON ExpType.CategoryId = ExpCate.Id ");
            queryString.Append("WHERE \tExpCate.Deleted = 0 ");
            // With Guid.Empty the category condition is left out entirely, so matches come from
            // every non-deleted category.
            if (criteria.ExpenseCategoryId != Guid.Empty)
            {
                queryString.Append("AND ExpType.CategoryId = @CategoryId ");
            }
            queryString.Append("AND ExpType.Deleted = 0 ");
            // The search text is wrapped in % on both sides in SQL, so it matches anywhere in the
            // description. '|' is the escape character: '50|%' matches the literal text 50%, and
            // an empty string matches every description.
            queryString.Append("AND ExpType.Description LIKE '%' + @SearchString + '%' ESCAPE '|'");
            // Sorting by description and then by category name orders types that share a name by
            // their category.
            queryString.Append("ORDER BY ExpType.Description, ExpCate.Name ");
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(database, queryString.ToString()))
            {
                // This test must agree with the one that added the category condition above, or
                // the query names a parameter that was never bound.
                if (criteria.ExpenseCategoryId != Guid.Empty)
                {
                    database.AddInParameter(cmd, "@CategoryId", DbType.Guid, criteria.ExpenseCategoryId);
                }
                database.AddInParameter(cmd, "@SearchString", DbType.String, criteria.searchString);
                // One row beyond the requested limit is fetched. For example, maxRecords 20 gives
                // TOP 21, and a list of 21 entries shows that more matches exist than the 20 asked
                // for.
                database.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.maxRecords + 1);
                using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // The reader uses the query's aliases: ExpTypeName and CurrencyCode are
                        // aliases given in the SELECT, while Id and Name come from the category
                        // table.
                        this.Add(new NameValuePair(
                                       dr.GetGuid("ExpenseTypeId"),
                                       new Result(
                                         dr.GetGuid("Id"),
                                         dr.GetString("Name"),
                                         dr.GetGuid("ExpenseTypeId"),
                                         dr.GetString("ExpTypeName"),
                                         dr.GetDecimal("Quantity"),
                                         dr.GetDecimal("UnitCost"),
                                         dr.GetString("CurrencyCode"),
                                         dr.GetBoolean("FixedQuantity"),
                                         dr.GetBoolean("FixedUnitCost"),
                                         dr.GetBoolean("EnableCurrency"),
                                         dr.GetBoolean("AttachmentRequired"),
                                         dr.GetDecimal("AttachmentThreshold"),
                                         dr.GetString("AttachThresholdCurrency"))));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// TOP is applied in an outer query over a derived table, so it takes the first maxRecords
        /// matches by description.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetExpenseTypeByExpenseCategoryId criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder queryString = new StringBuilder();

            // SELECT * returns the two inner columns, ExpenseTypeId and Description, which the
            // reader then reads by name.
            queryString.Append(" SELECT\tTOP (@MaxRecords) * ");
            queryString.Append(" FROM\t( ");
            queryString.Append(" \t\t\tSELECT\tExpenseTypeId ");
            queryString.Append(" \t\t\t\t\t, [Description]  ");
            queryString.Append(" \t\t\tFROM\tExpenseType WITH (NOLOCK) ");
            // Deleted = 0x0 selects non-deleted rows, as Deleted = 0 does in the other queries.
            queryString.Append(" \t\t\tWHERE\tDeleted = 0x0 ");
            queryString.Append("                    AND CategoryId = @CategoryId ");
            queryString.Append("                    AND [Description] LIKE '%' + @SearchString + '%' ESCAPE '|' ");
            queryString.Append(" ) a");
            queryString.Append(" ORDER BY [Description]");
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(database, queryString.ToString()))
            {
                // The parameters are added in a different order from their use in the text; they
                // bind by name, so the order has no effect.
                database.AddInParameter(cmd, "@CategoryId", DbType.Guid, criteria.ExpenseCategoryId);
                database.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.maxRecords);
                database.AddInParameter(cmd, "@SearchString", DbType.String, criteria.searchString);
                using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("ExpenseTypeId"), new Result(dr.GetGuid("ExpenseTypeId"), dr.GetString("Description"))));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
    }
}
