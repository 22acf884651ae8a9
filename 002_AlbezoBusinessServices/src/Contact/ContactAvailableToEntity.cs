/*
 * Maps one row of dbo.ContactAvailableTo, which ties a contact and customer pair to a resource,
 * onto a CSLA child business object. A new item takes its customer and contact keys from the
 * parent ContactEntity through Child_Create. A stored item is built from a reader row through
 * GetItem, DataPortal.FetchChild, Child_Fetch and then Fetch. Insert, update and self-delete run
 * parameterized SQL on the parent's open DbTransaction, so all three join the parent's save rather
 * than committing alone.
 */
using System;
using System.Text;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.Data;
using System.Data.Common;
using Albezo.CommonServices.BO.DataTypes;


namespace Albezo.BusinessServices.Contact
{
    /// <summary>
    /// Serializable is required because CSLA copies business objects across the data portal by
    /// serialization.
    /// </summary>
    [Serializable]
        public class ContactAvailableToEntity : CPBusinessBase<ContactAvailableToEntity>  
        {
             /// <summary>
             /// Registered property metadata. GetProperty and SetProperty go through CSLA's
             /// authorization and rules, while the LoadProperty calls in Child_Create and Fetch set
             /// the value without marking the object dirty.
             /// </summary>
             public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(p => p.CustomerId);
            
            public Guid CustomerId
            {
                get { return GetProperty<Guid>(CustomerIdProperty); }
                set { SetProperty<Guid>(CustomerIdProperty, value); }
            }
        
        

            public static readonly PropertyInfo<Guid> ContactIdProperty = RegisterProperty<Guid>(p => p.ContactId);
            
            public Guid ContactId
            {
                get { return GetProperty<Guid>(ContactIdProperty); }
                set { SetProperty<Guid>(ContactIdProperty, value); }
            }
        
        

            /// <summary>
            /// ResourceId is an IdentityField rather than a bare Guid. Fetch fills it from three
            /// reader columns, and the SQL methods send only its DBValue.
            /// </summary>
            public static readonly PropertyInfo<IdentityField<Guid>> ResourceIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ResourceId);
            
            public IdentityField<Guid> ResourceId
            {
                get { return GetProperty<IdentityField<Guid>>(ResourceIdProperty); }
                set { SetProperty<IdentityField<Guid>>(ResourceIdProperty, value); }
            }
        
        
            /// <summary>
            /// MarkAsChild means this object is never saved by itself: the data portal calls the
            /// Child_ methods when the owning list is saved. DisableIEditableObject turns off
            /// CSLA's data-binding BeginEdit/CancelEdit handling for this item.
            /// </summary>
            public ContactAvailableToEntity()
            {
                /*
                    Use factory methods and do not use direct creation.
                */
                MarkAsChild();
                 DisableIEditableObject = true;
            }
            
            /// <summary>
            /// Both Child_Create and Child_Fetch call this before loading anything, so the identity
            /// field is set up before any value is assigned to it.
            /// </summary>
            protected void InitializeReferenceTypeProperties()
            {
                /*
                    Reference types properties need to be initialized for each constructor. The other 2 alternatives are the methods 
                    CreateEditDetailProperties()(raisepropertychange=false) or
                    InitializeRaisePropertyChangedOff otherwise the PropertyChange events fire during object initialization.
                */
                
                base.InitializeIdentityFields();
            }
            
            
            /// <summary>
            /// The criteria carries the parent ContactEntity. CustomerId is unwrapped from the
            /// parent's identity field through .Id, and ContactId is copied as a plain Guid.
            /// ResourceId is left as InitializeReferenceTypeProperties set it until the caller
            /// assigns it.
            /// </summary>
            protected void Child_Create(SingleCriteria<ContactAvailableToEntity, ContactEntity> criteria)
            {
                /*
                    Use create for a totally new object.
                */
                InitializeReferenceTypeProperties();
                

                LoadProperty<Guid>(CustomerIdProperty, criteria.Value.CustomerId.Id); 

                LoadProperty<Guid>(ContactIdProperty, criteria.Value.ContactId); 
                
            }
    
            /// <summary>
            /// Called once per reader row by the list's Child_Fetch. The object array must match
            /// Child_Fetch's parameters in count, type and order, because the data portal chooses
            /// the method by its arguments.
            /// </summary>
            internal static ContactAvailableToEntity GetItem(CPSafeDataReader reader, Guid customerId, Guid contactId)
            {
                
                /*
                    Called by any factory methods that return collections e.g. Repository.GetBusinessObjects()
                */
                return DataPortal.FetchChild<ContactAvailableToEntity>(new object[] { reader, customerId, contactId });
    
                
            }
    
    
            protected void Child_Fetch(CPSafeDataReader reader, Guid customerId, Guid contactId)
            {
                InitializeReferenceTypeProperties();
                // The reader must already be positioned on a row; the list's loop calls Read
                // before each GetItem.
                Fetch(reader, customerId, contactId);
            }
            
            
            /// <summary>
            /// Private helper method for fetching existing object
            /// </summary>
            /// <param name="reader">Data reader</param>
            private void Fetch(CPSafeDataReader reader, Guid customerId, Guid contactId)
            {
               
               /*
                 Load the business object fields from the reader
               */
               LoadProperty<Guid>(ContactIdProperty, contactId);
               // The contact and customer keys come from the caller's arguments, not from the row,
               // so every item fetched in one call shares them. Only ResourceId varies per row.
               LoadProperty<Guid>(CustomerIdProperty, customerId);
               LoadProperty<IdentityField<Guid>>(ResourceIdProperty, reader.GetIdentityField("ResourceId", "Name", "AlternateName"));

            }
            
             
            
            
            /// <summary>
            /// Creates a new item in the database
            /// </summary>
            protected void Child_Insert(DbTransaction tx)
            {
            
	           // The database object is used here only to build the command and its parameters.
	           // The connection and transaction are taken from tx below.
	           SqlDatabase db = CPUtilities.CreateDatabase();
    	       
	           StringBuilder cmdText = new StringBuilder(256);
    	            	
                     cmdText.Append("INSERT INTO   dbo.ContactAvailableTo (");
                     cmdText.Append("             ContactId ");
                     cmdText.Append("            ,CustomerId ");
                     cmdText.Append("            ,ResourceId ");
                     cmdText.Append(") VALUES (");
                     cmdText.Append("             @ContactId ");
                     cmdText.Append("            ,@CustomerId ");
                     cmdText.Append("            ,@ResourceId ");
                     cmdText.Append(")");

               // The using block disposes the command, but not the connection, because that
               // connection belongs to the caller's transaction.
               using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
               {
                  	// Setting both Connection and Transaction from tx makes the insert part of the
                  	// parent's transaction, so it is rolled back if a later step of the save
                  	// fails.
                  	dbCommand.Connection = tx.Connection;
            	    dbCommand.Transaction = tx;
            	    
                    db.AddInParameter(dbCommand, "@ContactId", DbType.Guid, ReadProperty<Guid>(ContactIdProperty));
                    db.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, ReadProperty<Guid>(CustomerIdProperty));
                    // DBValue is what the identity field hands to ADO.NET for the ResourceId
                    // column.
                    db.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, ReadProperty<IdentityField<Guid>>(ResourceIdProperty).DBValue);
                        
                    dbCommand.ExecuteNonQuery();
               }

            	// Cascades the save, within the same transaction, to any child objects held in
            	// this object's field manager.
            	FieldManager.UpdateChildren(tx);

            }



            /// <summary>
            /// Updates in the database all changes made to the ContactAvailableTo object.
            /// </summary>
            protected void Child_Update(DbTransaction tx)
            {

	           SqlDatabase db = CPUtilities.CreateDatabase();
    	       
	           StringBuilder cmdText = new StringBuilder(256);
    	       

                     cmdText.Append("UPDATE   dbo.ContactAvailableTo ");
                     cmdText.Append("SET     ResourceId = @ResourceId ");
                     cmdText.Append("WHERE   ContactId = @ContactId ");
                     cmdText.Append("AND     CustomerId = @CustomerId ");
                     cmdText.Append("AND     ResourceId = @ResourceId ");
                     
               // The update runs on the parent's connection and transaction, in the same way as
               // the insert.
               using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
               {
                  	dbCommand.Connection = tx.Connection;
            	    dbCommand.Transaction = tx;
            	    
                    db.AddInParameter(dbCommand, "@ContactId", DbType.Guid, ReadProperty<Guid>(ContactIdProperty));
                    db.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, ReadProperty<Guid>(CustomerIdProperty));
                    db.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, ReadProperty<IdentityField<Guid>>(ResourceIdProperty).DBValue);
                    dbCommand.ExecuteNonQuery();
               }
               
            	FieldManager.UpdateChildren(tx);

            }

    
    
            /// <summary>
            /// Self deletes the ContactAvailableTo object from database.
            /// </summary>
            protected void Child_DeleteSelf(DbTransaction tx)
            {

	           // The delete builds its command in the same way as the insert and runs on the same
	           // transaction.
	           SqlDatabase db = CPUtilities.CreateDatabase();
    	       
	           StringBuilder cmdText = new StringBuilder(256);
    	       
	                 // The WHERE clause matches on all three columns, so only the row for this
	                 // exact contact, customer and resource is removed; other resources for the
	                 // same contact remain.
	                 cmdText.Append("DELETE   dbo.ContactAvailableTo ");
                     cmdText.Append("WHERE   ContactId = @ContactId ");
                     cmdText.Append("AND     CustomerId = @CustomerId ");
                     cmdText.Append("AND     ResourceId = @ResourceId ");
                     
               using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
               {
                  	dbCommand.Connection = tx.Connection;
            	    dbCommand.Transaction = tx;
            	    
                    /*
                    Add the property for deleting
                    */
                    db.AddInParameter(dbCommand, "@ContactId", DbType.Guid, ReadProperty<Guid>(ContactIdProperty));
                    /*
                    Add the property for deleting
                    */
                    db.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, ReadProperty<Guid>(CustomerIdProperty));
                    /*
                    Add the property for deleting
                    */
                    db.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, ReadProperty<IdentityField<Guid>>(ResourceIdProperty).DBValue);

                    // Unlike insert and update, the delete does not call
                    // FieldManager.UpdateChildren afterwards.
                    dbCommand.ExecuteNonQuery();
               }
               
            }

    }
}
