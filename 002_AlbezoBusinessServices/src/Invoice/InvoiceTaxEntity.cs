using System;
using System.Data;
using System.Xml.Linq;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.DataTypes;
using Csla;
using Csla.Core;
using Csla.Data;
using Albezo.CommonServices.DataAccess;
using Albezo.CommonServices.BO;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO.Globalization;

namespace Albezo.BusinessServices.Invoice
{
	#region Free-Formed Code

	[System.Serializable]
	public partial class InvoiceTaxEntity : CPBusinessBase<InvoiceTaxEntity>
	{
		#region Business Methods

		/// <summary>
		/// Primary key of the tax line, set once in Child_Create or Fetch; it has no setter, so
		/// callers cannot change it after load.
		/// </summary>
		public Guid InvoiceTaxId
		{
			get { return GetProperty<Guid>(InvoiceTaxIdProperty); }
		}

		/// <summary>
		/// Pairs the tax code's database value with its display text; only DBValue is written to
		/// the XML.
		/// </summary>
		public IdentityField<Guid> TaxCodeID
		{
			get { return GetProperty<IdentityField<Guid>>(TaxCodeIDProperty); }
			set { SetProperty(TaxCodeIDProperty, value); }
		}

		public bool ShowSeparately
		{
			get { return GetProperty<bool>(ShowSeparatelyProperty); }
			set { SetProperty(ShowSeparatelyProperty, value); }
		}

		public decimal TaxAmount
		{
			get { return GetProperty<decimal>(TaxAmountProperty); }
			set { SetProperty(TaxAmountProperty, value); }
		}

		/// <summary>
		/// Adjustment kept apart from TaxAmount; the two go out as separate XML attributes and are
		/// never summed here.
		/// </summary>
		public decimal TaxAmountAdj
		{
			get { return GetProperty<decimal>(TaxAmountAdjProperty); }
			set { SetProperty(TaxAmountAdjProperty, value); }
		}

		/// <summary>
		/// Key used by FindItemByTaxRateId on the list, so two lines with the same rate make that
		/// lookup return only the first.
		/// </summary>
		public Guid TaxRateId
		{
			get { return GetProperty<Guid>(TaxRateIdProperty); }
			set { SetProperty(TaxRateIdProperty, value); }
		}

		#endregion //Business Methods

		#region Bound Properties

		public bool Delete
		{
			get { return GetProperty<bool>(DeleteProperty); }
			set { SetProperty(DeleteProperty, value); }
		}

		#endregion //Bound Properties

		#region Business Rules

		/// <summary>
		/// Add detail business rules to check for any detail validations.
		/// </summary>
		protected override void AddBusinessRules()
		{
			base.AddBusinessRules();

			// Both page content names are loaded so the required-field rules below can use
			// localized messages for their properties.
			MobileList<string> csList = new MobileList<string>();
			csList.Add(BusinessRulesLoaderCommand.PageContent_JobCostingEditPageContentName_PlainText);
			csList.Add(BusinessRulesLoaderCommand.PageContent_JobCostingHelpPageContentName_PlainText);
			BusinessRulesLoaderCommand brlc = BusinessRulesLoaderCommand.Execute(csList, String.Empty);
			// The metadata list is passed along but AddRules reads only the page content.
			AddRules(brlc.PageContent, brlc.MetaData);
		}

		/// <summary>
		/// Adds the rules.
		/// </summary>
		/// <param name="pc">Contains the page context and metadata</param>
		private void AddRules(Albezo.CommonServices.BO.Globalization.PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
		{
			// With no page content, no required rules are added, so an empty key then passes
			// validation.
			if (pc != null)
			{
				// Each required rule takes its message from page content keyed by the property
				// name with an "X-" prefix.
				BusinessRules.AddRule(new GuidRequiredRule(InvoiceTaxIdProperty, pc.GetPageContentValue("X-InvoiceTaxId"), "60055", -9));
				BusinessRules.AddRule(new GuidRequiredRule(TaxCodeIDProperty, pc.GetPageContentValue("X-TaxCodeID"), "60055", -9));
				BusinessRules.AddRule(new GuidRequiredRule(TaxRateIdProperty, pc.GetPageContentValue("X-TaxRateId"), "60055", -9));
			}
		}

		#endregion //Business Rules

		#region CommonAuthorizationMethods

		#endregion //CommonAuthorizationMethods

		#region Factory Methods

		/// <summary>
		/// CSLA needs a public parameterless constructor to build the object through the data
		/// portal; IEditableObject is turned off so grid binding does not start or undo edits on
		/// its own.
		/// </summary>
		public InvoiceTaxEntity()
		{
			/* Use factory methods and do not use direct creation.*/
			DisableIEditableObject = true;
		}

		/// <summary>
		/// Reads the current row only; the caller owns the reader and moves it forward.
		/// </summary>
		internal static InvoiceTaxEntity GetItem(CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<InvoiceTaxEntity>(reader);
		}

		#endregion //Factory Methods

		#region Data Access

		/// <summary>
		/// Used by Child Factory Methods to initialize child collection-valued variables.
		/// </summary>
		protected void InitializeLists()
		{
		}

		/// <summary>
		/// Loads default values for the <see cref="InvoiceTaxEntity"/> child object.
		/// </summary>
		/// <param name="criteria">Contains the crteria and parent object.</param>
		[RunLocal]
		protected void Child_Create(SingleCriteria<InvoiceTaxEntity, InvoiceEntity> criteria)
		{
			// Sets tracking values (e.g. IsNew)for the bo.
			InitializeIdentityFields();
			// The key is made here rather than by the database, so a new line can be found with
			// FindItem and serialized before it is saved.
			InitializeLists();

			LoadProperty<Guid>(InvoiceTaxIdProperty, Guid.NewGuid());

			// Rules are checked at once so a new line shows as invalid until its tax code and rate
			// are set.
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Loads a <see cref="InvoiceTaxEntity"/> child object from the database.
		/// </summary>
		/// <param name="reader"><see cref="CPSafeDataReader"/> object with domain model values.</param>
		[RunLocal]
		protected void Child_Fetch(CPSafeDataReader reader)
		{
			// Sets tracking values (e.g. IsNew)for the bo.
			InitializeIdentityFields();
			// Loading uses LoadProperty and skips SetProperty, so the values do not mark the
			// object dirty and fire no rules until CheckRules below.
			InitializeLists();

			// Fetch sets no tracking state, which is why the tracking setup above must run first.
			Fetch(reader);

			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Performs the fetch functionality without the overhead of setting tracking values.
		/// </summary>
		[RunLocal]
		protected void Fetch(CPSafeDataReader reader)
		{
			LoadProperty(InvoiceTaxIdProperty, reader.GetGuid("InvoiceTaxId"));
			LoadProperty(TaxAmountProperty, reader.GetDecimal("TaxAmount"));
			LoadProperty(ShowSeparatelyProperty, reader.GetBoolean("ShowSeparately"));
			LoadProperty(TaxRateIdProperty, reader.GetGuid("TaxRateId"));
			// The tax code comes from the "Code" and "DESCRIPTION" columns; the reader must return
			// both.
			LoadProperty(TaxCodeIDProperty, reader.GetIdentityField("Code", "DESCRIPTION"));
			LoadProperty(TaxAmountAdjProperty, reader.GetDecimal("TaxAmountAdj"));
		}

		/// <summary>
		/// Serializes the object's data.
		/// </summary>
		/// <param name="xmlDoc">Root document</param>
		/// <param name="groupNode">The current xml-node to insert onto</param>
		[Insert]
		protected void Child_Insert(XElement xmlDoc, XElement groupNode)
		{
			// The returned node becomes the group node, so any child objects nest under this
			// line's element, not beside it.
			groupNode = SerializeItem(xmlDoc, groupNode);
			FieldManager.UpdateChildren(xmlDoc, groupNode);
		}

		/// <summary>
		/// Serializes the object's data.
		/// </summary>
		/// <param name="xmlDoc">Root document</param>
		/// <param name="groupNode">The current xml-node to insert onto</param>
		[Update]
		protected void Child_Update(XElement xmlDoc, XElement groupNode)
		{
			groupNode = SerializeItem(xmlDoc, groupNode);
			FieldManager.UpdateChildren(xmlDoc, groupNode);
		}

		/// <summary>
		/// Serializes the object's data.
		/// </summary>
		/// <param name="xmlDoc">Root document</param>
		/// <param name="groupNode">The current xml-node to insert onto</param>
		[DeleteSelf]
		protected void Child_DeleteSelf(XElement xmlDoc, XElement groupNode)
		{
			groupNode = SerializeItem(xmlDoc, groupNode);
			FieldManager.UpdateChildren(xmlDoc, groupNode);
		}

		/// <summary>
		/// Serializes the item and return the DBAction tag.
		/// </summary>
		/// <param name="xmlDoc">Root document</param>
		/// <param name="groupNode">The current xml-node to insert onto</param>
		private XElement SerializeItem(XElement xmlDoc, XElement groupNode)
		{
			// Insert and update write every field; a delete writes only the action and key, which
			// is enough to find the row.
			XElement node;
			if (!IsDeleted)
			{
				// The DBAction attribute comes from the CSLA state: IsNew gives "Insert",
				// otherwise "Update".
				node = new XElement("InvoiceTaxEntity",
					new XAttribute("DBAction", IsNew ? "Insert" : "Update"),
					new XAttribute("ITaxId", ReadProperty(InvoiceTaxIdProperty).ToString()),
					new XAttribute("TaxCodeId", ReadProperty(TaxCodeIDProperty).DBValue.ToString()),
					new XAttribute("SS", ReadProperty(ShowSeparatelyProperty).ToString()),
					new XAttribute("Amount", ReadProperty(TaxAmountProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)),
					new XAttribute("TaxRateId", ReadProperty(TaxRateIdProperty).ToString()),
					new XAttribute("AmountAdj", ReadProperty(TaxAmountAdjProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
					);
			}
			else
			{
				node = new XElement("InvoiceTaxEntity",
					new XAttribute("DBAction", "Delete"),
					new XAttribute("ITaxId", ReadProperty(InvoiceTaxIdProperty).ToString()));
			}

			// With no group node the element goes straight under the root document.
			if (groupNode != null)
			{
				groupNode.Add(node);
			}
			else
			{
				xmlDoc.Add(node);
			}

			return node;
		}

		#endregion //Data Access
	}

	#endregion //Free-Formed Code

	#region Custom PropertyInfo Delcarations

	public partial class InvoiceTaxEntity
	{
		#region Business Methods

		#endregion //Business Methods

		#region Foreign Keys

		/// <summary>
		/// Registration order sets the CSLA field index, so these must stay static readonly and be
		/// declared once per type.
		/// </summary>
		public static readonly PropertyInfo<Guid> InvoiceTaxIdProperty = RegisterProperty<Guid>(p => p.InvoiceTaxId);
		public static readonly PropertyInfo<IdentityField<Guid>> TaxCodeIDProperty = RegisterProperty<IdentityField<Guid>>(p => p.TaxCodeID);
		public static readonly PropertyInfo<bool> ShowSeparatelyProperty = RegisterProperty<bool>(p => p.ShowSeparately);
		public static readonly PropertyInfo<decimal> TaxAmountProperty = RegisterProperty<decimal>(p => p.TaxAmount);
		public static readonly PropertyInfo<decimal> TaxAmountAdjProperty = RegisterProperty<decimal>(p => p.TaxAmountAdj);
		public static readonly PropertyInfo<Guid> TaxRateIdProperty = RegisterProperty<Guid>(p => p.TaxRateId);

		#endregion //Foreign Keys

		#region Bound Properties

		/// <summary>
		/// Bound to the UI only; the delete action in the XML comes from IsDeleted, not from this
		/// flag.
		/// </summary>
		public static readonly PropertyInfo<bool> DeleteProperty = RegisterProperty<bool>(c => c.Delete);
		#endregion //Bound Properties
	}

	#endregion //Custom PropertyInfo Delcarations
}
