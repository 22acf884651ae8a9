/*
 * Holds the distributions of one invoice as a CSLA child list whose parent is an InvoiceEntity. It
 * is filled in one of three ways: from a reader the caller already opened, from a SELECT by
 * invoice id, or from one of two stored procedures returning default distributions, chosen by the
 * tax flag in CriteriaDefaultInvoiceDistribution. Every path turns each row into an item through
 * InvoiceDistributionEntity.GetItem, so each result set must carry the columns that item's Fetch
 * reads. NewItem adds blank items built from the parent invoice, and FindItem looks an item up by
 * id in memory.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Rules;
using Csla;
using Csla.Serialization;

using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Invoice
{
    [Serializable()]
    public class InvoiceDistributionEntityList : CPBusinessListBase<InvoiceDistributionEntityList, InvoiceDistributionEntity>
    {
        /// <summary>
        /// Casts Parent to InvoiceEntity, so it works only once the list is attached to an invoice.
        /// A parent of another type throws InvalidCastException, and with no parent the item's
        /// Child_Create fails when it reads the invoice id.
        /// </summary>
        public InvoiceDistributionEntity NewItem()
        {
            InvoiceDistributionEntity item = DataPortal.CreateChild<InvoiceDistributionEntity>(new SingleCriteria<InvoiceDistributionEntity, InvoiceEntity>((InvoiceEntity)this.Parent));
            // The new item joins the list, so it is saved with the list's other children.
            this.Add(item);
            return item;
        }

        /// <summary>
        /// Gets an empty <see cref="InvoiceDistributionEntityList">collection</see>.
        /// </summary>
        internal static InvoiceDistributionEntityList NewList()
        {
            // Built with the constructor rather than the data portal, so no fetch runs and the
            // list starts empty.
            return new InvoiceDistributionEntityList();
        }

        /// <summary>
        /// Loads a <see cref="InvoiceDistributionEntityList">collection</see> from the reader.
        /// </summary>
        internal static InvoiceDistributionEntityList GetList(CPSafeDataReader reader)
        {
            // Routes to the Child_Fetch overload that takes a reader; the caller owns the reader,
            // and every remaining row is read.
            return DataPortal.FetchChild<InvoiceDistributionEntityList>(reader);
        }

        /// <summary>
        /// Returns a <see cref="InvoiceDistributionEntityList">collection</see> containing all records for invoiceId.
        /// </summary>
        public static InvoiceDistributionEntityList GetList(System.Guid invoiceId)
        {
            // The data portal picks the overload by criteria type, so this SingleCriteria reaches
            // the SELECT overload below.
            return DataPortal.FetchChild<InvoiceDistributionEntityList>(new SingleCriteria<InvoiceDistributionEntityList, System.Guid>(invoiceId));
        }

        /// <summary>
        /// Returns a <see cref="InvoiceDistributionEntityList">collection</see> containing the Default distributions
        /// loaded for the invoice.
        /// </summary>
        public static InvoiceDistributionEntityList GetDefaultInvoiceDistribution(System.Guid invoiceId, bool taxDistribution)
        {
            // Routes to the Child_Fetch that takes CriteriaDefaultInvoiceDistribution, which picks
            // the stored procedure from taxDistribution.
            return DataPortal.FetchChild<InvoiceDistributionEntityList>(new CriteriaDefaultInvoiceDistribution(invoiceId, taxDistribution));
        }

        /// <summary>
        /// Additonal search method for select.
        /// </summary>
        /// <param name="invoiceDistributionId">The primary key to search with</param>
        /// <returns>A InvoiceDistributionEntity or Nothing</returns>
        public InvoiceDistributionEntity FindItem(System.Guid invoiceDistributionId)
        {
            // A linear scan of the items in memory that returns the first match, or null when none
            // matches; it never queries the database.
            foreach (InvoiceDistributionEntity item in this)
            {
                if (item.InvoiceDistributionId.Equals(invoiceDistributionId))
                {
                    return item;
                }
            }
            return null;
        }

        /// <summary>
        /// Need a default constructor
        /// </summary>
        public InvoiceDistributionEntityList()
        {
        }

        #region "CSLA DataPortal"

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // List change events are switched off while rows are added so bound controls are not
            // notified once per row, then switched back on.
            this.RaiseListChangedEvents = false;
            while (reader.Read())
            {
                this.Add(InvoiceDistributionEntity.GetItem(reader));
            }
            this.RaiseListChangedEvents = true;
        }

        protected void Child_Fetch(SingleCriteria<InvoiceDistributionEntityList, System.Guid> criteria)
        {
            SqlDatabase qdb = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();

            sb.Append("SELECT ID.Id, ");
            sb.Append("       ID.InvoiceId, ");
            sb.Append("       ID.GLAId, ");
            sb.Append("       ID.Currency, ");
            sb.Append("       ID.Amount DistAmount, "); // aliase as Amount also a db field of parent sp
            sb.Append("       ID.TaxDist, ");
            sb.Append("       GLA.Description ");
            sb.Append("FROM   InvoiceDistribution ID WITH (NOLOCK) ");
            // The inner join keeps only distributions whose GLAId matches a GLACodes row, and it
            // supplies the Description column that Fetch puts into the GLAId field.
            sb.Append("INNER JOIN GLACodes GLA WITH (NOLOCK) ON ID.GLAId = GLA.ID ");
            sb.Append("WHERE  ID.InvoiceId = @InvoiceId ");
            sb.Append("ORDER BY ID.TaxDist, GLA.Description ");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(qdb, sb.ToString()))
            {
                qdb.AddInParameter(command, "@InvoiceId", DbType.Guid, criteria.Value);

                // The reader is disposed when the loop ends, after each row has been loaded into
                // its item by GetItem.
                using (CPSafeDataReader reader = new CPSafeDataReader(qdb.ExecuteReader(command)))
                {
                    this.RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        this.Add(InvoiceDistributionEntity.GetItem(reader));
                    }
                    this.RaiseListChangedEvents = true;
                }
            }
        }

        protected void Child_Fetch(CriteriaDefaultInvoiceDistribution criteria)
        {
            SqlDatabase qdb = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();

            // true selects Invoice_loadDefTaxDist and false selects Invoice_loadDefDistribution;
            // both get only the invoice id as a parameter.
            if (criteria.bTaxDistribution)
            {
                sb.Append("Invoice_loadDefTaxDist");
            }
            else
            {
                sb.Append("Invoice_loadDefDistribution");
            }

            using (DbCommand command = CPUtilities.GetStoredProcCommand(qdb, sb.ToString()))
            {
                qdb.AddInParameter(command, "@InvoiceId", DbType.Guid, criteria.InvoiceId);

                using (CPSafeDataReader reader = new CPSafeDataReader(qdb.ExecuteReader(command)))
                {
                    this.RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        this.Add(InvoiceDistributionEntity.GetItem(reader));
                    }
                    this.RaiseListChangedEvents = true;
                }
            }
        }

        /// <summary>
        /// Supporting Criteria class, needs to be declared within the parent
        /// </summary>
        [Serializable]
        protected internal class CriteriaDefaultInvoiceDistribution : CPCriteriaBase<CriteriaDefaultInvoiceDistribution>
        {

            /// <summary>
            /// The criteria type itself tells the data portal which Child_Fetch to call. These two
            /// properties carry the invoice id and tax flag, read and written with ReadProperty and
            /// LoadProperty so no rules run.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> InvoiceIdProperty = RegisterProperty<System.Guid>(c => c.InvoiceId);
            internal System.Guid InvoiceId
            {
                get { return ReadProperty(InvoiceIdProperty); }
                set { LoadProperty(InvoiceIdProperty, value); }
            }

            public static readonly PropertyInfo<bool> bTaxDistributionProperty = RegisterProperty<bool>(c => c.bTaxDistribution);
            internal bool bTaxDistribution
            {
                get { return ReadProperty(bTaxDistributionProperty); }
                set { LoadProperty(bTaxDistributionProperty, value); }
            }

            /// <summary>
            /// Constructer
            /// </summary>
            /// <param name="invoiceId">The Invoice Id for this Invoice Distribution</param>
            /// <param name="taxDistribution">True if this is a Tax Distribution</param>
            internal CriteriaDefaultInvoiceDistribution(System.Guid invoiceId, bool taxDistribution)
            {
                this.InvoiceId = invoiceId;
                this.bTaxDistribution = taxDistribution;
            }
        }

        #endregion
    }
}
