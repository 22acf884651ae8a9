using System;
using System.Linq;
using System.Data.SqlTypes;
using System.Collections.Specialized;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Portfolio
{
	/// <summary>
	/// PortfolioItemEntity list object.
	/// </summary>
	/// <remarks>
	/// This is a generated <see cref="PortfolioItemEntityList"/> business object.	
	/// </remarks>
	[Serializable]
	public class PortfolioItemEntityList : CPBusinessListBase<PortfolioItemEntityList, PortfolioItemEntity>
	{
		#region Root Element Methods

		/// <summary>
		/// Adds a new <see cref="PortfolioItemEntity"/> item to the collection.
		/// </summary>
		/// <returns>The added <see cref="PortfolioItemEntity"/> item.</returns>
		public PortfolioItemEntity NewItem()
		{
			// Passing this list as the criteria lets the child find its owning list during
			// creation. Add then raises OnCollectionChanged, which gives the new item metric
			// entries if the portfolio has metrics.
			PortfolioItemEntity item = DataPortal.CreateChild<PortfolioItemEntity>(new SingleCriteria<PortfolioItemEntity, PortfolioItemEntityList>(this));
			this.Add(item);
			return item;
		}

		/// <summary>
		/// Creates a new <see cref="PortfolioItemEntityList"/> collection.
		/// </summary>
		/// <returns>A reference to the created <see cref="PortfolioItemEntityList"/> collection.</returns>
		/// <remarks>
		/// This method does not save the newly created collection to the database.
		/// </remarks>
		internal static PortfolioItemEntityList NewList()
		{
			return new PortfolioItemEntityList();
		}

		/// <summary>
		/// Gets a <see cref="PortfolioItemEntityList"/> collection from the data source.
		/// </summary>
		/// <param name="reader">A <see cref="CPSafeDataReader"/> object.</param>
		/// <returns>A reference to the fetched <see cref="PortfolioItemEntityList"/> object.</returns>
		internal static PortfolioItemEntityList GetList(CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<PortfolioItemEntityList>(reader);
		}

		#endregion

		#region Methods

		/// <summary>
		/// Method to find an individual portfolio item from the collection based
		/// upon its business object identifier.
		/// </summary>
		/// <param name="portfolioItemId">The unique identifier of the <see cref="PortfolioItemEntity"/> business object to find within the collection.</param>
		/// <returns>A reference to the <see cref="PortfolioItemEntity"/> business object if found in the collection, otherwise a null reference (Nothing in VB).</returns>
		public PortfolioItemEntity FindPortfolioItem(Guid portfolioItemId)
		{
			return this.FirstOrDefault(item => item.PortfolioItemId.Equals(portfolioItemId));
		}

		/// <summary>
		/// Marks every child as changed so the next save writes all of them, including unchanged
		/// ones.
		/// </summary>
		internal void MakeAllChildrenDirty()
		{
			using (var iter = this.GetEnumerator())
			{
				while (iter.MoveNext())
				{
					iter.Current.ForceDirty();
				}
			}
		}

		#endregion

		#region Event Handlers

		/// <summary>
		/// Handles changes to the collection.
		/// </summary>
		/// <param name="e">A <see cref="NotifyCollectionChangedEventArgs"/> object that contains the event data.</param>
		protected override void OnCollectionChanged(NotifyCollectionChangedEventArgs e)
		{
			base.OnCollectionChanged(e);
			//If Null or Busy, return
			if (this.IsBusy || (base.Parent == null)) { return; }
			//Discard collection events if no metrics are present
			PortfolioEntity parent = (PortfolioEntity)this.Parent; 
			// With no portfolio metrics there is nothing to copy, so removals also skip the rule
			// check below.
			if (parent.Metrics.Count == 0) { return; }
			switch (e.Action)
			{
				case NotifyCollectionChangedAction.Add:
					// One Add event can carry more than one item, so every item in NewItems is
					// handled.
					var portfolioItems = e.NewItems.Cast<PortfolioItemEntity>().ToList();
					//Create Metrics for each newly added Portfolio Item
					for (int i = 0; i < portfolioItems.Count; i++)
					{
						var item = portfolioItems[i];
						//IPIMetric, IPIWeighting, IPIGreen, IPIRed, IPITargetDate, IPITargetValue, IPIAbsolute, IPIThresholdTargetType
						for (int j = 0; j < parent.Metrics.Count; j++)
						{
							var metric = parent.Metrics[j];
							// Each new item gets one metric entry per portfolio metric, in the
							// portfolio's order. For example, 2 added items and 3 metrics give 6
							// entries. Values are copied once, at add time.
							var newItemMetrics = item.Metrics.NewItem();
							newItemMetrics.Weighting = metric.PmWeighting;
							newItemMetrics.MetricId = metric.IPIMetric.Id;
							newItemMetrics.ThresholdOnTargetTypeId = metric.IPIThresholdTargetType;
							newItemMetrics.ThresholdOnTargetStart = metric.IPIGreen;
							newItemMetrics.ThresholdOnProblemStart = metric.IPIRed;
							newItemMetrics.TargetDate = metric.IPITargetDate;
							newItemMetrics.TargetValue = metric.IPITargetValue;
							newItemMetrics.IsThresholdAbsolute = metric.IPIAbsolute;
						}
					}
					break;

				case NotifyCollectionChangedAction.Remove:
					// A removal can change whether the portfolio's item list passes its rules, so
					// the parent re-checks them.
					parent.CheckRulesFromOutside(PortfolioEntity.ItemsProperty);
					break;
				default:
					break;
			}
		}

		#endregion

		#region Data Access Portal

		/// <summary>
		/// Loads a <see cref="PortfolioItemEntityList"/> collection from the database.
		/// </summary>
		/// <param name="reader">A <see cref="CPSafeDataReader"/> object.</param>
		protected void Child_Fetch(CPSafeDataReader reader)
		{
			// Turn off all Child creation notifications...
			this.RaiseListChangedEvents = false;
				// The reader must be positioned before the first item row. Each row becomes one
				// child.
				while (reader.Read())
				{
					this.Add(PortfolioItemEntity.GetItem(reader));
				}
			// Turn back on all Child creation notifications...
			this.RaiseListChangedEvents = true;
		}

		#endregion
	}
}
