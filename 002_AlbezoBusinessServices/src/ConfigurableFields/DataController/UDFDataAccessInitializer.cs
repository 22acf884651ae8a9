/*
 * Holds the options, identifiers and flags handed to a data access call for configurable fields,
 * each with a default that applies until a caller sets it. Nothing here validates or derives
 * anything: every setter stores the value as given, including null for the reference types, so
 * consumers must check values themselves.
 */
using System;
using System.Data;
using System.Globalization;
using Albezo.CommonServices;

namespace Albezo.BusinessServices.ConfigurableFields.DataController
{
    public class UDFDataAccessInitializer
    {
		#region Constants

		/// <summary>
		/// Culture name used to build the default client culture, which is created anew for each
		/// instance.
		/// </summary>
		private const string EN_US = "en-US";

		#endregion

		/// <summary>
		/// Bool and Guid members with no initializer start at false and Guid.Empty.
		/// </summary>
		public UDFDataAccessInitializer()
        {
            UpdateCacheOnSave = false;
        }

        #region Properties

        /// <summary>
        /// Starts as an empty string rather than null, so readers need no null check unless a
        /// caller assigns null.
        /// </summary>
        private string _additionalId = String.Empty;
        public string AdditionalId
        {
            get
            {
                return _additionalId;
            }
            set
            {
                _additionalId = value;
            }
        }
        
        public bool ClearDynamicDependencies { get; set; }

	    public bool ClientPortal { get; set; }

        private string _clientSideDelta = String.Empty;
        public string ClientSideDelta
        {
            get
            {
                return _clientSideDelta;
            }
            set
            {
                _clientSideDelta = value;
            }
        }

        /// <summary>
        /// Stays Guid.Empty until set, so a consumer can compare with Guid.Empty to tell whether a
        /// value was given.
        /// </summary>
        private Guid _copyFromEntityId = Guid.Empty;
        public Guid CopyFromEntityId
        {
            get
            {
                return _copyFromEntityId;
            }
            set
            {
                _copyFromEntityId = value;
            }
        }

        private Guid _tempDbEntityId = Guid.Empty;
        public Guid CPTempDBEntityId
        {
            get
            {
                return _tempDbEntityId;
            }
            set
            {
                _tempDbEntityId = value;
            }
        }

        /// <summary>
        /// Each instance gets its own en-US CultureInfo; the setter accepts any culture, including
        /// null.
        /// </summary>
        private CultureInfo _cultureClient = new CultureInfo(EN_US);
        public CultureInfo CultureClient
        {
            get { return _cultureClient; }
            set { _cultureClient = value; }
        }

        public UDFEntity Entity { get; set; }

        private Guid _entityId = Guid.Empty;
        public Guid EntityId
        {
            get
            {
                return _entityId;
            }
            set
            {
                _entityId = value;
            }
        }

        public bool ExpireCache { get; set; }

		public bool ExternalClient { get; set; }

		public bool ForceFullSerialization { get; set; }
		
		private UDFFormat _format;
        public UDFFormat Format
        {
            get
            { 
                return _format;
            }
            set
            { 
                _format = value;
            }
        }

		public Guid GlobalWorkgroupId { get; set; }

		public bool IgnoreMetadataErrors { get; set; }

		public bool IgnoreMetadataWarnings { get; set; }

		public bool IsNew { get; set; }

		public bool IsTemplate { get; set; }

		public bool ITD { get; set; }

		/// <summary>
		/// Defaults to "E"; the setter does not check its length or content.
		/// </summary>
		private string _language = "E";
        public string Language
        {
            get
            {
                return _language;
            }
            set
            {
                _language = value;
            }
        }

		public bool OnlyMetadataMandatory { get; set; }

        /// <summary>
        /// Starts null; nothing in this class fills it.
        /// </summary>
        public DataTable Preload { get; set; }

        public bool ReinitializeClientState { get; set; }

        /// <summary>
        /// Like the other Guid identifiers here, it defaults to Guid.Empty and is stored unchecked.
        /// </summary>
        private Guid _resourceId = Guid.Empty;
        public Guid ResourceId
        {
            get
            {
                return _resourceId;
            }
            set
            {
                _resourceId = value;
            }
        }

		public bool SaveOnValidMetadataCheck { get; set; }

		public Guid SessionNo { get; set; }

		private Guid _templateId = Guid.Empty;
        public Guid TemplateId
        {
            get
            {
                return _templateId;
            }
            set
            {
                _templateId = value;
            }
        }
        
        /// <summary>
        /// The constructor sets this to false.
        /// </summary>
        public bool UpdateCacheOnSave { get;  set; }

        public bool UpdateCalculatedUDFOnSave { get; set; }

        public UserInterface UserInterface { get; set; }

        public bool WorkflowEnabled { get; set; }

        /// <summary>
        /// Independent of GlobalWorkgroupId; setting one does not change the other.
        /// </summary>
        public Guid WorkgroupId { get; set; }

        #endregion

    }
}
