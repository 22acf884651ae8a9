/*
 * Exposes opportunity-related name strings as read-only static properties whose getters each
 * return a literal identical to the property name, for example ExpUnitCost returning
 * "ExpUnitCost". The names fall into prefixed runs (Card, Exp, FF, Prod and Srv) alongside
 * unprefixed ones. Several texts, such as "Customer", "Currency" and "Status", equal texts
 * returned by other classes in this namespace. Nothing is stored, so every call is independent. As
 * properties rather than constants, the values are read at run time and cannot be used where C#
 * demands a compile-time constant, such as a case label.
 */
using System;

namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
  public  static class Opportunity

    {
      public static String ActualClose
      {
          get
          {
              return "ActualClose";
          }
      }

      public static String AltName
      {
          get
          {
              return "AltName";
          }
      }

      public static String Available
      {
          get
          {
              return "Available";
          }
      }

      public static String AwardedTo
      {
          get
          {
              return "AwardedTo";
          }
      }

      public static String BillingAmount
      {
          get
          {
              return "BillingAmount";
          }
      }

      public static String BillingOffice
      {
          get
          {
              return "BillingOffice";
          }
      }

      /// <summary>
      /// BillingType returns the same text as Budget.BillingType. BillingAmount, BillingOffice and
      /// BillingType are the only texts in this class starting with "Billing".
      /// </summary>
      public static String BillingType
      {
          get
          {
              return "BillingType";
          }
      }

      /// <summary>
      /// The sixteen Card members, from here through CardWorkflow, are the only texts in this class
      /// starting with "Card", so a prefix test on "Card" separates them from the rest.
      /// </summary>
      public static String CardConfigurableFields
      {
          get
          {
              return "CardConfigurableFields";
          }
      }

      public static String CardCustomerProfile
      {
          get
          {
              return "CardCustomerProfile";
          }
      }

      public static String CardExpenses
      {
          get
          {
              return "CardExpenses";
          }
      }

      public static String CardFixedFees
      {
          get
          {
              return "CardFixedFees";
          }
      }

      public static String CardForecastSummary
      {
          get
          {
              return "CardForecastSummary";
          }
      }

      public static String CardGeneral
      {
          get
          {
              return "CardGeneral";
          }
      }

      public static String CardProducts
      {
          get
          {
              return "CardProducts";
          }
      }

      public static String CardRecordHistory
      {
          get
          {
              return "CardRecordHistory";
          }
      }

      public static String CardRelatedKnowledge
      {
          get
          {
              return "CardRelatedKnowledge";
          }
      }

      public static String CardRelatedProjects
      {
          get
          {
              return "CardRelatedProjects";
          }
      }

      public static String CardRelatedReports
      {
          get
          {
              return "CardRelatedReports";
          }
      }

      public static String CardSalesStatusHistory
      {
          get
          {
              return "CardSalesStatusHistory";
          }
      }

      public static String CardSalesTeam
      {
          get
          {
              return "CardSalesTeam";
          }
      }

      public static String CardServices
      {
          get
          {
              return "CardServices";
          }
      }

      public static String CardTeamFolders
      {
          get
          {
              return "CardTeamFolders";
          }
      }

      public static String CardWorkflow
      {
          get
          {
              return "CardWorkflow";
          }
      }

      public static String Comments
      {
          get
          {
              return "Comments";
          }
      }

      public static String Contact
      {
          get
          {
              return "Contact";
          }
      }

      public static String CostAmount
      {
          get
          {
              return "CostAmount";
          }
      }

      public static String CostCenter
      {
          get
          {
              return "CostCenter";
          }
      }

      public static String Currency
      {
          get
          {
              return "Currency";
          }
      }

      /// <summary>
      /// Customer returns the same text as Budget.Customer, Product.Customer, Project.Customer and
      /// Request.Customer.
      /// </summary>
      public static String Customer
      {
          get
          {
              return "Customer";
          }
      }

      /// <summary>
      /// The nine Exp members run from here to ExpUnitCost, and no other text in this class starts
      /// with "Exp". ExpExpenseDate, ExpExpenseMultiplier and ExpExpenseTypeId also share the
      /// longer prefix "ExpExpense".
      /// </summary>
      public static String ExpBillable
      {
          get
          {
              return "ExpBillable";
          }
      }

      public static String ExpCapital
      {
          get
          {
              return "ExpCapital";
          }
      }

      /// <summary>
      /// ExpCategoryId ends in "Id" with a lower-case d, unlike Project.ProjectID. Default string
      /// comparison is ordinal and case-sensitive, so "ExpCategoryID" would not equal this text.
      /// </summary>
      public static String ExpCategoryId
      {
          get
          {
              return "ExpCategoryId";
          }
      }

      public static String ExpComments
      {
          get
          {
              return "ExpComments";
          }
      }

      public static String ExpExpenseDate
      {
          get
          {
              return "ExpExpenseDate";
          }
      }

      public static String ExpExpenseMultiplier
      {
          get
          {
              return "ExpExpenseMultiplier";
          }
      }

      public static String ExpExpenseTypeId
      {
          get
          {
              return "ExpExpenseTypeId";
          }
      }

      public static String ExpQuantity
      {
          get
          {
              return "ExpQuantity";
          }
      }

      public static String ExpUnitCost
      {
          get
          {
              return "ExpUnitCost";
          }
      }

      /// <summary>
      /// The five FF members run from here to FFDeliverable. FPBillingOffice also starts with "F"
      /// but not with "FF", so it stays outside a test on "FF".
      /// </summary>
      public static String FFAmount
      {
          get
          {
              return "FFAmount";
          }
      }

      public static String FFCapital
      {
          get
          {
              return "FFCapital";
          }
      }

      public static String FFComments
      {
          get
          {
              return "FFComments";
          }
      }

      public static String FFDate
      {
          get
          {
              return "FFDate";
          }
      }

      public static String FFDeliverable
      {
          get
          {
              return "FFDeliverable";
          }
      }

      /// <summary>
      /// Forecast is not a leading part of IncludeForecast or CardForecastSummary. A StartsWith
      /// test on "Forecast" matches only this member, while a Contains test matches all three.
      /// </summary>
      public static String Forecast
      {
          get
          {
              return "Forecast";
          }
      }

      /// <summary>
      /// FPBillingOffice returns the same text as Budget.FPBillingOffice and
      /// Project.FPBillingOffice, while Portfolio.FPBillingOfficeId differs by its "Id" suffix.
      /// BillingOffice and SrvBillingOffice in this class are separate texts again.
      /// </summary>
      public static String FPBillingOffice
      {
          get
          {
              return "FPBillingOffice";
          }
      }

      public static String History
      {
          get
          {
              return "History";
          }
      }

      public static String IncludeForecast
      {
          get
          {
              return "IncludeForecast";
          }
      }

      public static String InitialClose
      {
          get
          {
              return "InitialClose";
          }
      }

      public static String LockBudget
      {
          get
          {
              return "LockBudget";
          }
      }

      public static String Lost
      {
          get
          {
              return "Lost";
          }
      }

      public static String Margin
      {
          get
          {
              return "Margin";
          }
      }

      public static String Name
      {
          get
          {
              return "Name";
          }
      }

      public static String NoDecision
      {
          get
          {
              return "NoDecision";
          }
      }

      public static String Other
      {
          get
          {
              return "Other";
          }
      }

      public static String OutcomeDesc
      {
          get
          {
              return "OutcomeDesc";
          }
      }

      public static String PrimaryObjective
      {
          get
          {
              return "PrimaryObjective";
          }
      }

      public static String Priority
      {
          get
          {
              return "Priority";
          }
      }

      public static String Probability
      {
          get
          {
              return "Probability";
          }
      }

      /// <summary>
      /// The seven Prod members run from here to ProdQty, but Product below also starts with
      /// "Prod". A prefix test on "Prod" therefore matches eight texts unless it also checks the
      /// character that follows.
      /// </summary>
      public static String ProdAdjCost
      {
          get
          {
              return "ProdAdjCost";
          }
      }

      public static String ProdAdjPrice
      {
          get
          {
              return "ProdAdjPrice";
          }
      }

      public static String ProdCapital
      {
          get
          {
              return "ProdCapital";
          }
      }

      public static String ProdDate
      {
          get
          {
              return "ProdDate";
          }
      }

      public static String ProdDesc
      {
          get
          {
              return "ProdDesc";
          }
      }

      public static String ProdDiscount
      {
          get
          {
              return "ProdDiscount";
          }
      }

      public static String ProdQty
      {
          get
          {
              return "ProdQty";
          }
      }

      /// <summary>
      /// In expressions written inside Opportunity, the simple name Product binds to this string
      /// property, hiding the Product class of the same namespace.
      /// </summary>
      public static String Product
      {
          get
          {
              return "Product";
          }
      }

      public static String RequestId
      {
          get
          {
              return "RequestId";
          }
      }

      /// <summary>
      /// Resource likewise hides the Resource class in expressions inside this class; the text
      /// "Resource" is also returned by Request.Resource.
      /// </summary>
      public static String Resource
      {
          get
          {
              return "Resource";
          }
      }

      public static String RevisedClose
      {
          get
          {
              return "RevisedClose";
          }
      }

      public static String SalesRep
      {
          get
          {
              return "SalesRep";
          }
      }

      public static String SalesTeams
      {
          get
          {
              return "SalesTeams";
          }
      }

      public static String Source
      {
          get
          {
              return "Source";
          }
      }

      /// <summary>
      /// The fifteen Srv members run from here to SrvStartDate and are the only texts in this class
      /// that start with "Srv".
      /// </summary>
      public static String SrvBillingOffice
      {
          get
          {
              return "SrvBillingOffice";
          }
      }

      public static String SrvBillingRole
      {
          get
          {
              return "SrvBillingRole";
          }
      }

      public static String SrvCapital
      {
          get
          {
              return "SrvCapital";
          }
      }

      public static String SrvComments
      {
          get
          {
              return "SrvComments";
          }
      }

      public static String SrvCurrency
      {
          get
          {
              return "SrvCurrency";
          }
      }

      public static String SrvDiscount
      {
          get
          {
              return "SrvDiscount";
          }
      }

      public static String SrvEndDate
      {
          get
          {
              return "SrvEndDate";
          }
      }

      /// <summary>
      /// SrvEstTime is a leading part of SrvEstTimeDays and SrvEstTimeFTE. StartsWith("SrvEstTime")
      /// therefore matches three texts, and only an exact comparison picks out this one.
      /// </summary>
      public static String SrvEstTime
      {
          get
          {
              return "SrvEstTime";
          }
      }

      public static String SrvEstTimeDays
      {
          get
          {
              return "SrvEstTimeDays";
          }
      }

      public static String SrvEstTimeFTE
      {
          get
          {
              return "SrvEstTimeFTE";
          }
      }

      public static String SrvFixedFee
      {
          get
          {
              return "SrvFixedFee";
          }
      }

      public static String SrvFunction
      {
          get
          {
              return "SrvFunction";
          }
      }

      public static String SrvNegBillingRate
      {
          get
          {
              return "SrvNegBillingRate";
          }
      }

      public static String SrvNegCostRate
      {
          get
          {
              return "SrvNegCostRate";
          }
      }

      public static String SrvStartDate
      {
          get
          {
              return "SrvStartDate";
          }
      }

      public static String StaffingWorkgroupId
      {
          get
          {
              return "StaffingWorkgroupId";
          }
      }

      public static String Status
      {
          get
          {
              return "Status";
          }
      }

      /// <summary>
      /// Inside Opportunity, an expression starting with System binds to this string property
      /// rather than the System namespace, so code added here reaches that namespace through
      /// global::System. Type names in declarations, such as the String used throughout this class,
      /// are not affected.
      /// </summary>
      public static String System
      {
          get
          {
              return "System";
          }
      }

      /// <summary>
      /// In expressions inside this class, the simple name Type binds to this string property, so
      /// reaching System.Type in an expression here takes global::System.Type. A declaration that
      /// uses Type as a type name still resolves it through the using directive.
      /// </summary>
      public static String Type
      {
          get
          {
              return "Type";
          }
      }

      public static String Won
      {
          get
          {
              return "Won";
          }
      }
    }
}
