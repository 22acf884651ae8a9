using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Dynamic;
using System.Linq;
using System.Threading.Tasks;

using Albezo.CommonServices.DbCache;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

using Csla;
using Csla.Core;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Engagement
{
  [Serializable()]
  public class ProductEntityList : CPBusinessListBase<ProductEntityList, ProductEntity>
  {
    #region Business Methods

    #region Constructor
    public ProductEntityList()
    {
    }
    #endregion
    #region Get List From Cache

    public static ProductEntityList GetListFromCache(Guid UserId, Guid EngagementId)
    {
      ProductEntityList oList = DbCache<ProductEntityList>.CacheGet(UserId, EngagementId, CacheKeys.ProductEntityList);
      if (oList == null)
      {
        oList = new ProductEntityList();
        oList.CachePut(UserId, EngagementId, CacheKeys.ProductEntityList);
      }
      return oList;
    }

    public ProductEntity GetProductFromListOrCache(Guid UserId, Guid EngagementId, Guid ProductId, bool AddMissingItemToList = false)
    {
      var product = FindProductItem(ProductId);
      if (product == null)
      {
        product = DbCache<ProductEntity>.CacheGet(UserId, EngagementId, string.Format("{0}{1}", CacheKeys.ProductEntity, ProductId));
        if (product == null)
        {
          var products = ProductEntityList.GetProducts(EngagementId);
          product = products.FindProductItem(ProductId);

          ParallelOptions option = new ParallelOptions();
          option.MaxDegreeOfParallelism = 2;
          Parallel.ForEach(products, option, oProduct =>
          {
            oProduct.CachePut(UserId, EngagementId, string.Format("{0}{1}", CacheKeys.ProductEntity, oProduct.EngagementProductId));
          });
        }
        else if (AddMissingItemToList)
        {
          this.Add(product);
        }
      }
      return product;
    }
    #endregion
    #endregion
    #region Factory Methods

    /// <summary>
    /// Factory method. Retrieves a <see cref="ProductEntityList" /> object.
    /// </summary>
    /// <returns>A reference to the created <see cref="ProductEntityList" /> object.</returns>
    public static ProductEntityList GetProducts(Guid engagementId)
    {
      return DataPortal.Fetch<ProductEntityList>(new SingleCriteria<ProductEntityList, Guid>(engagementId));
    }


    public static ProductEntityList GetProducts(Guid engagementId, bool bypassAccessCheck)
    {
      return DataPortal.Fetch<ProductEntityList>(new CriteriaGetProducts(engagementId, bypassAccessCheck));
    }
    #endregion
    #region Methods
    public ProductEntity FindProductItem(Guid id)
    {
      //iterate the list & crawl for the sys id
      foreach (ProductEntity oItem in this)
      {
        if (oItem.EngagementProductId.Equals(id))
        {
          return oItem;
        }
      }
      return null;
    }

    public ProductMilestoneEntityList FindProductMilestoneList(Guid engagementProductId)
    {
      //iterate the list & crawl for the sys id
      foreach (ProductEntity oItem in this)
      {
        if (oItem.EngagementProductId.Equals(engagementProductId))
        {
          return oItem.Milestones;
        }
      }
      return null;
    }

    public ProductSplitBillOverrideEntityList FindProductSplitBillOverrideList(Guid engagementProductId)
    {
      //iterate the list & crawl for the sys id
      foreach (ProductEntity oItem in this)
      {
        if (oItem.EngagementProductId.Equals(engagementProductId))
        {
          return oItem.SplitBillOverrides;
        }
      }
      return null;
    }

    public ProductEntity NewItem(Guid customerId, Guid engagementId, Guid newEngagementProductId)
    {
      RaiseListChangedEvents = false;
      var item = DataPortal.CreateChild<ProductEntity>(new ProductEntity.CriteriaNewProduct(customerId, engagementId, newEngagementProductId));
      this.Add(item);
      RaiseListChangedEvents = true;
      return item;
    }

    public void RemoveItems(MobileList<Guid> lstEntityIds)
    {
      //iterate backwards so removals don't shift the remaining indexes
      for (var i = this.Items.Count; i > 0; i--)
      {
        if (lstEntityIds.Count > 0)
        {
          if (!lstEntityIds.Contains(this.Items[i - 1].EngagementProductId))
          {
            this.RemoveAt(i - 1);
          }
        }
        else
        {
          this.RemoveAt(i - 1);
        }

      }
    }

    #endregion
    #region Data Access

    protected void DataPortal_Fetch(SingleCriteria<ProductEntityList, Guid> criteria)
    {
      SqlDatabase db = CPUtilities.CreateDatabase();
      using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "dbo.daEngagementProduct_GetPK"))
      {
        db.AddInParameter(cmd, "@EngagementID", DbType.Guid, criteria.Value);
        db.AddInParameter(cmd, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
        db.AddInParameter(cmd, "@bITD", DbType.Boolean, ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpperInvariant() == "ITD" ? true : false);
        db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
        db.AddInParameter(cmd, "@BypassAccessCheck", DbType.Boolean, false);

        using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
        {
          //read the main list
          RaiseListChangedEvents = false;
          while (dr.Read())
          {
            Add(ProductEntity.GetItem(dr));
          }

          //get the next result for the Milestones
          dr.NextResult();

          ProductEntity child = null;
          Guid weListId = Guid.Empty;

          while (dr.Read())
          {
            // ProductMilestoneEntityLists need to be created for each parent,
            // so we check to see if the EngagementProductID is different than the prior fetched one
            // and if so get that corresponding product, and create a milestone list for it
            if (!weListId.Equals(dr.GetGuid("EngagementProductID")))
            {
              weListId = dr.GetGuid("EngagementProductID");
              child = FindProductItem(weListId);

              if (child.Milestones == null)
              {
                child.Milestones = ProductMilestoneEntityList.NewList();
              }
            }

            // turn off list events so client UI doesn't blow-up while we're deserializing
            child.Milestones.RaiseListChangedEvents = false;
            // this is where the specific child object is actually loaded
            child.Milestones.Add(MilestoneEntity.GetItem(dr));
            // turn list events back on
            child.Milestones.RaiseListChangedEvents = true;
          }

          //turn child event switch back on
          RaiseListChangedEvents = true;

          //get the next result for the Split Bill Overrides
          dr.NextResult();

          child = null;
          weListId = Guid.Empty;

          while (dr.Read())
          {
            // ProductSplitBillOverrideEntityLists need to be created for each parent,
            // so we check to see if the EngagementProductID is different than the prior fetched one
            // and if so get that corresponding product, and create an override list for it
            if (!weListId.Equals(dr.GetGuid("EngagementProductID")))
            {
              weListId = dr.GetGuid("EngagementProductID");
              child = FindProductItem(weListId);

              if (child.SplitBillOverrides == null)
              {
                child.SplitBillOverrides = ProductSplitBillOverrideEntityList.NewList();
              }
            }

            // turn off list events so client UI doesn't blow-up while we're deserializing
            child.SplitBillOverrides.RaiseListChangedEvents = false;
            // this is where the specific child object is actually loaded
            child.SplitBillOverrides.Add(ProductSplitBillOverrideEntity.GetItem(dr));
            // turn list events back on
            child.SplitBillOverrides.RaiseListChangedEvents = true;
          }

          //turn child event switch back on
          RaiseListChangedEvents = true;

        }
      }
    }

    protected void DataPortal_Fetch(CriteriaGetProducts criteria)
    {
      SqlDatabase db = CPUtilities.CreateDatabase();
      using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "dbo.daEngagementProduct_GetPK"))
      {
        db.AddInParameter(cmd, "@EngagementID", DbType.Guid, criteria.EngagementId);
        db.AddInParameter(cmd, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
        db.AddInParameter(cmd, "@bITD", DbType.Boolean, ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpperInvariant() == "ITD" ? true : false);
        db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
        db.AddInParameter(cmd, "@BypassAccessCheck", DbType.Boolean, criteria.BypassAccessCheck);

        using (var reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
        {
          //load the products
          RaiseListChangedEvents = false;
          while (reader.Read())
          {
            Add(ProductEntity.GetItem(reader));
          }

          //move on to the Milestones
          reader.NextResult();

          ProductEntity product = null;
          Guid productId = Guid.Empty;

          while (reader.Read())
          {
            // find the owning product whenever the product id changes
            if (!productId.Equals(reader.GetGuid("EngagementProductID")))
            {
              productId = reader.GetGuid("EngagementProductID");
              product = FindProductItem(productId);

              if (product.Milestones == null)
              {
                product.Milestones = ProductMilestoneEntityList.NewList();
              }
            }

            product.Milestones.RaiseListChangedEvents = false;
            product.Milestones.Add(MilestoneEntity.GetItem(reader));
            product.Milestones.RaiseListChangedEvents = true;
          }

          RaiseListChangedEvents = true;

          //move on to the Split Bill Overrides
          reader.NextResult();

          product = null;
          productId = Guid.Empty;

          while (reader.Read())
          {
            // find the owning product whenever the product id changes
            if (!productId.Equals(reader.GetGuid("EngagementProductID")))
            {
              productId = reader.GetGuid("EngagementProductID");
              product = FindProductItem(productId);

              if (product.SplitBillOverrides == null)
              {
                product.SplitBillOverrides = ProductSplitBillOverrideEntityList.NewList();
              }
            }

            product.SplitBillOverrides.RaiseListChangedEvents = false;
            product.SplitBillOverrides.Add(ProductSplitBillOverrideEntity.GetItem(reader));
            product.SplitBillOverrides.RaiseListChangedEvents = true;
          }

          RaiseListChangedEvents = true;
        }
      }
    }

    protected override void DataPortal_Update()
    {
      Child_Update();
    }

    #endregion

    #region Criteria Class
    // Nested Criteria Class
    [Serializable()]
    protected internal class CriteriaGetProducts : CPCriteriaBase<CriteriaGetProducts>
    {
      #region Supporting Attributes
      public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
      internal Guid EngagementId
      {
        get { return this.ReadProperty(EngagementIdProperty); }
        set { this.LoadProperty(EngagementIdProperty, value); }
      }
      public static readonly PropertyInfo<bool> BypassAccessCheckProperty = RegisterProperty<bool>(c => c.BypassAccessCheck);
      internal bool BypassAccessCheck
      {
        get { return this.ReadProperty(BypassAccessCheckProperty); }
        set { this.LoadProperty(BypassAccessCheckProperty, value); }
      }
      #endregion
      #region Constructors
      internal CriteriaGetProducts()
      {
        /* require use of factory method */
      }

      internal CriteriaGetProducts(Guid engagementId, bool byPassAccessCheck)
      {
        this.EngagementId = engagementId;
        this.BypassAccessCheck = byPassAccessCheck;
      }
      #endregion
    }
    #endregion
  }


  public static class ProductEntityListUtility
  {
    public static string RenderBrokenRulesMessages(this ProductEntityList entityRef)
    {
      if (entityRef != null)
      {
        foreach (ProductEntity entity in entityRef)
        {
          Csla.Rules.BrokenRulesCollection entityBrokenRules = entity.GetAllBrokenRules();
          if (entityBrokenRules.Count > 0)
            return Albezo.CommonServices.BO.Rules.CPBusinessRule.GetBrokenRulesMessage(entityBrokenRules, false);
        }
      }
      return string.Empty;
    }
  }
}
