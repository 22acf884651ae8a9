/*
 * Builds and saves email queue records for guest access messages, one record per call. Each static
 * entry point wraps its arguments in a criteria object and hands it to the CSLA data portal. The
 * portal picks the DataPortal_Create overload whose parameter type matches that criteria class,
 * and that overload fills the queue fields before the caller saves the item. The overloads look up
 * addresses, names, the guest URL, the logon and the password with single-value SQL queries, and
 * each query opens its own connection. The recipient and the pipe-delimited body parameters differ
 * per message kind, while CC, BCC, subject parameters and from address are always loaded as null.
 */
namespace Albezo.BusinessServices.Email
{
    using System;
    using System.Data;
    using System.Data.SqlClient;
    using Csla;
    using Albezo.CommonServices.BO;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;


    /// <summary>
    /// Adds no fields of its own. It reuses the queue properties of EmailQueueEntity and only
    /// supplies the three ways of filling them.
    /// </summary>
    [Serializable]
    public class GuestAccessEmailQueueEntity : EmailQueueEntity
    {
        /// <summary>
        /// Creates the item through the data portal and saves it right away, so the record is
        /// queued before the caller gets back the item's EMailId.
        /// </summary>
        internal static Guid SendSpecificMail(Guid toId, Guid fromId, string toType, string fromType, Guid messageId)
        {
            GuestAccessEmailQueueEntity item = DataPortal.Create<GuestAccessEmailQueueEntity>(new CriteriaSendSpecificMail(toId, fromId, toType, fromType, messageId));

            item.Save();

            return item.EMailId;
        }

        /// <summary>
        /// Follows the same create-then-save sequence as SendSpecificMail. Here the criteria type
        /// selects the overload that puts the sender name, guest URL and recipient logon details
        /// into the body parameters, and nothing is returned.
        /// </summary>
        internal static void NewGuestAccessEmail(Guid toId, Guid fromId, string toType, string fromType, Guid messageId)
        {
            GuestAccessEmailQueueEntity item = DataPortal.Create<GuestAccessEmailQueueEntity>(new CriteriaNewGuestAccessEmail(toId, fromId, toType, fromType, messageId));

            item.Save();
        }

        /// <summary>
        /// Queues the expiry notice. The criteria type routes to the overload whose only body
        /// parameter is the sender's email address.
        /// </summary>
        internal static void ExpiredGuestAccessEmail(Guid toId, Guid fromId, string toType, string fromType, Guid messageId)
        {
            GuestAccessEmailQueueEntity item = DataPortal.Create<GuestAccessEmailQueueEntity>(new CriteriaExpiredGuestAccessEmail(toId, fromId, toType, fromType, messageId));

            item.Save();
        }

        /// <summary>
        /// Reached only through DataPortal.Create with this criteria type. Properties are set with
        /// LoadProperty, which does not run rules per property, so the rules are checked once after
        /// every field is in place.
        /// </summary>
        protected void DataPortal_Create(CriteriaSendSpecificMail criteria)
        {
            InitializeReferenceTypeProperties();
            InitializeLists();

            string emailTo;

            // Guid.ToString() yields lowercase hex in the hyphenated form, so it is upper-cased
            // before being compared with the two fixed ids. For either of them the message goes
            // back to the From party instead of the To party.
            if (criteria.MessageId.ToString().ToUpper() == "686F5444-E2E0-11D2-882D-006097B596A6" || criteria.MessageId.ToString().ToUpper() == "686F5445-E2E0-11D2-882D-006097B596A6")
            {
                emailTo = RecipientEmail(criteria.FromType, criteria.FromId);
            }
            else
            {
                emailTo = RecipientEmail(criteria.ToType, criteria.ToId);
            }

            // Each queue record gets a fresh id, while the message id is kept as given, so several
            // records may share it.
            LoadProperty(m_emailQueueIdProperty, Guid.NewGuid());
            LoadProperty(m_eMailIdProperty, criteria.MessageId);
            LoadProperty(m_toEmailProperty, emailTo);
            LoadProperty(m_ccEmailProperty, (string)null);
            LoadProperty(m_bcEmailProperty, (string)null);
            LoadProperty(m_subjectParametersProperty, (string)null);
            // Four fields are joined by pipes in a fixed order: from id, to id, from type, to
            // type. For example, a resource sending to a contact gives "<fromId>|<toId>|R|C".
            LoadProperty(m_bodyParametersProperty, string.Format("{0}|{1}|{2}|{3}", criteria.FromId.ToString(), criteria.ToId.ToString(), criteria.FromType, criteria.ToType));
            LoadProperty(m_fromEmailProperty, (string)null);

            // Runs the business rules against the loaded values after all properties are set.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Chooses the recipient the same way as the SendSpecificMail overload, then gathers the
        /// remaining body values with four more queries before loading any property.
        /// </summary>
        protected void DataPortal_Create(CriteriaNewGuestAccessEmail criteria)
        {
            InitializeReferenceTypeProperties();
            InitializeLists();

            string emailTo;

            if (criteria.MessageId.ToString().ToUpper() == "686F5444-E2E0-11D2-882D-006097B596A6" || criteria.MessageId.ToString().ToUpper() == "686F5445-E2E0-11D2-882D-006097B596A6")
            {
                emailTo = RecipientEmail(criteria.FromType, criteria.FromId);
            }
            else
            {
                emailTo = RecipientEmail(criteria.ToType, criteria.ToId);
            }

            // The name is looked up by the From side's type and id, so FromType decides whether
            // the Resources or the Contact table is read.
            string personName = GetName(criteria.FromType, criteria.FromId);
            string url = GetURL();
            // Logon and password are read from the Contact table by ToId alone, whatever ToType
            // holds.
            string logonId = GetLogon(criteria.ToId);
            string password = GetPassword(criteria.ToId);

            LoadProperty(m_emailQueueIdProperty, Guid.NewGuid());
            LoadProperty(m_eMailIdProperty, criteria.MessageId);
            LoadProperty(m_toEmailProperty, emailTo);
            LoadProperty(m_ccEmailProperty, (string)null);
            LoadProperty(m_bcEmailProperty, (string)null);
            LoadProperty(m_subjectParametersProperty, (string)null);
            // Five pipe-separated slots hold the name, URL, logon, password, and the name again.
            // The sender name fills both the first and the fifth slot.
            LoadProperty(m_bodyParametersProperty, string.Format("{0}|{1}|{2}|{3}|{4}", personName, url, logonId, password, personName));
            LoadProperty(m_fromEmailProperty, (string)null);

            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Unlike the other two overloads, the recipient here always comes from the To side. The
        /// From side's address is looked up only to go into the body.
        /// </summary>
        protected void DataPortal_Create(CriteriaExpiredGuestAccessEmail criteria)
        {
            InitializeReferenceTypeProperties();
            InitializeLists();

            string emailTo = RecipientEmail(criteria.ToType, criteria.ToId);
            string emailFrom = RecipientEmail(criteria.FromType, criteria.FromId);

            LoadProperty(m_emailQueueIdProperty, Guid.NewGuid());
            LoadProperty(m_eMailIdProperty, criteria.MessageId);
            LoadProperty(m_toEmailProperty, emailTo);
            LoadProperty(m_ccEmailProperty, (string)null);
            LoadProperty(m_bcEmailProperty, (string)null);
            LoadProperty(m_subjectParametersProperty, (string)null);
            // The body parameters hold a single value, the From party's email address, with no
            // pipe separators.
            LoadProperty(m_bodyParametersProperty, string.Format("{0}", emailFrom));
            LoadProperty(m_fromEmailProperty, (string)null);

            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Maps the type code to a table: "R" reads ResourceAddress.EmailAddress by ResourceId, and
        /// "C" reads Contact.Email1 by ContactId, both compared without regard to case. A null
        /// userType throws on the Equals call.
        /// </summary>
        private string RecipientEmail(string userType, Guid userId)
        {
            string sqlQuery = string.Empty;
            string result;
            SqlDatabase db = CPUtilities.CreateDatabase();

            if (userType.Equals("R", StringComparison.InvariantCultureIgnoreCase))
            {
                sqlQuery = "SELECT EmailAddress FROM ResourceAddress  WITH (NOLOCK) WHERE ResourceId = @Id";
            }
            else if (userType.Equals("C", StringComparison.InvariantCultureIgnoreCase))
            {
                sqlQuery = "SELECT Email1 FROM Contact  WITH (NOLOCK) WHERE ContactId = @Id";
            }

            // Each call opens and closes its own connection. The using blocks dispose the command
            // and the connection even if the query throws.
            using (SqlConnection conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();

                using (var cmd = CPUtilities.GetSqlStringCommand(db, sqlQuery.ToString()))
                {
                    cmd.Connection = conn;
                    db.AddInParameter(cmd, "@Id", DbType.Guid, userId);
                    // ExecuteScalar returns the first column of the first row. When no row matches
                    // it returns null, and the method then returns null.
                    result = (string)cmd.ExecuteScalar();
                }

                conn.Close();
            }

            return (result);
        }

        /// <summary>
        /// Uses the same type-to-table mapping as RecipientEmail, but reads the Name column from
        /// Resources or Contact.
        /// </summary>
        private string GetName(string userType, Guid userId)
        {
            string sqlQuery = string.Empty;
            string result;
            SqlDatabase db = CPUtilities.CreateDatabase();

            if (userType.Equals("R", StringComparison.InvariantCultureIgnoreCase))
            {
                sqlQuery = "SELECT Name FROM Resources  WITH (NOLOCK) WHERE ResourceId = @Id";
            }
            else if (userType.Equals("C", StringComparison.InvariantCultureIgnoreCase))
            {
                sqlQuery = "SELECT Name FROM Contact  WITH (NOLOCK) WHERE ContactId = @Id";
            }

            using (SqlConnection conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();

                using (var cmd = CPUtilities.GetSqlStringCommand(db, sqlQuery.ToString()))
                {
                    cmd.Connection = conn;
                    db.AddInParameter(cmd, "@Id", DbType.Guid, userId);
                    result = (string)cmd.ExecuteScalar();
                }

                conn.Close();
            }

            return (result);
        }

        /// <summary>
        /// Reads the guest URL setting that fills the second body slot of the new guest access
        /// message.
        /// </summary>
        private string GetURL()
        {

            SqlDatabase db = CPUtilities.CreateDatabase();
            // There is no WHERE clause, so the value comes from whatever row ServerSettings
            // returns first.
            string sqlQuery = "SELECT EmailMergeGuestURL FROM ServerSettings  WITH (NOLOCK)";

            string result;
            using (SqlConnection conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();

                using (var cmd = CPUtilities.GetSqlStringCommand(db, sqlQuery.ToString()))
                {
                    cmd.Connection = conn;
                    result = (string)cmd.ExecuteScalar();
                }

                conn.Close();
            }

            return (result);
        }

        /// <summary>
        /// The logon is the contact's Email1 value, the same column RecipientEmail reads for type
        /// "C".
        /// </summary>
        private string GetLogon(Guid contactId)
        {

            SqlDatabase db = CPUtilities.CreateDatabase();
            string sqlQuery = "SELECT Email1 FROM Contact  WITH (NOLOCK) WHERE ContactId = @ContactId";

            string result;
            using (SqlConnection conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();

                using (var cmd = CPUtilities.GetSqlStringCommand(db, sqlQuery.ToString()))
                {
                    cmd.Connection = conn;
                    db.AddInParameter(cmd, "@ContactId", DbType.Guid, contactId);
                    result = (string)cmd.ExecuteScalar();
                }

                conn.Close();
            }

            return (result);
        }

        /// <summary>
        /// Returns the contact's stored WebPassword in decrypted form so it can be placed in the
        /// body parameters.
        /// </summary>
        private string GetPassword(Guid contactId)
        {

            SqlDatabase db = CPUtilities.CreateDatabase();
            string sqlQuery = "SELECT WebPassword FROM Contact  WITH (NOLOCK) WHERE ContactId = @ContactId";

            string result;
            using (SqlConnection conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();

                using (var cmd = CPUtilities.GetSqlStringCommand(db, sqlQuery.ToString()))
                {
                    cmd.Connection = conn;
                    db.AddInParameter(cmd, "@ContactId", DbType.Guid, contactId);
                    // The scalar here is the stored value as kept in the table, and it is replaced
                    // by its decrypted text before the method returns.
                    result = (string)cmd.ExecuteScalar();

                    // The key is generated from a salt built from the contact id, so the result
                    // depends on that id, and GenerateKey has to run before Decrypt.
                    Albezo.CommonServices.Crypto c = new Albezo.CommonServices.Crypto();
                    string salt = Albezo.CommonServices.Utility.FormatGuid(contactId, false);
                    c.GenerateKey(salt);

                    // Decrypt the password to send in the e-mail
                    result = c.Decrypt(result);
                }

                conn.Close();
            }

            return (result);
        }

        #region Criteria

        /// <summary>
        /// Carries the five arguments of SendSpecificMail to the data portal, and its type, not its
        /// content, selects the matching DataPortal_Create overload. Values are held as registered
        /// CSLA properties, so they travel with the serialized criteria.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaSendSpecificMail : CPCriteriaBase<CriteriaSendSpecificMail>
        {
            internal Guid ToId
            {
                get { return ReadProperty(ToIdProperty); }
                set { LoadProperty(ToIdProperty, value); }
            }

            internal Guid FromId
            {
                get { return ReadProperty(FromIdProperty); }
                set { LoadProperty(FromIdProperty, value); }
            }

            internal string ToType
            {
                get { return ReadProperty(ToTypeProperty); }
                set { LoadProperty(ToTypeProperty, value); }
            }

            internal string FromType
            {
                get { return ReadProperty(FromTypeProperty); }
                set { LoadProperty(FromTypeProperty, value); }
            }

            internal Guid MessageId
            {
                get { return ReadProperty(MessageIdProperty); }
                set { LoadProperty(MessageIdProperty, value); }
            }

            internal CriteriaSendSpecificMail()
            {

            }

            /// <summary>
            /// Assigns through the property setters, which store each value with LoadProperty.
            /// </summary>
            internal CriteriaSendSpecificMail(Guid toId, Guid fromId, string toType, string fromType, Guid messageId)
            {
                ToId = toId;
                FromId = fromId;
                ToType = toType;
                FromType = fromType;
                MessageId = messageId;
            }

            /// <summary>
            /// These registrations tie each property to its backing slot by the property named in
            /// the lambda. ReadProperty and LoadProperty in the accessors depend on them.
            /// </summary>
            public static readonly PropertyInfo<Guid> ToIdProperty = RegisterProperty<Guid>(c => c.ToId);
            public static readonly PropertyInfo<Guid> FromIdProperty = RegisterProperty<Guid>(c => c.FromId);
            public static readonly PropertyInfo<string> ToTypeProperty = RegisterProperty<string>(c => c.ToType);
            public static readonly PropertyInfo<string> FromTypeProperty = RegisterProperty<string>(c => c.FromType);
            public static readonly PropertyInfo<Guid> MessageIdProperty = RegisterProperty<Guid>(c => c.MessageId);
        }

        /// <summary>
        /// Holds the same five values as CriteriaSendSpecificMail. Being a separate type makes the
        /// data portal route to the overload that builds the guest-access body with name, URL,
        /// logon and password.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaNewGuestAccessEmail : CPCriteriaBase<CriteriaNewGuestAccessEmail>
        {
            internal Guid ToId
            {
                get { return ReadProperty(ToIdProperty); }
                set { LoadProperty(ToIdProperty, value); }
            }

            internal Guid FromId
            {
                get { return ReadProperty(FromIdProperty); }
                set { LoadProperty(FromIdProperty, value); }
            }

            internal string ToType
            {
                get { return ReadProperty(ToTypeProperty); }
                set { LoadProperty(ToTypeProperty, value); }
            }

            internal string FromType
            {
                get { return ReadProperty(FromTypeProperty); }
                set { LoadProperty(FromTypeProperty, value); }
            }

            internal Guid MessageId
            {
                get { return ReadProperty(MessageIdProperty); }
                set { LoadProperty(MessageIdProperty, value); }
            }

            internal CriteriaNewGuestAccessEmail()
            {

            }

            internal CriteriaNewGuestAccessEmail(Guid toId, Guid fromId, string toType, string fromType, Guid messageId)
            {
                ToId = toId;
                FromId = fromId;
                ToType = toType;
                FromType = fromType;
                MessageId = messageId;
            }

            public static readonly PropertyInfo<Guid> ToIdProperty = RegisterProperty<Guid>(c => c.ToId);
            public static readonly PropertyInfo<Guid> FromIdProperty = RegisterProperty<Guid>(c => c.FromId);
            public static readonly PropertyInfo<string> ToTypeProperty = RegisterProperty<string>(c => c.ToType);
            public static readonly PropertyInfo<string> FromTypeProperty = RegisterProperty<string>(c => c.FromType);
            public static readonly PropertyInfo<Guid> MessageIdProperty = RegisterProperty<Guid>(c => c.MessageId);
        }

        /// <summary>
        /// Holds the same five values again, and only its type differs. It routes creation to the
        /// expiry overload, which stores MessageId and uses the type and id pairs only for the two
        /// address lookups.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaExpiredGuestAccessEmail : CPCriteriaBase<CriteriaExpiredGuestAccessEmail>
        {
            internal Guid ToId
            {
                get { return ReadProperty(ToIdProperty); }
                set { LoadProperty(ToIdProperty, value); }
            }

            internal Guid FromId
            {
                get { return ReadProperty(FromIdProperty); }
                set { LoadProperty(FromIdProperty, value); }
            }

            internal string ToType
            {
                get { return ReadProperty(ToTypeProperty); }
                set { LoadProperty(ToTypeProperty, value); }
            }

            internal string FromType
            {
                get { return ReadProperty(FromTypeProperty); }
                set { LoadProperty(FromTypeProperty, value); }
            }

            internal Guid MessageId
            {
                get { return ReadProperty(MessageIdProperty); }
                set { LoadProperty(MessageIdProperty, value); }
            }

            internal CriteriaExpiredGuestAccessEmail()
            {

            }

            internal CriteriaExpiredGuestAccessEmail(Guid toId, Guid fromId, string toType, string fromType, Guid messageId)
            {
                ToId = toId;
                FromId = fromId;
                ToType = toType;
                FromType = fromType;
                MessageId = messageId;
            }

            public static readonly PropertyInfo<Guid> ToIdProperty = RegisterProperty<Guid>(c => c.ToId);
            public static readonly PropertyInfo<Guid> FromIdProperty = RegisterProperty<Guid>(c => c.FromId);
            public static readonly PropertyInfo<string> ToTypeProperty = RegisterProperty<string>(c => c.ToType);
            public static readonly PropertyInfo<string> FromTypeProperty = RegisterProperty<string>(c => c.FromType);
            public static readonly PropertyInfo<Guid> MessageIdProperty = RegisterProperty<Guid>(c => c.MessageId);
        }

        #endregion
    }
}
