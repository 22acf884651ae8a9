/*
 * Loads the non-deleted invoice formats, sorted by description, into a list keyed by format id.
 * Each value holds the id, description, format type and an ASPID string. GetInvoiceFormats calls
 * the CSLA data portal directly with no cache, so every call queries the database again. A
 * Result's values can be set only through its constructor.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Csla;
using System.Linq.Expressions;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.Logging;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class InvoiceFormatWithTypeNameValueList : CPNameValueListBase<Guid, InvoiceFormatWithTypeNameValueList.Result>
    {
        public static InvoiceFormatWithTypeNameValueList GetInvoiceFormats()
        {
            return Csla.DataPortal.Fetch<InvoiceFormatWithTypeNameValueList>();
        }

        /// <summary>
        /// The list is unlocked and its events muted only while rows are added, and then it is
        /// locked again.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            base.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder sbQuery = new StringBuilder();
            sbQuery.Append("SELECT InvoiceFormatId, Description, FormatType, ASPID FROM InvoiceFormats WITH (NOLOCK) WHERE Deleted=0 ORDER BY Description");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sbQuery.ToString()))
            {
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // The format id is both the key and the first Result field. FormatType is read
                    // as a byte and widens to the short that the constructor takes.
                    while (reader.Read())
                        base.Add(new NameValuePair(reader.GetGuid("InvoiceFormatId"),
                            new Result(reader.GetGuid("InvoiceFormatId"), reader.GetString("Description"), reader.GetByte("FormatType"), reader.GetString("ASPID"))));
                }
            }
            IsReadOnly = true;
            base.RaiseListChangedEvents = true;
        }
        #region Result Business Object

        /// <summary>
        /// A read-only row object with public getters and private setters.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Properties

            /// <summary>
            /// In CSLA, GetProperty applies read authorization, while the private setters use
            /// LoadProperty, which skips rules.
            /// </summary>
            public static readonly PropertyInfo<Guid> InvoiceFormatIdProperty = RegisterProperty<Guid>((Expression<Func<Result, object>>)(c => c.InvoiceFormatId));
            public Guid InvoiceFormatId
            {
                get
                {
                    return GetProperty(InvoiceFormatIdProperty);
                }

                private set
                {
                    LoadProperty(InvoiceFormatIdProperty, value);
                }
            }

            public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>((Expression<Func<Result, object>>)(c => c.Description));
            public string Description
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

            public static readonly PropertyInfo<short> FormatTypeProperty = RegisterProperty<short>((Expression<Func<Result, object>>)(c => c.FormatType));
            public short FormatType
            {
                get
                {
                    return GetProperty(FormatTypeProperty);
                }

                private set
                {
                    LoadProperty(FormatTypeProperty, value);
                }
            }

            public static readonly PropertyInfo<string> ASPIdProperty = RegisterProperty<string>((Expression<Func<Result, object>>)(c => c.ASPId));
            public string ASPId
            {
                get
                {
                    return GetProperty(ASPIdProperty);
                }

                private set
                {
                    LoadProperty(ASPIdProperty, value);
                }
            }

            #endregion

            #region Constructors

            public Result() : base() { }

            /// <summary>
            /// Chains to the parameterless constructor, then loads the four values through the
            /// private setters.
            /// </summary>
            public Result(Guid invoiceFormatId, string description, short formatType, string aspId) : this()
            {
                this.InvoiceFormatId = invoiceFormatId;
                this.Description = description;
                this.FormatType = formatType;
                this.ASPId = aspId;
            }

            #endregion
        }
        #endregion

    }
}
