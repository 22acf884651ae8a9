/*
 * Answers one yes-or-no question about a contact, chosen by a type string given to the
 * constructor. "CONTACT_EXISTS" looks for an undeleted Contact row, and "CAN_DELETE" calls the
 * IsContactDeleteAllowed procedure; both report through Found. ContactExists and DeleteAllowed
 * build the command and call DataPortal_Execute directly.
 */
using System;
using System.Web;
using Albezo.CommonServices.BO;
using System.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Text;
using System.Data.SqlClient;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System.Transactions;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices;
using Albezo.CommonServices.BO.Rules;

namespace Albezo.BusinessServices.Contact
{
    public partial class ContactEntity
    {
        /// <summary>
        /// This BusinessBase command object is a command class for Contact.
        /// </summary>
        [Serializable()]
        protected internal class CheckCommand : CPCommandBase<CheckCommand>
        {
            /// <summary>
		    /// True if user is allowed to execute the command.
		    /// </summary>
			public static bool CanExecuteCommand()
			{
				// Returns true with no check on the caller.
				return true;
			}

            #region Business Properties

            /// <summary>
            /// Type and ContactId are private and set only by the two-argument constructor, so
            /// outside code can read nothing but Found.
            /// </summary>
            public static readonly PropertyInfo<string> TypeProperty = RegisterProperty<string>(c => c.Type);
		    private string Type
		    {
			    get { return ReadProperty(TypeProperty); }
			    set { LoadProperty(TypeProperty, value); }
		    }

            /// <summary>
            /// Registered as ContactId2Property, so it stays separate from the outer entity's
            /// ContactIdProperty.
            /// </summary>
            public static readonly PropertyInfo<Guid> ContactId2Property = RegisterProperty<Guid>(c => c.ContactId);
            private Guid ContactId
            {
                get { return ReadProperty(ContactId2Property); }
                set { LoadProperty(ContactId2Property, value); }
            }

		    public static readonly PropertyInfo<bool> FoundProperty = RegisterProperty<bool>(c => c.Found);
		    public bool Found
		    {
			    get { return ReadProperty(FoundProperty); }
                // Found starts false, and only the matching switch branch sets it.
                private set { LoadProperty(FoundProperty, value); }
		    }

            #endregion

            #region Constructor

            protected internal CheckCommand(string type, Guid contactId)
            {
                this.Type = type;
                ContactId = contactId;
            }

            /// <summary>
            /// The parameterless constructor leaves Type null, so DataPortal_Execute matches
            /// neither case and Found stays false.
            /// </summary>
            public CheckCommand()
            {
            }

            #endregion //Constructor

            #region Data Access

            /// <summary>
            /// Runs the requested check against the database.
            /// </summary>
            protected internal void DataPortal_Execute()
            {
                var db = CPUtilities.CreateDatabase();
                StringBuilder sb = new StringBuilder(128);
                // Any other Type string falls through the switch without running a query.
                switch (this.Type)
                {
                    case "CONTACT_EXISTS":
                        sb.Append("SELECT 1 FROM Contact WITH (NOLOCK) WHERE ContactId = @ContactId AND Deleted = 0");
                        using (System.Data.Common.DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                        {
                            db.AddInParameter(cmd, "@ContactId", DbType.Guid, ContactId);
                            using (var reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            {
                                // Any returned row counts as a match; the selected value itself is
                                // never read.
                                if (reader.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                        break;
                    case "CAN_DELETE":
                        // Opens its own connection for the procedure and closes it through the
                        // using block.
                        using (var con = (System.Data.SqlClient.SqlConnection)db.CreateConnection())
                        {
                            int answer = 0;
                            con.Open();

                            using (System.Data.Common.DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "IsContactDeleteAllowed"))
                            {
                                cmd.Connection = con;

                                db.AddInParameter(cmd, "@ContactId", DbType.Guid, ContactId);
                                db.AddOutParameter(cmd, "@Answer", DbType.Int32, 1);

                                cmd.ExecuteNonQuery();

                                answer = Convert.ToInt32(db.GetParameterValue(cmd, "@Answer"));
                            }

                            // Only an @Answer of exactly 1 sets Found; 0 or any other number
                            // leaves it false.
                            this.Found = (answer == 1);
                            con.Close();
                        }
                        break;
                }
            }    
            #endregion //Data Access
        }
    }
}
