/*
 * Represents one milestone row as a CSLA child business object, owned either by a product record
 * or by a fixed-fee record. New instances come from NewChild, which goes through the data portal
 * to Child_Create; stored ones come from GetItem, which goes through Child_Fetch to Fetch and
 * reads one reader row. AddBusinessRules combines metadata-driven rules, text-driven Description
 * rules and two nested rules that require MRevAmt or MPct depending on the owner's RevenueMethod.
 * On save, Child_Insert, Child_Update and Child_DeleteSelf issue no database calls themselves;
 * each appends an XML element tagged with a DBAction to a shared XmlDocument and hands that
 * element to child objects.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Xml;
using Csla;
using Csla.Core;
using Csla.Data;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Globalization;

namespace Albezo.BusinessServices.Engagement
{
	/// <summary>
	/// Serializable so the object can travel through the CSLA data portal. Properties are
	/// registered with RegisterProperty and accessed through GetProperty and SetProperty, so the
	/// field manager owns the values.
	/// </summary>
	[Serializable()]
	public class MilestoneEntity : CPBusinessBase<MilestoneEntity>
	{
		#region Business Methods

		#region Getter and Setter Methods

		// Properties

		/* CreatedOn */
		public static readonly PropertyInfo<Csla.SmartDate> CreatedOnProperty = RegisterProperty<Csla.SmartDate>(p => p.CreatedOn);
		/// <summary>
		/// Read-only: only Fetch fills it, through LoadProperty, so a newly created milestone keeps
		/// a default SmartDate. SerializeItem does not write it.
		/// </summary>
		public Csla.SmartDate CreatedOn
		{
			get { return GetProperty(CreatedOnProperty); }
			// Has no setter - Column has no description defined
		}
		
		/* CreatedBy */
		public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
		/// <summary>
		/// Holds the creator's Guid together with the name columns read in Fetch; SerializeItem
		/// writes only its DBValue.
		/// </summary>
		public IdentityField<Guid> CreatedBy
		{
			get { return GetProperty(CreatedByProperty); }
			set { SetProperty(CreatedByProperty, value); }
		}
		
		/* UpdatedOn */
		public static readonly PropertyInfo<Csla.SmartDate> UpdatedOnProperty = RegisterProperty<Csla.SmartDate>(p => p.UpdatedOn);
		public Csla.SmartDate UpdatedOn
		{
			get { return GetProperty(UpdatedOnProperty); }
			// Has no setter - Column has no description defined
		}
		
		/* UpdatedBy */
		public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
		/// <summary>
		/// Nullable counterpart of CreatedBy, filled by GetNullableIdentityField so a row with no
		/// updater still loads.
		/// </summary>
		public IdentityField<Guid?> UpdatedBy
		{
			get { return GetProperty(UpdatedByProperty); }
			set { SetProperty(UpdatedByProperty, value); }
		}
		
		/* MilestoneID */
		public static readonly PropertyInfo<Guid> MilestoneIDProperty = RegisterProperty<Guid>(p => p.MilestoneID);
		/// <summary>
		/// Key of the milestone: Child_Create assigns a fresh Guid and Fetch reads the stored one.
		/// It is written as the MilestoneId attribute for every DBAction, including Delete.
		/// </summary>
		public Guid MilestoneID
		{
			get { return GetProperty(MilestoneIDProperty); }
			set { SetProperty(MilestoneIDProperty, value); }
		}
		
		/* Description */
		public static readonly PropertyInfo<string> descriptionProperty = RegisterProperty<string>(p => p.Description);
		public string Description
		{
			get { return GetProperty(descriptionProperty); }
			set { SetProperty(descriptionProperty, value); }
		}
		
		/* EngagementProductID */
		public static readonly PropertyInfo<Guid?> engagementProductIDProperty = RegisterProperty<Guid?>(p => p.EngagementProductID);
		/// <summary>
		/// Child_Create fills this or FixedFeeID, never both, depending on the criteria's
		/// EntityType. When null, SerializeItem writes an empty attribute, because
		/// Nullable&lt;Guid&gt;.ToString() returns an empty string.
		/// </summary>
		public Guid? EngagementProductID
		{
			get { return GetProperty(engagementProductIDProperty); }
			set { SetProperty(engagementProductIDProperty, value); }
		}
		
		/* FixedFeeID */
		public static readonly PropertyInfo<Guid?> fixedFeeIDProperty = RegisterProperty<Guid?>(p => p.FixedFeeID);
		/// <summary>
		/// Owner key used when EntityType is anything other than "ProductEntity"; serialized in the
		/// same way as EngagementProductID.
		/// </summary>
		public Guid? FixedFeeID
		{
			get { return GetProperty(fixedFeeIDProperty); }
			set { SetProperty(fixedFeeIDProperty, value); }
		}
		
		/* MPct */
		public static readonly PropertyInfo<decimal?> mPctProperty = RegisterProperty<decimal?>(p => p.MPct);
		/// <summary>
		/// Checked by ValidatePercentRequiredFieldRule only when the owner's RevenueMethod reads
		/// "4"; written with the invariant culture when it has a value.
		/// </summary>
		public decimal? MPct
		{
			get { return GetProperty(mPctProperty); }
			set { SetProperty(mPctProperty, value); }
		}
		
		/* CompDate */
		public static readonly PropertyInfo<Csla.SmartDate> compDateProperty = RegisterProperty<Csla.SmartDate>(p => p.CompDate);
		/// <summary>
		/// An empty SmartDate produces an empty CompDate attribute rather than a formatted date.
		/// </summary>
		public Csla.SmartDate CompDate
		{
			get { return GetProperty(compDateProperty); }
			set { SetProperty(compDateProperty, value); }
		}
		
		/* RevTent */
		public static readonly PropertyInfo<decimal?> revTentProperty = RegisterProperty<decimal?>(p => p.RevTent);
		/// <summary>
		/// Loaded by Fetch and editable through the setter; SerializeItem does not include it among
		/// the attributes it writes.
		/// </summary>
		public decimal? RevTent
		{
			get { return GetProperty(revTentProperty); }
			set { SetProperty(revTentProperty, value); }
		}
		
		/* RevRec */
		public static readonly PropertyInfo<decimal?> revRecProperty = RegisterProperty<decimal?>(p => p.RevRec);
		/// <summary>
		/// Loaded by Fetch like RevTent and also absent from the attributes SerializeItem writes.
		/// </summary>
		public decimal? RevRec
		{
			get { return GetProperty(revRecProperty); }
			set { SetProperty(revRecProperty, value); }
		}
		
		/* RevRecDate */
		public static readonly PropertyInfo<Csla.SmartDate> revRecDateProperty = RegisterProperty<Csla.SmartDate>(p => p.RevRecDate);
		/// <summary>
		/// Fetch reads this with GetSmartDate, so a database null arrives as an empty SmartDate.
		/// </summary>
		public Csla.SmartDate RevRecDate
		{
			get { return GetProperty(revRecDateProperty); }
			set { SetProperty(revRecDateProperty, value); }
		}
		
		/* DrGL */
		public static readonly PropertyInfo<IdentityField<Guid>> drGLProperty = RegisterProperty<IdentityField<Guid>>(p => p.DrGL);
		/// <summary>
		/// Read in Fetch as an id with a description column; only the DBValue reaches the XML.
		/// </summary>
		public IdentityField<Guid> DrGL
		{
			get { return GetProperty(drGLProperty); }
			set { SetProperty(drGLProperty, value); }
		}
		
		/* CrGL */
		public static readonly PropertyInfo<IdentityField<Guid>> crGLProperty = RegisterProperty<IdentityField<Guid>>(p => p.CrGL);
		/// <summary>
		/// Loaded and serialized in the same way as DrGL.
		/// </summary>
		public IdentityField<Guid> CrGL
		{
			get { return GetProperty(crGLProperty); }
			set { SetProperty(crGLProperty, value); }
		}
		
		/* MBillAmt */
		public static readonly PropertyInfo<decimal?> mBillAmtProperty = RegisterProperty<decimal?>(p => p.MBillAmt);
		/// <summary>
		/// Loaded by Fetch but not written by SerializeItem.
		/// </summary>
		public decimal? MBillAmt
		{
			get { return GetProperty(mBillAmtProperty); }
			set { SetProperty(mBillAmtProperty, value); }
		}
		
		/* MRevAmt */
		public static readonly PropertyInfo<decimal?> mRevAmtProperty = RegisterProperty<decimal?>(p => p.MRevAmt);
		/// <summary>
		/// Checked by ValidateAmountRequiredFieldRule only when the owner's RevenueMethod reads
		/// "3"; the rule also bounds its range.
		/// </summary>
		public decimal? MRevAmt
		{
			get { return GetProperty(mRevAmtProperty); }
			set { SetProperty(mRevAmtProperty, value); }
		}
		
		/* RevAdj */
		public static readonly PropertyInfo<decimal?> revAdjProperty = RegisterProperty<decimal?>(p => p.RevAdj);
		/// <summary>
		/// Loaded by Fetch; SerializeItem does not write it.
		/// </summary>
		public decimal? RevAdj
		{
			get { return GetProperty(revAdjProperty); }
			set { SetProperty(revAdjProperty, value); }
		}
		#endregion

		#region Business Rules
		
		/// <summary>
		/// Add the business rules for the object.
		/// </summary>
		protected override void AddBusinessRules() 
		{
			// Base rules are registered first, and the rules added below are then layered on top
			// of them.
			base.AddBusinessRules();

			// Page-content keys requested together with the type name; AddRules looks up "91068"
			// in the returned list to build the Description messages.
			MobileList<string> pcToLoad = new MobileList<string>();
			pcToLoad.Add("99999");
			pcToLoad.Add("99998");
			pcToLoad.Add("91068");
			pcToLoad.Add("92645");

			// Running the loader command returns both the page content and the metadata list that
			// AddRules consumes.
			BusinessRulesLoaderCommand cmd = BusinessRulesLoaderCommand.Execute(pcToLoad, 
				typeof(MilestoneEntity).Name);

			AddRules(cmd.PageContent, cmd.MetaData);		
		}
		
		/// <summary>
		/// Each source is optional: a null metadata list skips the metadata rules, and a null
		/// page-content list skips every rule added in the second block.
		/// </summary>
		private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData) 
		{
			if (metaData != null)
			{
				// Metadata rules are attached to this object's rule set and field manager in
				// entity-rules mode.
				metaData.AddMetaDataRules(this.BusinessRules, this.FieldManager, CPMetadataMode.EntityRules);
			}
			
			if (pc != null)
			{
				// Description is both required and limited to 255 characters, and both rules use
				// the same "91068" text as their message.
				this.BusinessRules.AddRule(
					new StringRequiredRule(
						descriptionProperty,
						pc.GetPageContentValue("91068")));
				this.BusinessRules.AddRule(
					new StringMaxLengthRule(
						descriptionProperty,
						pc.GetPageContentValue("91068"),
						255));
				// Both custom rules get an empty caption and error code -9; they fetch their own
				// message text when they run.
				this.BusinessRules.AddRule(
					new ValidateAmountRequiredFieldRule(
						mRevAmtProperty, string.Empty, -9));
				this.BusinessRules.AddRule(
					new ValidatePercentRequiredFieldRule(
						mPctProperty,  string.Empty, -9));
			}
		}				
		#endregion
		
		#region Factory Methods
		/// <summary>
		/// Turning off IEditableObject stops data-binding BeginEdit and CancelEdit calls from
		/// taking snapshots and restoring them on this child.
		/// </summary>
		public MilestoneEntity()
		{
			this.DisableIEditableObject = true;
		}

		/// <summary>
		/// The data portal forwards the same criteria to Child_Create.
		/// </summary>
		internal static MilestoneEntity NewChild(CriteriaCreateByXML criteria)
		{
			return DataPortal.CreateChild<MilestoneEntity>(criteria);
		}

		/// <summary>
		/// The reader must already be positioned on a row; Child_Fetch reads only the current row
		/// and does not advance it.
		/// </summary>
		internal static MilestoneEntity GetItem(CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<MilestoneEntity>(reader);
		}

		/// <summary>
		/// Empty hook, called by both Child_Create and Child_Fetch before any properties are
		/// loaded.
		/// </summary>
		protected void InitializeLists()
		{
		}
		
		/// <summary>
		/// RunLocal keeps creation on the calling side, since no data access is needed.
		/// </summary>
		[RunLocal()]
		protected void Child_Create(CriteriaCreateByXML criteria)
		{
			// Identity fields are prepared before any LoadProperty, so later loads do not run into
			// uninitialized identity values.
			this.InitializeIdentityFields();
			InitializeLists();

			this.LoadProperty(MilestoneIDProperty, Guid.NewGuid());
			
			// Exact, case-sensitive comparison: ("ProductEntity", g) sets EngagementProductID to
			// g, while "FixedFeeEntity", "productentity" or null all set FixedFeeID instead.
			if (criteria.EntityType == "ProductEntity")
				this.LoadProperty(engagementProductIDProperty, criteria.EntityId);
			else
				this.LoadProperty(fixedFeeIDProperty, criteria.EntityId);
			
			// LoadProperty does not trigger rules, so they are checked explicitly. A new milestone
			// with an empty Description therefore starts out invalid.
			this.BusinessRules.CheckRules();
		}
		
		protected void Child_Fetch(CPSafeDataReader reader)
		{
			// Same setup order as Child_Create; Fetch then replaces the defaults with the stored
			// values.
			this.InitializeIdentityFields();
			InitializeLists();
			this.Fetch(reader);
			// Rules run after loading so stored data that breaks a rule shows up at once.
			this.BusinessRules.CheckRules();
		}

		#endregion
		
		#region Data Access Methods
		
		/// <summary>
		/// Every named column must be present in the reader. Identity fields combine an id column
		/// with one or two display-name columns.
		/// </summary>
		private void Fetch(CPSafeDataReader reader)
		{
			this.LoadProperty(MilestoneIDProperty, reader.GetGuid("MilestoneID"));
			this.LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
			this.LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
			this.LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
			this.LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
			this.LoadProperty(descriptionProperty, reader.GetString("Description"));
			this.LoadProperty(engagementProductIDProperty, reader.GetNullableGuid("EngagementProductID"));
			this.LoadProperty(fixedFeeIDProperty, reader.GetNullableGuid("FixedFeeID"));
			this.LoadProperty(mPctProperty, reader.GetNullableDecimal("MPct"));
			this.LoadProperty(compDateProperty, reader.GetSmartDate("CompDate"));
			this.LoadProperty(revTentProperty, reader.GetNullableDecimal("RevTent"));
			this.LoadProperty(revRecProperty, reader.GetNullableDecimal("RevRec"));
			this.LoadProperty(revRecDateProperty, reader.GetSmartDate("RevRecDate"));
			this.LoadProperty(drGLProperty, reader.GetIdentityField("DrGL", "DrGLDescription"));
			this.LoadProperty(crGLProperty, reader.GetIdentityField("CrGL", "CrGLDescription"));
			this.LoadProperty(mBillAmtProperty, reader.GetNullableDecimal("MBillAmt"));
			this.LoadProperty(mRevAmtProperty, reader.GetNullableDecimal("MRevAmt"));
			this.LoadProperty(revAdjProperty, reader.GetNullableDecimal("RevAdj"));
		}

		/// <summary>
		/// Appends an element whose DBAction comes from the object's state, then passes that
		/// element as the group node to child objects so their elements nest inside it.
		/// </summary>
		protected void Child_Insert(XmlDocument xmlDoc, XmlElement groupNode)
		{
			groupNode = SerializeItem(xmlDoc, groupNode);
			this.FieldManager.UpdateChildren(xmlDoc, groupNode);
		}
		
		/// <summary>
		/// Identical body to Child_Insert; the Update action comes from IsNew being false inside
		/// SerializeItem.
		/// </summary>
		protected void Child_Update(XmlDocument xmlDoc, XmlElement groupNode)
		{
			groupNode = SerializeItem(xmlDoc, groupNode);
			this.FieldManager.UpdateChildren(xmlDoc, groupNode);
		}
		
		/// <summary>
		/// Because IsDeleted is true here, SerializeItem writes only DBAction and MilestoneId.
		/// </summary>
		protected void Child_DeleteSelf(XmlDocument xmlDoc, XmlElement groupNode)
		{
			groupNode = SerializeItem(xmlDoc, groupNode);
			this.FieldManager.UpdateChildren(xmlDoc, groupNode);
		}
		
		#endregion
		
		#region Serialization

		/// <summary>
		/// Builds one element named after the type and attaches it under groupNode, or under the
		/// document root when groupNode is null.
		/// </summary>
		private XmlElement SerializeItem(XmlDocument xmlDoc, XmlElement groupNode)
		{
			XmlElement node = xmlDoc.CreateElement(nameof(MilestoneEntity));

			XmlAttribute attr = xmlDoc.CreateAttribute("DBAction");
			// IsDeleted is tested first: a deleted object gets "Delete" even if it is also new;
			// otherwise new gives "Insert" and anything else "Update".
			attr.Value = this.IsDeleted ? "Delete" : this.IsNew ? "Insert" : "Update";
			node.Attributes.Append(attr);

			attr = xmlDoc.CreateAttribute("MilestoneId");
			attr.Value = this.ReadProperty(MilestoneIDProperty).ToString();
			node.Attributes.Append(attr);
			
			// Data attributes are written only for inserts and updates.
			if (!this.IsDeleted)
			{
				attr = xmlDoc.CreateAttribute("Description");
				attr.Value = this.ReadProperty(descriptionProperty);
				node.Attributes.Append(attr);

				attr = xmlDoc.CreateAttribute("EngagementProductID");
				attr.Value = this.ReadProperty(engagementProductIDProperty).ToString();
				node.Attributes.Append(attr);

				attr = xmlDoc.CreateAttribute("FixedFeeID");
				attr.Value = this.ReadProperty(fixedFeeIDProperty).ToString();
				node.Attributes.Append(attr);

				attr = xmlDoc.CreateAttribute("MPct");
				// A null MPct still produces an MPct attribute, but with an empty value. The
				// invariant format writes 12.5 as "12.5" in every culture.
				if (this.ReadProperty(mPctProperty).HasValue)
				{
					attr.Value = this.ReadProperty(mPctProperty).Value.ToString(NumberFormatInfo.InvariantInfo);
				}
				node.Attributes.Append(attr);

				attr = xmlDoc.CreateAttribute("CompDate");
				// RoundtripKind keeps the DateTime kind in the text, so UTC and local dates stay
				// distinguishable.
				if (!this.ReadProperty(compDateProperty).IsEmpty)
				{
					attr.Value = XmlConvert.ToString(this.ReadProperty(compDateProperty).Date, XmlDateTimeSerializationMode.RoundtripKind);
				}
				node.Attributes.Append(attr);

				attr = xmlDoc.CreateAttribute("DrGL");
				attr.Value = this.ReadProperty(drGLProperty).DBValue.ToString();
				node.Attributes.Append(attr);

				attr = xmlDoc.CreateAttribute("CrGL");
				attr.Value = this.ReadProperty(crGLProperty).DBValue.ToString();
				node.Attributes.Append(attr);

				attr = xmlDoc.CreateAttribute("MRevAmt");
				if (this.ReadProperty(mRevAmtProperty).HasValue)
				{
					attr.Value = this.ReadProperty(mRevAmtProperty).Value.ToString(NumberFormatInfo.InvariantInfo);
				}
				node.Attributes.Append(attr);

				attr = xmlDoc.CreateAttribute("CreatedBy");
				attr.Value = this.ReadProperty(CreatedByProperty).DBValue.ToString();
				node.Attributes.Append(attr);

				attr = xmlDoc.CreateAttribute("UpdatedBy");
				attr.Value = this.ReadProperty(UpdatedByProperty).DBValue.ToString();
				node.Attributes.Append(attr);
			}

			// Without a group node the document must already have a root element, because the node
			// is appended to DocumentElement.
			if (groupNode != null)
			{
				groupNode.AppendChild(node);
			}
			else
			{
				xmlDoc.DocumentElement.AppendChild(node);
			}

			return node; // return the node for further child creation, e.g. entity details
		}
		#endregion
		
		#region Criteria
		/// <summary>
		/// Creation criteria naming the owner type and the owner id; Child_Create reads both.
		/// </summary>
		[Serializable]
		protected internal class CriteriaCreateByXML : CPCriteriaBase<CriteriaCreateByXML>
		{
			public static readonly PropertyInfo<string> EntityTypeProperty = RegisterProperty<string>(c => c.EntityType);
			/// <summary>
			/// Compared against "ProductEntity" in Child_Create to decide which owner key to set.
			/// </summary>
			internal string EntityType
			{
				get { return ReadProperty(EntityTypeProperty); }
				set { LoadProperty(EntityTypeProperty, value); }
			}

			public static readonly PropertyInfo<Guid> EntityIdProperty = RegisterProperty<Guid>(c => c.EntityId);
			internal Guid EntityId
			{
				get { return ReadProperty(EntityIdProperty); }
				set { LoadProperty(EntityIdProperty, value); }
			}

			internal CriteriaCreateByXML()
			{}

			/// <summary>
			/// Used to build the criteria passed to NewChild.
			/// </summary>
			internal CriteriaCreateByXML(string entityType, Guid entityId)
			{
				this.EntityType = entityType;
				this.EntityId = entityId;
			}
		}
		#endregion

		#region Validation
		
		/// <summary>
		/// Requires and bounds MRevAmt, but only for milestones whose owning record uses revenue
		/// method "3".
		/// </summary>
		private class ValidateAmountRequiredFieldRule : CPBusinessRule
		{
			/// <summary>
			/// Bounds of roughly ±10^23 with two decimals: 1E23 exceeds MaximumAmount by 0.01 and
			/// is rejected.
			/// </summary>
			private const decimal MaximumAmount = 99999999999999999999999.99m;
			private const decimal MinimumAmount = -99999999999999999999999.99m;

			public ValidateAmountRequiredFieldRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) : 
				base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
			{
				// Declaring the primary property as an input lets it be re-checked whenever
				// MRevAmt changes.
				this.InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };
			}

			protected override void Execute(Csla.Rules.IRuleContext context)
			{
				// The rule is added only in MilestoneEntity.AddRules, so the target is always a
				// MilestoneEntity.
				MilestoneEntity currentObject = (MilestoneEntity)context.Target;
				
				string milestoneIsEmpty;
				string milestoneOutOfRange;
				
				// The owner is found by matching type names up the Parent chain. With a null
				// parent or any other list type, no check runs and no error is added.
				if (currentObject.Parent != null && currentObject.Parent.GetType().Name == "FixedFeeMilestoneEntityList")
				{
					if (((FixedFeeMilestoneEntityList)currentObject.Parent).Parent.GetType().Name == "FixedFeeScheduleEntity")
					{
						// RevenueMethod is compared as text; only the string "3" activates the
						// check.
						if (((FixedFeeScheduleEntity)((FixedFeeMilestoneEntityList)currentObject.Parent).Parent).RevenueMethod.ToString().ToString().Equals("3"))
						{
							// A null amount gets the "62568" message. A non-null amount outside
							// the bounds gets the "56566" message, formatted with the minimum and
							// maximum.
							if (currentObject.MRevAmt == null)
							{
								milestoneIsEmpty = PageContentNameValueList.GetStrings("62568").GetPageContentValue("62568");
								context.AddErrorResult(this.PrimaryProperty, milestoneIsEmpty);
							}

							else if (currentObject.MRevAmt > MaximumAmount || currentObject.MRevAmt < MinimumAmount)
							{
								milestoneOutOfRange = PageContentNameValueList.GetStrings("56566").GetPageContentValue("56566", MinimumAmount.ToString(), MaximumAmount.ToString());
								context.AddErrorResult(this.PrimaryProperty, milestoneOutOfRange);
							}

						}
					}
					
					else if (((FixedFeeEntity)((FixedFeeMilestoneEntityList)currentObject.Parent).Parent).RevenueMethod.ToString().ToString().Equals("3"))
					{
						// This branch runs when the list's parent is not named
						// FixedFeeScheduleEntity; that parent is cast to FixedFeeEntity and the
						// same null and range checks are applied.
						if (currentObject.MRevAmt == null)
						{
							milestoneIsEmpty = PageContentNameValueList.GetStrings("62568").GetPageContentValue("62568");
							context.AddErrorResult(this.PrimaryProperty, milestoneIsEmpty);
						}

						else if (currentObject.MRevAmt > MaximumAmount || currentObject.MRevAmt < MinimumAmount)
						{
							milestoneOutOfRange = PageContentNameValueList.GetStrings("56566").GetPageContentValue("56566", MinimumAmount.ToString(), MaximumAmount.ToString());
							context.AddErrorResult(this.PrimaryProperty, milestoneOutOfRange);
						}
					}
				}
				else if (currentObject.Parent != null && currentObject.Parent.GetType().Name == "ProductMilestoneEntityList")
				{
					// Milestones in a product list go through ProductEntity's RevenueMethod, with
					// checks identical to the fixed-fee paths.
					if (((ProductEntity)((ProductMilestoneEntityList)currentObject.Parent).Parent).RevenueMethod.ToString().Equals("3"))
					{
						if (currentObject.MRevAmt == null)
						{
							milestoneIsEmpty = PageContentNameValueList.GetStrings("62568").GetPageContentValue("62568");
							context.AddErrorResult(this.PrimaryProperty, milestoneIsEmpty);
						}

						else if (currentObject.MRevAmt > MaximumAmount || currentObject.MRevAmt < MinimumAmount)
						{
							milestoneOutOfRange = PageContentNameValueList.GetStrings("56566").GetPageContentValue("56566", MinimumAmount.ToString(), MaximumAmount.ToString());
							context.AddErrorResult(this.PrimaryProperty, milestoneOutOfRange);
						}
					}
				}
		   }
		}

		/// <summary>
		/// Same parent-walking structure as the amount rule, but it checks MPct and activates when
		/// RevenueMethod reads "4".
		/// </summary>
		private class ValidatePercentRequiredFieldRule : CPBusinessRule
		{
			/// <summary>
			/// Inclusive bounds: 0 and 100 pass, while -1 and 100.5 give the "90814" message.
			/// </summary>
			private const decimal MinimumPercent = 0m;
			private const decimal MaximumPercent = 100m;

			public ValidatePercentRequiredFieldRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) : 
				base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
			{
				this.InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };
			}

			protected override void Execute(Csla.Rules.IRuleContext context)
			{
                MilestoneEntity currentObject = (MilestoneEntity)context.Target;
				
				string milestonePercentIsEmpty;
				string milestonePercentOutOfRange;
				
				if (currentObject.Parent != null && currentObject.Parent.GetType().Name == "FixedFeeMilestoneEntityList")
				{
					if (((FixedFeeMilestoneEntityList)currentObject.Parent).Parent.GetType().Name == "FixedFeeScheduleEntity")
					{
						// Percentage checks apply only under revenue method "4", so a milestone
						// under method "3" never needs MPct.
						if (((FixedFeeScheduleEntity)((FixedFeeMilestoneEntityList)currentObject.Parent).Parent).RevenueMethod.ToString().ToString().Equals("4"))
						{
							// A null percentage gets the "92645" text, which is also one of the
							// keys preloaded in AddBusinessRules.
							if (currentObject.MPct == null)
							{
								milestonePercentIsEmpty = PageContentNameValueList.GetStrings("92645").GetPageContentValue("92645");
								context.AddErrorResult(this.PrimaryProperty, milestonePercentIsEmpty);
							}

							else if (currentObject.MPct < MinimumPercent || currentObject.MPct > MaximumPercent)
							{
								milestonePercentOutOfRange = PageContentNameValueList.GetStrings("90814").GetPageContentValue("90814", MinimumPercent.ToString(), MaximumPercent.ToString());
								context.AddErrorResult(this.PrimaryProperty, milestonePercentOutOfRange);
							}
						}
					}
					
					else if (((FixedFeeEntity)((FixedFeeMilestoneEntityList)currentObject.Parent).Parent).RevenueMethod.ToString().ToString().Equals("4"))
					{
						if (currentObject.MPct == null)
						{
							milestonePercentIsEmpty = PageContentNameValueList.GetStrings("92645").GetPageContentValue("92645");
							context.AddErrorResult(this.PrimaryProperty, milestonePercentIsEmpty);
						}

						else if (currentObject.MPct < MinimumPercent || currentObject.MPct > MaximumPercent)
						{
							milestonePercentOutOfRange = PageContentNameValueList.GetStrings("90814").GetPageContentValue("90814", MinimumPercent.ToString(), MaximumPercent.ToString());
							context.AddErrorResult(this.PrimaryProperty, milestonePercentOutOfRange);
						}
	
					}
				}
				else if (currentObject.Parent != null && currentObject.Parent.GetType().Name == "ProductMilestoneEntityList")
				{
					// Product-owned milestones are validated through the ProductEntity parent,
					// with the same required and 0 to 100 checks.
					if (((ProductEntity)((ProductMilestoneEntityList)currentObject.Parent).Parent).RevenueMethod.ToString().Equals("4"))
					{
						if (currentObject.MPct == null)
						{
							milestonePercentIsEmpty = PageContentNameValueList.GetStrings("92645").GetPageContentValue("92645");
							context.AddErrorResult(this.PrimaryProperty, milestonePercentIsEmpty);
						}

						else if (currentObject.MPct < MinimumPercent || currentObject.MPct > MaximumPercent)
						{
							milestonePercentOutOfRange = PageContentNameValueList.GetStrings("90814").GetPageContentValue("90814", MinimumPercent.ToString(), MaximumPercent.ToString());
							context.AddErrorResult(this.PrimaryProperty, milestonePercentOutOfRange);
						}

					}
				}
		   }
		}

		#endregion
		
		#endregion
	}
}
