/*
 * Carries one service-level row for a product as read-only values: the customer and engagement it
 * applies to, the request type and priority, the dates it runs between, response, resolution and
 * escalation figures, on-site and round-the-clock flags, the covered day and time window, and a
 * license string. GetProductSLAInfo hands a reader already on a row to Child_Fetch through the
 * data portal, and Child_Fetch copies that row's columns into the properties. The properties have
 * only getters, so every value comes from that single load.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Csla;
using System;

namespace Albezo.BusinessServices.Product
  {
  [Serializable()]
  public class ProductSLAInfo : CPReadOnlyBase<ProductSLAInfo>
    {


    #region Business Methods

    /// <summary>
    /// Customer and engagement are each built from an id column plus two name columns of the same
    /// row.
    /// </summary>
    public static readonly PropertyInfo<IdentityField<Guid>> CustomerIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.CustomerId);
    public IdentityField<Guid> CustomerId
      {
      get
        {
        return GetProperty(CustomerIdProperty);
        }
      }

    public static readonly PropertyInfo<IdentityField<Guid>> EngagementIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.EngagementId);
    public IdentityField<Guid> EngagementId
      {
      get
        {
        return GetProperty(EngagementIdProperty);
        }
      }
    public static readonly PropertyInfo<string> RequestTypeProperty = RegisterProperty<string>(p => p.RequestType);
    public string RequestType
      {
      get
        {
        return GetProperty(RequestTypeProperty);
        }
      }
    /// <summary>
    /// The field name differs from the property name; the registered property name is taken from
    /// the lambda, so it is Priority.
    /// </summary>
    public static readonly PropertyInfo<IdentityField<Guid?>> RequestPriorityProperty = RegisterProperty<IdentityField<Guid?>>(p => p.Priority);
    public IdentityField<Guid?> Priority
      {
      get
        {
        return GetProperty(RequestPriorityProperty);
        }
      }
    /// <summary>
    /// Effective and expiry dates use SmartDate, so an empty date can be carried alongside real
    /// ones.
    /// </summary>
    public static readonly PropertyInfo<SmartDate> EffectiveDateProperty =
   RegisterProperty<SmartDate>(p => p.EffectiveDate);
    public SmartDate EffectiveDate
      {
      get { return GetProperty(EffectiveDateProperty); }

      }

    public static readonly PropertyInfo<SmartDate> ExpiryDateProperty =
   RegisterProperty<SmartDate>(p => p.ExpiryDate);
    public SmartDate ExpiryDate
      {
      get { return GetProperty(ExpiryDateProperty); }

      }

    /// <summary>
    /// Response, resolution and escalation are nullable, so a row can leave any of them without a
    /// value.
    /// </summary>
    public static readonly PropertyInfo<decimal?> ResponseProperty =
      RegisterProperty<decimal?>(p => p.Response);
    public decimal? Response
      {
      get { return GetProperty(ResponseProperty); }
      }

    public static readonly PropertyInfo<decimal?> ResolutionProperty =
     RegisterProperty<decimal?>(p => p.Resolution);
    public decimal? Resolution
      {
      get { return GetProperty(ResolutionProperty); }
      }

    public static readonly PropertyInfo<decimal?> EscalationProperty =
     RegisterProperty<decimal?>(p => p.Escalation);
    public decimal? Escalation
      {
      get { return GetProperty(EscalationProperty); }

      }

    /// <summary>
    /// Registered under the lambda's name OnSite, while Child_Fetch reads the column named Onsite.
    /// </summary>
    public static readonly PropertyInfo<bool> OnsiteProperty =
  RegisterProperty<bool>(p => p.OnSite);
    public bool OnSite
      {
      get { return GetProperty(OnsiteProperty); }

      }

    public static readonly PropertyInfo<bool> By24X7Property =
  RegisterProperty<bool>(p => p.By24x7);
    public bool By24x7
      {
      get { return GetProperty(By24X7Property); }

      }

    /// <summary>
    /// Start and end days are nullable integers, while the matching times are kept as the strings
    /// read from the row.
    /// </summary>
    public static readonly PropertyInfo<int?> StartDayProperty =
      RegisterProperty<int?>(p => p.StartDay);
    public int? StartDay
      {
      get { return GetProperty(StartDayProperty); }
      }

    public static readonly PropertyInfo<int?> EndDayProperty =
     RegisterProperty<int?>(p => p.EndDay);
    public int? EndDay
      {
      get { return GetProperty(EndDayProperty); }
      }

    public static readonly PropertyInfo<string> StartTimeProperty =
      RegisterProperty<string>(p => p.StartTime);
    public string StartTime
      {
      get { return GetProperty(StartTimeProperty); }

      }

    public static readonly PropertyInfo<string> EndTimeProperty =
      RegisterProperty<string>(p => p.EndTime);
    public string EndTime
      {
      get { return GetProperty(EndTimeProperty); }

      }

    public static readonly PropertyInfo<string> LicenseProperty =
      RegisterProperty<string>(p => p.License);
    public string License
      {
      get { return GetProperty(LicenseProperty); }

      }

    #endregion


    #region Factory Methods

    internal static ProductSLAInfo GetProductSLAInfo(CPSafeDataReader reader)
      {
      return DataPortal.FetchChild<ProductSLAInfo>(reader);
      }

    #endregion


    #region Child Data Access





    /// <summary>
    /// Reads only the current row and never calls Read, so the owning list's loop decides which row
    /// this object receives.
    /// </summary>
    protected void Child_Fetch(CPSafeDataReader reader)
      {
      LoadProperty(CustomerIdProperty, reader.GetIdentityField("CustomerId", "csname", "csaltn"));
      LoadProperty(EngagementIdProperty, reader.GetIdentityField("EngagementId", "enname", "enaltn"));
      LoadProperty(EffectiveDateProperty, reader.GetSmartDate("EffectiveDate"));
      LoadProperty(ExpiryDateProperty, reader.GetSmartDate("ExpiryDate"));
      LoadProperty(ResponseProperty, reader.GetNullableDecimal("Response"));
      LoadProperty(ResolutionProperty, reader.GetNullableDecimal("Resolution"));
      LoadProperty(EscalationProperty, reader.GetNullableDecimal("Escalation"));
      LoadProperty(OnsiteProperty, reader.GetBoolean("Onsite"));
      LoadProperty(By24X7Property, reader.GetBoolean("By24x7"));
      LoadProperty(StartDayProperty, reader.GetNullableInt32("StartDay"));
      LoadProperty(StartTimeProperty, reader.GetString("StartTime"));
      LoadProperty(EndDayProperty, reader.GetNullableInt32("EndDay"));
      LoadProperty(EndTimeProperty, reader.GetString("EndTime"));
      LoadProperty(LicenseProperty, reader.GetString("License"));
      LoadProperty(RequestTypeProperty, reader.GetString("RequestType"));
      // Priority is the only identity field read with the nullable variant, matching its Guid? id
      // type.
      LoadProperty(RequestPriorityProperty, reader.GetNullableIdentityField("RequestPriorityCode", "Priority"));
      }


    #endregion

    }
  }
