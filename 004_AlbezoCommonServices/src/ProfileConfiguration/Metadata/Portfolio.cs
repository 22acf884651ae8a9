/*
 * Exposes portfolio-related name strings as read-only static getters, each returning a literal
 * equal to its property name, such as RollUpPortfolio returning "RollUpPortfolio". No state is
 * kept between calls.
 */
using System;

namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
  public  static class Portfolio

    {
      public static String BaseCurrency
      {
          get
          {
              return "BaseCurrency";
          }
      }

      public static String Category
      {
          get
          {
              return "Category";
          }
      }

      /// <summary>
      /// Code1 to Code3 and Text1 to Text3 differ only in their last digit, so "Code1" and "Code2"
      /// are unequal texts, while a prefix test on "Code" or "Text" matches all three of its set.
      /// </summary>
      public static String Code1
      {
          get
          {
              return "Code1";
          }
      }

      public static String Code2
      {
          get
          {
              return "Code2";
          }
      }

      public static String Code3
      {
          get
          {
              return "Code3";
          }
      }

      public static String Description
      {
          get
          {
              return "Description";
          }
      }

      /// <summary>
      /// FPBillingOfficeId carries an "Id" suffix that the FPBillingOffice texts of Budget,
      /// Opportunity and Project lack, so none of those equals this one.
      /// </summary>
      public static String FPBillingOfficeId
      {
          get
          {
              return "FPBillingOfficeId";
          }
      }

      public static String HealthSP
      {
          get
          {
              return "HealthSP";
          }
      }

      public static String ItemSP
      {
          get
          {
              return "ItemSP";
          }
      }

      public static String Name
      {
          get
          {
              return "Name";
          }
      }

      public static String RollUpPortfolio
      {
          get
          {
              return "RollUpPortfolio";
          }
      }

      public static String Text1
      {
          get
          {
              return "Text1";
          }
      }

      public static String Text2
      {
          get
          {
              return "Text2";
          }
      }

      public static String Text3
      {
          get
          {
              return "Text3";
          }
      }
    }
}
