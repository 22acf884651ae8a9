/*
 * Exposes product-related name strings through read-only static getters that each return a literal
 * identical to the property name, for example UnitCost returning "UnitCost"; the class keeps no
 * state. Several texts, such as "Name", "Status", "StartDate" and "EndDate", are also returned by
 * other classes in this namespace, so the text alone does not identify the class it came from.
 */
using System;

namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
  public  static class Product

    {
      public static String AvailToGuest
      {
          get
          {
              return "AvailToGuest";
          }
      }

      public static String Business
      {
          get
          {
              return "Business";
          }
      }

      public static String CategoryName
      {
          get
          {
              return "CategoryName";
          }
      }

      public static String CloseDate
      {
          get
          {
              return "CloseDate";
          }
      }

      /// <summary>
      /// CostCurrency is a separate text from the plain "Currency" returned by Budget, Opportunity,
      /// Project and Resource, so an exact comparison never treats one as the other.
      /// </summary>
      public static String CostCurrency
      {
          get
          {
              return "CostCurrency";
          }
      }

      public static String Customer
      {
          get
          {
              return "Customer";
          }
      }

      public static String Description
      {
          get
          {
              return "Description";
          }
      }

      public static String EndDate
      {
          get
          {
              return "EndDate";
          }
      }

      public static String Engagement
      {
          get
          {
              return "Engagement";
          }
      }

      /// <summary>
      /// FixedCost and UnitCost both end in "Cost", so an EndsWith test on "Cost" matches those
      /// two; CostCurrency begins with "Cost" and is not matched.
      /// </summary>
      public static String FixedCost
      {
          get
          {
              return "FixedCost";
          }
      }

      public static String Name
      {
          get
          {
              return "Name";
          }
      }

      public static String Number
      {
          get
          {
              return "Number";
          }
      }

      public static String OpenDate
      {
          get
          {
              return "OpenDate";
          }
      }

      /// <summary>
      /// ShowOnEng, ShowOnOpp and ShowOnReq share the prefix "ShowOn" and differ only in their last
      /// three letters. Request.ShowOnTimesheet also starts with "ShowOn" but belongs to another
      /// class.
      /// </summary>
      public static String ShowOnEng
      {
          get
          {
              return "ShowOnEng";
          }
      }

      public static String ShowOnOpp
      {
          get
          {
              return "ShowOnOpp";
          }
      }

      public static String ShowOnReq
      {
          get
          {
              return "ShowOnReq";
          }
      }

      public static String StartDate
      {
          get
          {
              return "StartDate";
          }
      }

      public static String Status
      {
          get
          {
              return "Status";
          }
      }

      public static String Technical
      {
          get
          {
              return "Technical";
          }
      }

      public static String UnitCost
      {
          get
          {
              return "UnitCost";
          }
      }
    }
}
