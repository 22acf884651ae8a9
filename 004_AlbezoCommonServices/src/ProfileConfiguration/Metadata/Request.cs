/*
 * Exposes request-related name strings as read-only static properties whose getters each return a
 * literal identical to the property name, for example DateRequired returning "DateRequired", plus
 * one nested static class that holds no members. Nothing is stored, so calls are independent and
 * always return the same text. Several texts repeat those of other classes here, such as
 * "Customer", "Engagement", "Status" and the Card texts, so a string alone does not say which
 * class produced it. As properties, the values cannot stand where a compile-time constant is
 * required.
 */
using System;

namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
  public  static class Request

    {
      public static String Assignment
      {
          get
          {
              return "Assignment";
          }
      }

      /// <summary>
      /// The fifteen Card members run from here through CardWorkflow, and seven of them start with
      /// "CardRelated". A test on "CardRe" also catches CardRecordHistory and CardResourceDemand,
      /// nine texts in all.
      /// </summary>
      public static String CardAdditionalDescription
      {
          get
          {
              return "CardAdditionalDescription";
          }
      }

      public static String CardAttachments
      {
          get
          {
              return "CardAttachments";
          }
      }

      public static String CardConfigurableFields
      {
          get
          {
              return "CardConfigurableFields";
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

      public static String CardRelatedContracts
      {
          get
          {
              return "CardRelatedContracts";
          }
      }

      public static String CardRelatedKnowledge
      {
          get
          {
              return "CardRelatedKnowledge";
          }
      }

      public static String CardRelatedOpportunities
      {
          get
          {
              return "CardRelatedOpportunities";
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

      public static String CardRelatedRequests
      {
          get
          {
              return "CardRelatedRequests";
          }
      }

      public static String CardRelatedTasks
      {
          get
          {
              return "CardRelatedTasks";
          }
      }

      public static String CardResourceDemand
      {
          get
          {
              return "CardResourceDemand";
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

      public static String Category
      {
          get
          {
              return "Category";
          }
      }

      public static String ClientPortal
      {
          get
          {
              return "ClientPortal";
          }
      }

      /// <summary>
      /// Customer and Engagement return the same texts as Budget.Customer and Budget.Engagement.
      /// </summary>
      public static String Customer
      {
          get
          {
              return "Customer";
          }
      }

      public static String DateRequired
      {
          get
          {
              return "DateRequired";
          }
      }

      public static String Details
      {
          get
          {
              return "Details";
          }
      }

      /// <summary>
      /// Effort is a leading part of EffortDays and EffortFTE, so StartsWith("Effort") matches
      /// three texts; EstEffortHrs contains "Effort" without starting with it.
      /// </summary>
      public static String Effort
      {
          get
          {
              return "Effort";
          }
      }

      public static String EffortDays
      {
          get
          {
              return "EffortDays";
          }
      }

      public static String EffortFTE
      {
          get
          {
              return "EffortFTE";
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
      /// EstEffortHrs, EstOtherCosts, EstServCosts and EstSystemCost share the prefix "Est".
      /// EstOtherCosts and EstServCosts end in "Costs" while EstSystemCost ends in "Cost", so an
      /// EndsWith test on "Costs" skips the last.
      /// </summary>
      public static String EstEffortHrs
      {
          get
          {
              return "EstEffortHrs";
          }
      }

      public static String EstOtherCosts
      {
          get
          {
              return "EstOtherCosts";
          }
      }

      public static String EstServCosts
      {
          get
          {
              return "EstServCosts";
          }
      }

      public static String EstSystemCost
      {
          get
          {
              return "EstSystemCost";
          }
      }

      public static String Initiator
      {
          get
          {
              return "Initiator";
          }
      }

      public static String OriginatRequest
      {
          get
          {
              return "OriginatRequest";
          }
      }

      /// <summary>
      /// In expressions written inside Request, the simple names Product, Project and Resource bind
      /// to these string properties, hiding the classes of the same names in this namespace.
      /// </summary>
      public static String Product
      {
          get
          {
              return "Product";
          }
      }

      public static String Project
      {
          get
          {
              return "Project";
          }
      }

      public static String Quantity
      {
          get
          {
              return "Quantity";
          }
      }

      public static String RDFunction
      {
          get
          {
              return "RDFunction";
          }
      }

      public static String Reason
      {
          get
          {
              return "Reason";
          }
      }

      public static String RefeNumber
      {
          get
          {
              return "RefeNumber";
          }
      }

      public static String ReportedOn
      {
          get
          {
              return "ReportedOn";
          }
      }

      /// <summary>
      /// RequestNumber, RequestPriority and RequestUpdate are the only texts in this class that
      /// start with "Request".
      /// </summary>
      public static String RequestNumber
      {
          get
          {
              return "RequestNumber";
          }
      }

      public static String RequestPriority
      {
          get
          {
              return "RequestPriority";
          }
      }

      public static String RequestUpdate
      {
          get
          {
              return "RequestUpdate";
          }
      }

      public static String Resolution
      {
          get
          {
              return "Resolution";
          }
      }

      public static String Resource
      {
          get
          {
              return "Resource";
          }
      }

      public static String Responsible
      {
          get
          {
              return "Responsible";
          }
      }

      public static String ShortDescription
      {
          get
          {
              return "ShortDescription";
          }
      }

      /// <summary>
      /// ShowOnTimesheet starts with "ShowOn" like Product's ShowOnEng, ShowOnOpp and ShowOnReq,
      /// but it lives in a different class.
      /// </summary>
      public static String ShowOnTimesheet
      {
          get
          {
              return "ShowOnTimesheet";
          }
      }

      public static String Softbooked
      {
          get
          {
              return "Softbooked";
          }
      }

      /// <summary>
      /// StartDate and EndDate return the same texts as Product.StartDate and Product.EndDate.
      /// </summary>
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

      /// <summary>
      /// SubCategory contains "Category" without starting with it, so StartsWith("Category")
      /// matches only Category while Contains matches both.
      /// </summary>
      public static String SubCategory
      {
          get
          {
              return "SubCategory";
          }
      }

      public static String SupportDesk
      {
          get
          {
              return "SupportDesk";
          }
      }

      public static String Suspended
      {
          get
          {
              return "Suspended";
          }
      }

      /// <summary>
      /// In expressions inside Request, the simple name Type binds to this string property; type
      /// declarations still resolve Type through the using directive.
      /// </summary>
      public static String Type
      {
          get
          {
              return "Type";
          }
      }

      public static String UpdateAvailability
      {
          get
          {
              return "UpdateAvailability";
          }
      }

      /// <summary>
      /// Workgroup returns the same text as Resource.Workgroup. Opportunity.StaffingWorkgroupId and
      /// Resource.GlobalWorkgroup are distinct texts that merely contain it.
      /// </summary>
      public static String Workgroup
      {
          get
          {
              return "Workgroup";
          }
      }

      /// <summary>
      /// Keys of the requested resource of a request. The resource request profile imports it; it uses
      /// none of its keys there.
      /// </summary>
      public static class RequestedResource
      {
      }
    }
}
