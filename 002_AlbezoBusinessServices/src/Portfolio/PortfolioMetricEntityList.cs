/*
 * Keeps the portfolio's metric list and the metric lists of the portfolio's items in step. When a
 * metric is added here, every item under the parent PortfolioEntity gets a matching item metric
 * seeded from it. When a metric is removed, the matching item metric is dropped from each item.
 * AddItemToList and RemoveItemFromList also rerun the parent's rules for its Metrics property. The
 * list is loaded from a data reader through the CSLA child data portal.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Core;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;

namespace Albezo.BusinessServices.Portfolio
{
    /// <summary>
    /// PortfolioMetric collection object.
    /// </summary>
    [Serializable()]
    public class PortfolioMetricEntityList : CPBusinessListBase<PortfolioMetricEntityList, PortfolioMetricEntity>
    {
        /// <summary>
        /// Returns the first entry whose IPIMetric has the given Id, or null when none matches;
        /// FindItemByStdMetric does the same on IPISTDMetric.
        /// </summary>
        public PortfolioMetricEntity FindItem(Guid ipiMetric)
        {
            return Items.FirstOrDefault(item => item.IPIMetric.Id.Equals(ipiMetric));
        }
        
        public PortfolioMetricEntity FindItemByStdMetric(Guid ipiStdMetric)
        {
            return Items.FirstOrDefault(item => item.IPISTDMetric.Id.Equals(ipiStdMetric));
        }

        internal PortfolioMetricEntity NewItem()
        {
            // This list is passed as the criteria value to the new child's create handler.
            PortfolioMetricEntity existingItem = DataPortal.CreateChild<PortfolioMetricEntity>(new SingleCriteria<PortfolioMetricEntity, PortfolioMetricEntityList>(this));
            // Adding raises OnCollectionChanged, so the new metric is also copied onto every
            // portfolio item.
            Add(existingItem);
            return existingItem;
        }

        public void AddItemToList(PortfolioMetricEntity itemToBeAdded)
        {
            // The item is linked to this list before Add; afterwards the parent, which must be a
            // PortfolioEntity for the cast to succeed, rechecks its Metrics rules.
            itemToBeAdded.SetParentList(this);
            Add(itemToBeAdded);
            ((PortfolioEntity)Parent).CheckRulesFromOutside(PortfolioEntity.MetricsProperty);
        }

        public void RemoveItemFromList(PortfolioMetricEntity itemToBeRemoved)
        {
            // Removal runs the Remove branch of OnCollectionChanged before the parent's Metrics
            // rules are rechecked.
            Remove(itemToBeRemoved);
            ((PortfolioEntity)Parent).CheckRulesFromOutside(PortfolioEntity.MetricsProperty);
        }

        internal void MakeAllChildrenDirty()
        {
            // Forces every child dirty so each is treated as changed, whatever its own edit state.
            foreach (PortfolioMetricEntity portfolioMetric in this)
            {
                portfolioMetric.ForceDirty();
            }
        }

        protected override void OnCollectionChanged(NotifyCollectionChangedEventArgs e)
        {
            base.OnCollectionChanged(e);

            // Nothing is synced while the list is busy or not attached to a portfolio.
            if (IsBusy || Parent == null)
            {
                return;
            }

            PortfolioEntity parentPortfolio = (PortfolioEntity)Parent;

            // With no portfolio items there are no item metric lists to update.
            if (parentPortfolio.Items.Count == 0)
            {
                return;
            }
            
            // Only Add and Remove are handled; any other action, such as Replace or Reset, leaves
            // the item metrics unchanged.
            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    // Each added metric yields one item metric per portfolio item, so adding 2
                    // metrics to a portfolio with 3 items creates 6 item metrics.
                    List<PortfolioMetricEntity> addedPortfolioMetrics = new List<PortfolioMetricEntity>(e.NewItems.Cast<PortfolioMetricEntity>());
                    for (int i = 0; i < addedPortfolioMetrics.Count; i++)
                    {
                        PortfolioMetricEntity addedPortfolioMetric = addedPortfolioMetrics[i];

                        for (int j = 0; j < parentPortfolio.Items.Count; j++)
                        {
                            // NewItem on the item's own metric list creates the entry and adds it
                            // there; the lines below copy weighting, metric id, thresholds, target
                            // date, target value and the absolute flag.
                            PortfolioItemMetricEntity newIPICPListMetric = parentPortfolio.Items[j].Metrics.NewItem();
                            newIPICPListMetric.Weighting = addedPortfolioMetric.PmWeighting;
                            newIPICPListMetric.MetricId = addedPortfolioMetric.IPIMetric.Id;

                            newIPICPListMetric.ThresholdOnTargetTypeId = addedPortfolioMetric.IPIThresholdTargetType;
                            newIPICPListMetric.ThresholdOnTargetStart = addedPortfolioMetric.IPIGreen;
                            newIPICPListMetric.ThresholdOnProblemStart = addedPortfolioMetric.IPIRed;
                            newIPICPListMetric.TargetDate = addedPortfolioMetric.IPITargetDate;
                            newIPICPListMetric.TargetValue = addedPortfolioMetric.IPITargetValue;
                            newIPICPListMetric.IsThresholdAbsolute = addedPortfolioMetric.IPIAbsolute;
                        }
                    }
                    break;

                case NotifyCollectionChangedAction.Remove:
                    List<PortfolioMetricEntity> removedPortfolioMetrics = new List<PortfolioMetricEntity>(e.OldItems.Cast<PortfolioMetricEntity>());
                    for (int i = 0; i < removedPortfolioMetrics.Count; i++)
                    {
                        PortfolioMetricEntity removedPortfolioMetric = removedPortfolioMetrics[i];

                        for (int j = 0; j < parentPortfolio.Items.Count; j++)
                        {
                            PortfolioItemMetricEntityList projectMetrics = parentPortfolio.Items[j].Metrics;
                            // In each item, only the first item metric whose MetricId equals the
                            // removed metric's IPIMetric Id is removed.
                            projectMetrics.Remove(projectMetrics.FirstOrDefault(item => item.MetricId.Equals(removedPortfolioMetric.IPIMetric.Id)));
                        }
                    }
                    break;
            }
        }

        internal static PortfolioMetricEntityList NewList()
        {
            return new PortfolioMetricEntityList();
        }

        internal static PortfolioMetricEntityList GetList(CPSafeDataReader reader)
        {
            // The child data portal calls Child_Fetch with this reader.
            return DataPortal.FetchChild<PortfolioMetricEntityList>(reader);
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Notifications stay off while rows load; every remaining reader row becomes one
            // entry.
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                Add(PortfolioMetricEntity.GetItem(reader));
            }            
            RaiseListChangedEvents = true;
        }
    }
}
