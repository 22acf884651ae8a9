/*
 * Defines a CSLA child business object for one audit record tied to a time entry: its id, the
 * owning time id, trace text, details, creation date and creator. A new instance is made through
 * DataPortal.CreateChild, as TimeAuditEntityList.NewItem does with the list's ITime parent, and
 * gets a fresh id plus that parent's ParentId. A stored instance is fetched from the current row
 * of a data reader, and its rules are checked after loading. Required-field rules come from page
 * content loaded by BusinessRulesLoaderCommand. Saving only ever inserts, because Child_Update and
 * Child_DeleteSelf return at once, so a record is written once and then left alone.
 */
using System;
using Csla;
using Csla.Core;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.ComponentModel.DataAnnotations;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;

namespace Albezo.BusinessServices.Timesheet
{
	/// <summary>
    /// Entity defintion of <see cref=" TimeAuditEntity"/> this is a child BO
    /// </summary>
    [Serializable()]
	public class TimeAuditEntity : CPBusinessBase<TimeAuditEntity>
	{
        /// <summary>
        /// Each public property wraps its registered PropertyInfo through GetProperty and
        /// SetProperty, which run CSLA authorization and rules and mark the object dirty. The
        /// data-access methods below use LoadProperty and ReadProperty instead, which skip those
        /// checks.
        /// </summary>
        public Guid TimeAuditId
        {
            get
            {
                return base.GetProperty(TimeAuditIdProperty);
            }
            set
            {
                base.SetProperty(TimeAuditIdProperty, value);
            }
        }
        public Guid TimeId
        {
            get
            {
                return base.GetProperty(TimeIdProperty);
            }
            set
            {
                base.SetProperty(TimeIdProperty, value);
            }
        }
        public String Trace
        {
            get
            {
                return base.GetProperty(TraceProperty);
            }
            set
            {
                base.SetProperty(TraceProperty, value);
            }
        }
        public String Details
        {
            get
            {
                return base.GetProperty(DetailsProperty);
            }
            set
            {
                base.SetProperty(DetailsProperty, value);
            }
        }
        /// <summary>
        /// Only Fetch loads this value. An insert stores the server date in the row but leaves this
        /// property unchanged on the object.
        /// </summary>
        public SmartDate CreatedOn
        {
            get
            {
                return base.GetProperty(CreatedOnProperty);
            }
            set
            {
                base.SetProperty(CreatedOnProperty, value);
            }
        }
        /// <summary>
        /// Fetch fills this from three columns holding the id and two names. Child_Insert replaces
        /// it with an identity built only from the logged-in user's id.
        /// </summary>
        public IdentityField<Guid> CreatedBy
        {
            get
            {
                return base.GetProperty(CreatedByProperty);
            }
            set
            {
                base.SetProperty(CreatedByProperty, value);
            }
        }

		/// <summary>
        /// Adds Rules
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
            // The list holds a single page content id, so rule text is loaded for this entity
            // alone.
            var cultureCodes = new MobileList<string>
            {
               PageContentIDs.TimeAudit 
            };
            var rules = BusinessRulesLoaderCommand.Execute(cultureCodes,string.Empty);
            AddRules(rules.PageContent, rules.MetaData);
        }
        
		private void AddRules(PageContentNameValueList pc, CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            // When no page content comes back, no required rules are added, and an object with
            // empty ids or text still counts as valid.
            if (pc != null)
            {
                // The message shown when the id is empty comes from page content key
                // X-TimeAuditId. The remaining arguments pass to the rule unchanged.
                BusinessRules.AddRule(new GuidRequiredRule(TimeAuditIdProperty, pc.GetPageContentValue("X-TimeAuditId"), "60055", -9));
				
                BusinessRules.AddRule(new GuidRequiredRule(TimeIdProperty, pc.GetPageContentValue("X-TimeId"), "60055", -9));
				
                BusinessRules.AddRule(new StringRequiredRule(TraceProperty, pc.GetPageContentValue("X-Trace")));
				
                BusinessRules.AddRule(new StringRequiredRule(DetailsProperty, pc.GetPageContentValue("X-Details")));
				
            }
        }
		
		/// <summary>
        /// Public constructor; prefer the factory methods.
        /// </summary>
        public TimeAuditEntity()
        {
            // Turns off IEditableObject handling, so data-binding BeginEdit and EndEdit calls do
            // not start CSLA undo levels on this object.
            DisableIEditableObject = true;
        }

		/// <summary>
        /// Factory Methods
        /// Create new TimeAuditEntity from passed in Data.
        /// </summary>
        internal static TimeAuditEntity GetItem(CPSafeDataReader reader)
        {
			return Csla.DataPortal.FetchChild<TimeAuditEntity>(reader);
        }


        protected void InitializeLists()
        {
            
        }

		/// <summary>
        /// create a new child TimeAuditEntity
        /// </summary>
        protected void Child_Create(Csla.SingleCriteria<TimeAuditEntity, ITime> criteria)
        {
			// Identity fields are set up before the ids are loaded. Unlike Child_Fetch, no rule
			// check runs here.
			InitializeIdentityFields( );
			InitializeLists();
            LoadProperty(TimeAuditIdProperty, Guid.NewGuid());
            // criteria.Value is the ITime parent passed in by the list, and its ParentId becomes
            // this record's TimeId.
            LoadProperty(TimeIdProperty, criteria.Value.ParentId);
        }

		/// <summary>
        /// Loads a <see cref="TimeAuditEntity"></see> object from the database.
        /// </summary>
        protected void Child_Fetch( CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);
			// Rules run only after every column is loaded, so the broken rules reflect the stored
			// data. For example, an empty Trace column marks the object invalid.
			BusinessRules.CheckRules();
        }
        protected void Fetch(CPSafeDataReader reader)
        {
			// Reads the reader's current row without calling Read, because the list's Child_Fetch
			// has already moved the reader to the row.
			LoadProperty(TimeAuditIdProperty, reader.GetGuid("TimeAuditId"));
            LoadProperty(TimeIdProperty, reader.GetGuid("TimeId"));
            LoadProperty(TraceProperty, reader.GetString("Trace"));
            LoadProperty(DetailsProperty, reader.GetString("Details"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));

            //Use the new method GetIdentityField
            LoadProperty(CreatedByProperty, reader.GetIdentityField( "CreatedBy","CreatedByName", "CreatedByAlternateName" ) );
        }

		/// <summary>
        /// Insert a new child  TimeAuditEntity into the database.
        /// </summary>
        protected void Child_Insert(System.Data.SqlClient.SqlConnection connection)
        {
            // The creator comes from GlobalContext "LoggedInUser" parsed as a Guid. A value that
            // is not GUID text makes new Guid throw FormatException before any SQL runs.
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            var db = CPUtilities.CreateDatabase();
            var sql = new System.Text.StringBuilder();
            // The statement text is built only from constants, and every value goes in as a
            // parameter.
            sql.Append("INSERT INTO  [TimeAudit] (");
            sql.Append("             TimeAuditId ");
            sql.Append("            ,TimeId ");
            sql.Append("            ,Trace ");
            sql.Append("            ,Details ");
            sql.Append("            ,CreatedOn ");
            sql.Append("            ,CreatedBy ");
            sql.Append(") VALUES (");
            sql.Append("             @TimeAuditId ");
            sql.Append("            ,@TimeId ");
            sql.Append("            ,@Trace ");
            sql.Append("            ,@Details ");
            // CreatedOn is set by the database server's GetDate() rather than by a parameter.
            sql.Append("            ,GetDate() ");
            sql.Append("            ,@CreatedBy ");
            sql.Append(")");
            using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                // The command runs on the caller's open connection, so the insert takes part in
                // whatever unit of work the caller manages.
                cmd.Connection = connection;
				db.AddInParameter(cmd, "@TimeAuditId", System.Data.DbType.Guid, ReadProperty(TimeAuditIdProperty));
                db.AddInParameter(cmd, "@TimeId", System.Data.DbType.Guid, ReadProperty(TimeIdProperty));
                db.AddInParameter(cmd, "@Trace", System.Data.DbType.String, ReadProperty(TraceProperty));
                db.AddInParameter(cmd, "@Details", System.Data.DbType.String, ReadProperty(DetailsProperty));
                // DBValue turns the identity field into the value stored in the Guid column.
                db.AddInParameter(cmd, "@CreatedBy", System.Data.DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                cmd.ExecuteNonQuery();
            }


            // Passes the same connection to any child objects held by the field manager, so they
            // save alongside this row.
            FieldManager.UpdateChildren(connection);
        }

		/// <summary>
        /// We should never update this object
        /// </summary>
        protected void Child_Update(System.Data.Common.DbTransaction tx)
        {
            // Changes made after the insert are never written back.
            return;
        }

        /// <summary>
        /// We should never delete this object
        /// </summary>
        protected void Child_DeleteSelf(System.Data.Common.DbTransaction tx)
        {
            // Removing this object from its list leaves its row in the table.
            return;
        }
		
        /// <summary>
        /// These registrations supply the metadata used by every property access above. Each lambda
        /// ties its PropertyInfo to the matching public property.
        /// </summary>
        public static readonly PropertyInfo<Guid> TimeAuditIdProperty = RegisterProperty<Guid>(p => p.TimeAuditId);
        public static readonly PropertyInfo<Guid> TimeIdProperty = RegisterProperty<Guid>(p => p.TimeId);
        public static readonly PropertyInfo<String> TraceProperty = RegisterProperty<String>(p => p.Trace);
        public static readonly PropertyInfo<String> DetailsProperty = RegisterProperty<String>(p => p.Details);
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
	}
}
