/*
 * Exposes budget-related name strings as read-only static properties, each getter returning a
 * string literal identical to its property's name; for example, BudgetName returns "BudgetName".
 * There is no field, setter or shared state, so calls can come in any order and from any thread,
 * and repeated calls give the same interned string instance. Because these are properties and not
 * const fields, they cannot serve as switch case labels or attribute arguments. A caller compiled
 * separately reads the text at run time instead of holding a copy fixed when it was built.
 */
using System;

namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
  /// <summary>
  /// Several texts here are also returned by other classes in this namespace. For example,
  /// "CardGeneral" from this class equals the one from Project or Request, so the string alone does
  /// not say which class supplied it.
  /// </summary>
  public  static class Budget

    {
      /// <summary>
      /// ActualsExchRateDateType and ExchangeRateDateType are separate texts; neither is a prefix
      /// or case variant of the other, so an exact comparison never confuses them.
      /// </summary>
      public static String ActualsExchRateDateType
      {
          get
          {
              return "ActualsExchRateDateType";
          }
      }

      public static String AllowEditToAll
      {
          get
          {
              return "AllowEditToAll";
          }
      }

      public static String AvailableToAll
      {
          get
          {
              return "AvailableToAll";
          }
      }

      public static String BillingType
      {
          get
          {
              return "BillingType";
          }
      }

      public static String BudgetContingency
      {
          get
          {
              return "BudgetContingency";
          }
      }

      public static String BudgetEnableReplacePast
      {
          get
          {
              return "BudgetEnableReplacePast";
          }
      }

      public static String BudgetName
      {
          get
          {
              return "BudgetName";
          }
      }

      public static String CardBudgetSummary
      {
          get
          {
              return "CardBudgetSummary";
          }
      }

      public static String CardConfigurableFields
      {
          get
          {
              return "CardConfigurableFields";
          }
      }

      public static String CardContingency
      {
          get
          {
              return "CardContingency";
          }
      }

      public static String CardGeneral
      {
          get
          {
              return "CardGeneral";
          }
      }

      public static String CardRecordHistory
      {
          get
          {
              return "CardRecordHistory";
          }
      }

      public static String CardRelatedReports
      {
          get
          {
              return "CardRelatedReports";
          }
      }

      public static String CardRevenueRules
      {
          get
          {
              return "CardRevenueRules";
          }
      }

      public static String Comments
      {
          get
          {
              return "Comments";
          }
      }

      public static String Currency
      {
          get
          {
              return "Currency";
          }
      }

      public static String Customer
      {
          get
          {
              return "Customer";
          }
      }

      public static String Engagement
      {
          get
          {
              return "Engagement";
          }
      }

      public static String ExchangeRateDateType
      {
          get
          {
              return "ExchangeRateDateType";
          }
      }

      public static String ExcludeBudget
      {
          get
          {
              return "ExcludeBudget";
          }
      }

      public static String FPBillingOffice
      {
          get
          {
              return "FPBillingOffice";
          }
      }

      public static String ProcessPastPeriod
      {
          get
          {
              return "ProcessPastPeriod";
          }
      }

      /// <summary>
      /// In expressions written inside Budget, the simple name Project binds to this string
      /// property, not to the Project class of the same namespace, so code placed here reaches that
      /// class only by qualifying it.
      /// </summary>
      public static String Project
      {
          get
          {
              return "Project";
          }
      }

      public static String RevisionName
      {
          get
          {
              return "RevisionName";
          }
      }

      public static String RevisionNum
      {
          get
          {
              return "RevisionNum";
          }
      }

      public static String RevisionType
      {
          get
          {
              return "RevisionType";
          }
      }

      public static String RPMoveExcess
      {
          get
          {
              return "RPMoveExcess";
          }
      }

      public static String RPMoveVariance
      {
          get
          {
              return "RPMoveVariance";
          }
      }

      public static String RPNoMoving
      {
          get
          {
              return "RPNoMoving";
          }
      }

      /// <summary>
      /// The eight members from here to RRTimeChg are the only texts in this class that start with
      /// "RR"; the three RP members above start with "RP". A prefix test on "RR" therefore picks
      /// out exactly these eight.
      /// </summary>
      public static String RRAF
      {
          get
          {
              return "RRAF";
          }
      }

      public static String RRChg
      {
          get
          {
              return "RRChg";
          }
      }

      public static String RRDel
      {
          get
          {
              return "RRDel";
          }
      }

      public static String RRExpChg
      {
          get
          {
              return "RRExpChg";
          }
      }

      public static String RRLM
      {
          get
          {
              return "RRLM";
          }
      }

      public static String RRMaxTandE
      {
          get
          {
              return "RRMaxTandE";
          }
      }

      public static String RROn
      {
          get
          {
              return "RROn";
          }
      }

      public static String RRTimeChg
      {
          get
          {
              return "RRTimeChg";
          }
      }
    }
}
