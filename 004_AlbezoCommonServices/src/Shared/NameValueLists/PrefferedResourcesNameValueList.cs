/*
 * Loads read-only lists of preferred resources from the database, each entry keyed by the
 * resource's Guid and holding a ResourceResult with resource, workgroup, global workgroup,
 * language, currency and type details. Each of the two static factories packs its arguments into
 * its own criteria object and hands it to DataPortal.Fetch, which CSLA routes to the
 * DataPortal_Fetch overload whose parameter type matches that criteria. Each fetch calls the
 * stored procedure "PreferredResourceByResId", reads every returned row into the list, and locks
 * the list again when done.
 */
using System;
using System.Data;
using System.Data.Common;
using Csla;
using Csla.Serialization;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Name-value list whose key is the resource Guid and whose value is the full ResourceResult
    /// row, so callers can look up details by id without a second query.
    /// </summary>
    [Serializable()]
    public class PrefferedResourcesNameValueList : CPNameValueListBase<Guid, PrefferedResourcesNameValueList.ResourceResult>
    {
		#region Factory Methods

		public static PrefferedResourcesNameValueList GetPrefferedResourcesByResourceId(Guid resourceId, bool entLicense, bool nonLicense, bool myCP, string featureCode)
		{
			return DataPortal.Fetch<PrefferedResourcesNameValueList>(
				new CriteriaGetResourcesByResourceId(resourceId, entLicense, nonLicense, myCP, featureCode));
		}

		public static PrefferedResourcesNameValueList GetResourcesByResourceIdAndInputLetter(Guid resourceId, bool entLicense, bool nonLicense, bool myCP, string featureCode, string searchString, int maxRecords)
		{
			return DataPortal.Fetch<PrefferedResourcesNameValueList>(
				new CriteriaGetResourcesByResourceIdAndInputLetter(resourceId, entLicense, nonLicense, myCP, featureCode, searchString, maxRecords));
		}

		#endregion

		#region Criteria

		/// <summary>
		/// Carries the filter values for the plain fetch; being Serializable lets it travel through
		/// the data portal to wherever DataPortal_Fetch runs.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaGetResourcesByResourceId : CPCriteriaBase<CriteriaGetResourcesByResourceId>
		{
			#region Business Methods

			/// <summary>
			/// Each value is kept in a CSLA managed field registered here, so it is included when
			/// the criteria is serialized; ReadProperty and LoadProperty reach the field without
			/// authorization or rule checks.
			/// </summary>
			public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
			internal Guid ResourceId
			{
				get { return ReadProperty(ResourceIdProperty); }
				set { LoadProperty(ResourceIdProperty, value); }
			}
			public static readonly PropertyInfo<bool> EnterpriseLicenseProperty = RegisterProperty<bool>(c => c.EnterpriseLicense);
			internal bool EnterpriseLicense
			{
				get { return ReadProperty(EnterpriseLicenseProperty); }
				set { LoadProperty(EnterpriseLicenseProperty, value); }
			}
			public static readonly PropertyInfo<bool> NonLicenseProperty = RegisterProperty<bool>(c => c.NonLicense);
			internal bool NonLicense
			{
				get { return ReadProperty(NonLicenseProperty); }
				set { LoadProperty(NonLicenseProperty, value); }
			}
			public static readonly PropertyInfo<bool> MyAlbezoProperty = RegisterProperty<bool>(c => c.MyAlbezo);
			internal bool MyAlbezo
			{
				get { return ReadProperty(MyAlbezoProperty); }
				set { LoadProperty(MyAlbezoProperty, value); }
			}	
			public static readonly PropertyInfo<string> FeatureCodeProperty = RegisterProperty<string>(c => c.FeatureCode);
			internal string FeatureCode
			{
			    get { return ReadProperty(FeatureCodeProperty);}
			    set { LoadProperty(FeatureCodeProperty, value);}
			}

			#endregion
			
			#region Constructors	
			
			/// <summary>
			/// Parameterless constructor kept for CSLA, which may create and rebuild the object
			/// without arguments during serialization.
			/// </summary>
			internal CriteriaGetResourcesByResourceId()
			{
				
			}

			/// <summary>
			/// Copies every argument into its managed field so DataPortal_Fetch can read them back
			/// when it builds the command parameters.
			/// </summary>
			internal CriteriaGetResourcesByResourceId(Guid resourceId, bool entLicense, bool nonLicense, bool myAlbezo, string featureCode)
			{
				ResourceId = resourceId;
				EnterpriseLicense = entLicense;
				NonLicense = nonLicense;
				MyAlbezo = myAlbezo;
                FeatureCode = featureCode;
			}

			#endregion
		}

		/// <summary>
		/// Criteria for the search fetch; it repeats the five filters of the plain criteria and
		/// adds SearchString and MaxRecords.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaGetResourcesByResourceIdAndInputLetter : CPCriteriaBase<CriteriaGetResourcesByResourceIdAndInputLetter>
		{
			#region Business Methods

			public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
			internal Guid ResourceId
			{
				get { return ReadProperty(ResourceIdProperty); }
				set { LoadProperty(ResourceIdProperty, value); }
			}
			public static readonly PropertyInfo<bool> EnterpriseLicenseProperty = RegisterProperty<bool>(c => c.EnterpriseLicense);
			internal bool EnterpriseLicense
			{
				get { return ReadProperty(EnterpriseLicenseProperty); }
				set { LoadProperty(EnterpriseLicenseProperty, value); }
			}
			public static readonly PropertyInfo<bool> NonLicenseProperty = RegisterProperty<bool>(c => c.NonLicense);
			internal bool NonLicense
			{
				get { return ReadProperty(NonLicenseProperty); }
				set { LoadProperty(NonLicenseProperty, value); }
			}
			public static readonly PropertyInfo<bool> MyAlbezoProperty = RegisterProperty<bool>(c => c.MyAlbezo);
			internal bool MyAlbezo
			{
				get { return ReadProperty(MyAlbezoProperty); }
				set { LoadProperty(MyAlbezoProperty, value); }
			}	
			public static readonly PropertyInfo<string> FeatureCodeProperty = RegisterProperty<string>(c => c.FeatureCode);
			internal string FeatureCode
			{
			    get { return ReadProperty(FeatureCodeProperty);}
			    set { LoadProperty(FeatureCodeProperty, value);}
			}
			/// <summary>
			/// SearchString and MaxRecords are passed to the procedure unchanged, with no check
			/// here for null, empty or non-positive values.
			/// </summary>
			public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
			internal string SearchString
			{
			    get { return ReadProperty(SearchStringProperty); }
			    set { LoadProperty(SearchStringProperty, value); }
			}
			public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
			internal int MaxRecords
			{
			    get { return ReadProperty(MaxRecordsProperty); }
			    set { LoadProperty(MaxRecordsProperty, value); }
			}

			#endregion

			#region Constructors

			internal CriteriaGetResourcesByResourceIdAndInputLetter()
			{

			}

			internal CriteriaGetResourcesByResourceIdAndInputLetter (Guid resourceId, bool entLicense, bool nonLicense, bool myAlbezo, string featureCode, string searchString, int maxRecords)
			{
				ResourceId = resourceId;
				EnterpriseLicense = entLicense;
				NonLicense = nonLicense;
				MyAlbezo = myAlbezo;
                FeatureCode = featureCode;
			    MaxRecords = maxRecords;
			    SearchString = searchString;
			}

			#endregion
		}

		#endregion

        #region Data Access

        /// <summary>
        /// Fills the list from the procedure's result set; the flags are switched off and on around
        /// the load because the list is normally read-only and adding items would otherwise raise a
        /// change event per row.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetResourcesByResourceId criteria)
        {
            // no need to raise events until we've loaded everything
            this.RaiseListChangedEvents = false;
            // Add is only allowed while IsReadOnly is false, so this must come before the read
            // loop.
            this.IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            // The command is disposed by the using block once the reader has finished.
            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "PreferredResourceByResId"))
            {
                db.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(command, "@EnterpriseLicense", DbType.Boolean, criteria.EnterpriseLicense);
                db.AddInParameter(command, "@NonLicense", DbType.Boolean, criteria.NonLicense);
                db.AddInParameter(command, "@MyAlbezo", DbType.Boolean, criteria.MyAlbezo);
                db.AddInParameter(command, "@FeatureCode", DbType.String, criteria.FeatureCode);

                // The wrapping reader is disposed before the command, closing the underlying data
                // reader first.
                using (var reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        // ResourceId is read twice: once as the list key and once as the first
                        // field of the value, so key and ResourceResult.ResourceId are the same
                        // Guid.
                        this.Add(new NameValuePair(
                            reader.GetGuid("ResourceId"),
                            new ResourceResult(
                                reader.GetGuid("ResourceId"),
                                reader.GetString("ResourceName"),
                                reader.GetGuid("WorkgroupId"),
                                reader.GetString("WorkgroupName"),
                                reader.GetGuid("GlobalWorkgroupId"),
                                reader.GetString("GlobalWorkgroupName"),
                                reader.GetString("Language"),
                                reader.GetString("BaseCurrency"),
                                reader.GetString("ResourceType"),
                                reader.GetString("AltResourceName"),
                                reader.GetString("WAltName"))
                                ));
                    }
                }
            }

            // The list is locked again and events re-enabled only after the final row is added, so
            // callers receive a complete read-only list.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

		/// <summary>
		/// Same loading steps as the other overload, chosen by CSLA when the criteria is a
		/// CriteriaGetResourcesByResourceIdAndInputLetter.
		/// </summary>
		protected void DataPortal_Fetch(CriteriaGetResourcesByResourceIdAndInputLetter criteria)
		{
			// no need to raise events until we've loaded everything
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			SqlDatabase db = CPUtilities.CreateDatabase();
			// Calls the same procedure name as the plain fetch and adds two more parameters below.
			using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "PreferredResourceByResId"))
			{
				db.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.ResourceId);
				db.AddInParameter(command, "@EnterpriseLicense", DbType.Boolean, criteria.EnterpriseLicense);
				db.AddInParameter(command, "@NonLicense", DbType.Boolean, criteria.NonLicense);
				db.AddInParameter(command, "@MyAlbezo", DbType.Boolean, criteria.MyAlbezo);
				db.AddInParameter(command, "@FeatureCode", DbType.String, criteria.FeatureCode);
				// The parameter names match the ones the procedure receives, so renaming either
				// side breaks the call.
				db.AddInParameter(command, "@SearchString", DbType.String, criteria.SearchString);
				db.AddInParameter(command, "@MaxRecords", DbType.Int32, criteria.MaxRecords);

				using (var reader = new CPSafeDataReader(db.ExecuteReader(command)))
				{
					while (reader.Read())
					{
						this.Add(new NameValuePair(
							reader.GetGuid("ResourceId"),
							new ResourceResult(
								reader.GetGuid("ResourceId"),
								reader.GetString("ResourceName"),
								reader.GetGuid("WorkgroupId"),
								reader.GetString("WorkgroupName"),
								reader.GetGuid("GlobalWorkgroupId"),
								reader.GetString("GlobalWorkgroupName"),
								reader.GetString("Language"),
								reader.GetString("BaseCurrency"),
								reader.GetString("ResourceType"),
								reader.GetString("AltResourceName"),
								reader.GetString("WAltName"))
								));
					}
				}
			}

			this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}

		#endregion

		#region ResorceResult Class

		/// <summary>
		/// Plain serializable value type that stores one result row; its property setters are
		/// public, so its values can still be changed even though the list itself is read-only.
		/// </summary>
		[Serializable()]
        public class ResourceResult
        {
            public Guid ResourceId { get; set; }

            public string ResourceName { get; set; }

            public Guid WorkgroupId { get; set; }

            public string WorkgroupName { get; set; }

            public Guid GlobalWorkgroupId { get; set; }

            public string GlobalWorkgroupName { get; set; }

            public string Language { get; set; }

            public string BaseCurrency { get; set; }

            public string ResourceType { get; set; }

            public string AltResourceName { get; set; }

            public string WAltName { get; set; }

            /// <summary>
            /// Arguments are positional and several share a type, so the order used in both fetch
            /// methods (resource, workgroup, global workgroup, language, currency, type, then the
            /// two alternate names) must match this list exactly.
            /// </summary>
            public ResourceResult(Guid resId, string resName, Guid wgId, string wgName, Guid gwgId, string gwgName, string lang, string curr, string resType, string resAlt, string wgAlt)
            {
                this.ResourceId = resId;
                this.ResourceName = resName;
                this.WorkgroupId = wgId;
                this.WorkgroupName = wgName;
                this.GlobalWorkgroupId = gwgId;
                this.GlobalWorkgroupName = gwgName;
                this.Language = lang;
                this.BaseCurrency = curr;
                this.ResourceType = resType;                
                this.AltResourceName = resAlt;
                this.WAltName = wgAlt;
            }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Public parameterless constructor used when CSLA's data portal creates the list before
        /// calling a DataPortal_Fetch overload.
        /// </summary>
        public PrefferedResourcesNameValueList() { }

        #endregion
    }
}
