/*
 * Represents one tax schedule line of an invoice as a CSLA child object. A new line gets a fresh
 * id plus the parent invoice's date and tax-on-record-date flag; otherwise the line is loaded from
 * the current row of a data reader. On save, the parent passes down an XML root and an optional
 * group node to Child_Insert, Child_Update or Child_DeleteSelf. Each of these appends this item's
 * element through SerializeItem and then passes that element to FieldManager.UpdateChildren as the
 * group node. The rules, built from page content loaded by BusinessRulesLoaderCommand, are
 * GUID-required checks on the two id properties.
 */
using System;
using System.Data;
using System.Xml;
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
	public partial class InvoiceTaxScheduleEntity : CPBusinessBase<InvoiceTaxScheduleEntity>
	{
		#region Business Methods

		/// <summary>
		/// Has no setter; only Child_Create (a new GUID) or Fetch sets it, and it is written as
		/// ITSchId in every action, including Delete.
		/// </summary>
		public Guid InvoiceTaxScheduleId
		{
			get { return GetProperty<Guid>(InvoiceTaxScheduleIdProperty); }
		}

		/// <summary>
		/// SerializeItem writes its DBValue as TSchId; Fetch builds it from the TaxScheduleId and
		/// TaxScheduleName columns.
		/// </summary>
		public IdentityField<Guid> TaxScheduleID
		{
			get { return GetProperty<IdentityField<Guid>>(TaxScheduleIDProperty); }
			set { SetProperty(TaxScheduleIDProperty, value); }
		}

		public decimal TaxScheduleAmount
		{
			get { return GetProperty<decimal>(TaxScheduleAmountProperty); }
			set { SetProperty(TaxScheduleAmountProperty, value); }
		}

		public decimal TaxScheduleAmountAdj
		{
			get { return GetProperty<decimal>(TaxScheduleAmountAdjProperty); }
			set { SetProperty(TaxScheduleAmountAdjProperty, value); }
		}

		/// <summary>
		/// Loaded from the NetTaxScheduleAmount column, but SerializeItem does not write it, so it
		/// never reaches the saved XML.
		/// </summary>
		public decimal NetTaxScheduleAmount
		{
			get { return GetProperty<decimal>(NetTaxScheduleAmountProperty); }
			set { SetProperty(NetTaxScheduleAmountProperty, value); }
		}

		/// <summary>
		/// Read from the TaxSchEffectiveDate column and written back as the EffDate attribute.
		/// </summary>
		public SmartDate TaxScheduleEffDate
		{
			get { return GetProperty<SmartDate>(TaxScheduleEffDateProperty); }
			set { SetProperty(TaxScheduleEffDateProperty, value); }
		}

		#endregion //Business Methods

		#region Bound Properties
		
		/// <summary>
		/// Set only in Child_Create from the parent invoice; Fetch does not load it, so fetched
		/// items keep the SmartDate default unless a caller sets it.
		/// </summary>
		public SmartDate InvoiceDate
		{
			get { return GetProperty<SmartDate>(InvoiceDateProperty); }
			set { SetProperty(InvoiceDateProperty, value); }
		}

		public bool TaxOnRecordDate
		{
			get { return GetProperty<bool>(TaxOnRecordDateProperty); }
			set { SetProperty(TaxOnRecordDateProperty, value); }
		}

		/// <summary>
		/// Loaded by Fetch but, like the other bound properties, left out of the XML that
		/// SerializeItem writes.
		/// </summary>
		public decimal TaxSchedulePercent
		{
			get { return GetProperty<decimal>(TaxSchedulePercentProperty); }
			set { SetProperty(TaxSchedulePercentProperty, value); }
		}

		public int TSchEffectiveValue
		{
			get { return GetProperty<int>(TSchEffectiveValueProperty); }
			set { SetProperty(TSchEffectiveValueProperty, value); }
		}

		/// <summary>
		/// A plain flag: SerializeItem picks the Delete action from IsDeleted, never from this
		/// property.
		/// </summary>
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

			MobileList<string> csList = new MobileList<string>();
			csList.Add(BusinessRulesLoaderCommand.PageContent_JobCostingEditPageContentName_PlainText);
			csList.Add(BusinessRulesLoaderCommand.PageContent_JobCostingHelpPageContentName_PlainText);
			// The command is run for the edit and help page content names with an empty second
			// argument; its PageContent supplies the text given to each rule.
			BusinessRulesLoaderCommand brlc = BusinessRulesLoaderCommand.Execute(csList, String.Empty);
			AddRules(brlc.PageContent, brlc.MetaData);
		}

		/// <summary>
		/// Adds the rules.
		/// </summary>
		/// <param name="pc">Contains the page context and metadata</param>
		private void AddRules(Albezo.CommonServices.BO.Globalization.PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
		{
			// When the loader returns no page content, no required-id rules are added at all.
			if (pc != null)
			{
				// Each rule gets the value looked up under its own key plus the same two fixed
				// arguments; the metaData parameter is not used.
				BusinessRules.AddRule(new GuidRequiredRule(InvoiceTaxScheduleIdProperty, pc.GetPageContentValue("X-InvoiceTaxScheduleId"), "60055", -9));
				BusinessRules.AddRule(new GuidRequiredRule(TaxScheduleIDProperty, pc.GetPageContentValue("X-TaxScheduleID"), "60055", -9));
			}
		}

		#endregion //Business Rules

		#region CommonAuthorizationMethods

		#endregion //CommonAuthorizationMethods

		#region Factory Methods

		public InvoiceTaxScheduleEntity()
		{
			/* Use factory methods and do not use direct creation.*/
			DisableIEditableObject = true;
		}

		internal static InvoiceTaxScheduleEntity GetItem(CPSafeDataReader reader)
		{
			// Goes through the data portal so that Child_Fetch(CPSafeDataReader) runs on the
			// reader's current row; the caller must already have called Read.
			return DataPortal.FetchChild<InvoiceTaxScheduleEntity>(reader);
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
		/// Loads default values for the <see cref="InvoiceTaxScheduleEntity"/> child object.
		/// </summary>
		/// <param name="criteria">Contains the crteria and parent object.</param>
		[RunLocal]
		protected void Child_Create(SingleCriteria<InvoiceTaxScheduleEntity, InvoiceEntity> criteria)
		{
			// Sets tracking values (e.g. IsNew)for the bo.
			InitializeIdentityFields();
			InitializeLists();

			// The id is made here, so a new item already has its ITSchId when first serialized
			// with DBAction Insert.
			LoadProperty<Guid>(InvoiceTaxScheduleIdProperty, Guid.NewGuid());
			// criteria.Value is the parent InvoiceEntity; if it is null, this line throws a
			// NullReferenceException.
			LoadProperty(InvoiceDateProperty, criteria.Value.InvoiceDate);
			LoadProperty(TaxOnRecordDateProperty, criteria.Value.TaxOnRecordDate);

			// Rules are checked after the defaults are loaded, so broken rules reflect the values
			// this item starts with.
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Loads an <see cref="InvoiceTaxScheduleEntity"/> child object from the database.
		/// </summary>
		/// <param name="reader"><see cref="CPSafeDataReader"/> object with domain model values.</param>
		[RunLocal]
		protected void Child_Fetch(CPSafeDataReader reader)
		{
			// Sets tracking values (e.g. IsNew)for the bo.
			InitializeIdentityFields();
			InitializeLists();

			// Fetch reads only the row the reader is positioned on and never advances it.
			Fetch(reader);

			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Performs the fetch functionality without the overhead of setting tracking values.
		/// </summary>
		[RunLocal]
		protected void Fetch(CPSafeDataReader reader)
		{
			LoadProperty(InvoiceTaxScheduleIdProperty, reader.GetGuid("InvoiceTaxScheduleId"));
			LoadProperty(TaxScheduleIDProperty, reader.GetIdentityField("TaxScheduleId", "TaxScheduleName"));
			LoadProperty(TaxScheduleAmountProperty, reader.GetDecimal("TaxScheduleAmount"));
			LoadProperty(TaxScheduleAmountAdjProperty, reader.GetDecimal("TaxScheduleAmountAdj"));
			LoadProperty(NetTaxScheduleAmountProperty, reader.GetDecimal("NetTaxScheduleAmount"));
			// The column name is TaxSchEffectiveDate, which differs from the property name.
			LoadProperty(TaxScheduleEffDateProperty, reader.GetSmartDate("TaxSchEffectiveDate"));
			LoadProperty(TaxSchedulePercentProperty, reader.GetDecimal("TaxSchedulePercent"));
			LoadProperty(TSchEffectiveValueProperty, reader.GetInt32("TSchEffectiveValue"));
		}

		/// <summary>
		/// Serializes the object's data.
		/// </summary>
		/// <param name="xmlDoc">Root document</param>
		/// <param name="groupNode">The current xml-node to insert onto</param>
		[Insert]
		protected void Child_Insert(XElement xmlDoc, XElement groupNode)
		{
			// The element that SerializeItem returns becomes the group node, so any child updates
			// nest inside this item's element.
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
			XElement node;
			// A deleted item writes only DBAction Delete and its id; otherwise IsNew chooses
			// Insert or Update and all saved fields are written.
			if (!IsDeleted)
			{
				// Amounts use invariant formatting, so 1234.5 is written as 1234.5 under any
				// thread culture. EffDate goes through XmlConvert with RoundtripKind, which keeps
				// the DateTime's Kind, e.g. a trailing Z for UTC.
				node = new XElement("InvoiceTaxScheduleEntity",
					new XAttribute("DBAction", IsNew ? "Insert" : "Update"),
					new XAttribute("ITSchId", ReadProperty(InvoiceTaxScheduleIdProperty).ToString()),
					new XAttribute("TSchId", ReadProperty(TaxScheduleIDProperty).DBValue.ToString()),
					new XAttribute("Amount", ReadProperty(TaxScheduleAmountProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)),
					new XAttribute("AmountAdj", ReadProperty(TaxScheduleAmountAdjProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)),
					new XAttribute("EffDate", XmlConvert.ToString(ReadProperty(TaxScheduleEffDateProperty).Date, XmlDateTimeSerializationMode.RoundtripKind))
					);
			}
			else
			{
				node = new XElement("InvoiceTaxScheduleEntity",
					new XAttribute("DBAction", "Delete"),
					new XAttribute("ITSchId", ReadProperty(InvoiceTaxScheduleIdProperty).ToString()));
			}

			// Without a group node, the element goes directly under the root document.
			if (groupNode != null)
			{
				groupNode.Add(node);
			}
			else
			{
				xmlDoc.Add(node);
			}

			// Returning the new element lets the Child_ methods pass it to UpdateChildren as the
			// parent node.
			return node;
		}

		#endregion //Data Access
	}

	#endregion //Free-Formed Code

	#region Custom PropertyInfo Delcarations

	public partial class InvoiceTaxScheduleEntity
	{
		#region Business Methods

		#endregion //Business Methods

		#region Foreign Keys

		public static readonly PropertyInfo<Guid> InvoiceTaxScheduleIdProperty = RegisterProperty<Guid>(p => p.InvoiceTaxScheduleId);
		public static readonly PropertyInfo<IdentityField<Guid>> TaxScheduleIDProperty = RegisterProperty<IdentityField<Guid>>(p => p.TaxScheduleID);
		public static readonly PropertyInfo<decimal> TaxScheduleAmountProperty = RegisterProperty<decimal>(p => p.TaxScheduleAmount);
		public static readonly PropertyInfo<decimal> TaxScheduleAmountAdjProperty = RegisterProperty<decimal>(p => p.TaxScheduleAmountAdj);
		public static readonly PropertyInfo<decimal> NetTaxScheduleAmountProperty = RegisterProperty<decimal>(p => p.NetTaxScheduleAmount);
		public static readonly PropertyInfo<SmartDate> TaxScheduleEffDateProperty = RegisterProperty<SmartDate>(p => p.TaxScheduleEffDate);

		#endregion //Foreign Keys

		#region Bound Properties

		public static readonly PropertyInfo<SmartDate> InvoiceDateProperty = RegisterProperty<SmartDate>(c => c.InvoiceDate);
		public static readonly PropertyInfo<bool> TaxOnRecordDateProperty = RegisterProperty<bool>(c => c.TaxOnRecordDate);
		public static readonly PropertyInfo<decimal> TaxSchedulePercentProperty = RegisterProperty<decimal>(c => c.TaxSchedulePercent);
		public static readonly PropertyInfo<int> TSchEffectiveValueProperty = RegisterProperty<int>(c => c.TSchEffectiveValue);
		public static readonly PropertyInfo<bool> DeleteProperty = RegisterProperty<bool>(c => c.Delete);
		#endregion //Bound Properties
	}

	#endregion //Custom PropertyInfo Delcarations
}
