/*
 * Exposes invoice-related name strings through read-only static getters that each return a literal
 * equal to the property name, for example Format returning "Format". No state is kept, so calls
 * are independent and always yield the same text.
 */
using System;

namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
  public  static class Invoice

    {
      /// <summary>
      /// Description returns the same text as Portfolio.Description, Product.Description and
      /// Resource.Description, so an equal string can come from any of these classes.
      /// </summary>
      public static String Description
      {
          get
          {
              return "Description";
          }
      }

      public static String ExchangeApplied
      {
          get
          {
              return "ExchangeApplied";
          }
      }

      /// <summary>
      /// Inside Invoice, an expression using the simple name Format binds to this string property,
      /// so a call meant for String.Format has to keep the String qualifier here.
      /// </summary>
      public static String Format
      {
          get
          {
              return "Format";
          }
      }

      public static String History
      {
          get
          {
              return "History";
          }
      }

      public static String InvoiceLanguage
      {
          get
          {
              return "InvoiceLanguage";
          }
      }

      public static String InvoicePostingDate
      {
          get
          {
              return "InvoicePostingDate";
          }
      }

      public static String OtherBillingInformation
      {
          get
          {
              return "OtherBillingInformation";
          }
      }

      public static String PrintAddress
      {
          get
          {
              return "PrintAddress";
          }
      }

      public static String RemitToAddress
      {
          get
          {
              return "RemitToAddress";
          }
      }

      public static String SubmitComments
      {
          get
          {
              return "SubmitComments";
          }
      }

      public static String Updates
      {
          get
          {
              return "Updates";
          }
      }

      public static String UseExpenseReportCurrency
      {
          get
          {
              return "UseExpenseReportCurrency";
          }
      }
    }
}
