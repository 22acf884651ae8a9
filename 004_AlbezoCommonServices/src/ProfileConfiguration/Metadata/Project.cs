/*
 * Exposes project-related name strings as read-only static properties, each getter returning a
 * literal identical to the property name, for example ProjectID returning "ProjectID". The members
 * group into prefixed runs (Allow, Card, CoMgr, SumMgr, DefWork, Planned and Rest) plus unprefixed
 * ones. Many texts, such as "Name", "Status" and "CardGeneral", match texts from other classes in
 * this namespace. No field or setter exists, so every call is independent and returns the same
 * text. Because the values are properties and not constants, they are read at run time and cannot
 * appear where C# requires a compile-time constant.
 */
using System;

namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
  public  static class Project

    {
      /// <summary>
      /// The ten members from here through AllowTransfer are the only texts in this class starting
      /// with "Allow". AlternateName and AvailToGuest start with "A" but not with "Allow".
      /// </summary>
      public static String AllowCoMgrSaveBaselines
      {
          get
          {
              return "AllowCoMgrSaveBaselines";
          }
      }

      public static String AllowCreateSubProject
      {
          get
          {
              return "AllowCreateSubProject";
          }
      }

      public static String AllowExpOver
      {
          get
          {
              return "AllowExpOver";
          }
      }

      public static String AllowLocOver
      {
          get
          {
              return "AllowLocOver";
          }
      }

      public static String AllowNonLoc
      {
          get
          {
              return "AllowNonLoc";
          }
      }

      public static String AllowProjTimeApp
      {
          get
          {
              return "AllowProjTimeApp";
          }
      }

      public static String AllowSBLWOUppTSK
      {
          get
          {
              return "AllowSBLWOUppTSK";
          }
      }

      public static String AllowSumMgrSaveBaselines
      {
          get
          {
              return "AllowSumMgrSaveBaselines";
          }
      }

      public static String AllowTaskExpenses
      {
          get
          {
              return "AllowTaskExpenses";
          }
      }

      public static String AllowTransfer
      {
          get
          {
              return "AllowTransfer";
          }
      }

      /// <summary>
      /// AlternateName is a different text from Opportunity.AltName and Resource.AltName, so
      /// matching one does not match the others.
      /// </summary>
      public static String AlternateName
      {
          get
          {
              return "AlternateName";
          }
      }

      public static String AvailToGuest
      {
          get
          {
              return "AvailToGuest";
          }
      }

      public static String Billable
      {
          get
          {
              return "Billable";
          }
      }

      public static String BillingContact
      {
          get
          {
              return "BillingContact";
          }
      }

      /// <summary>
      /// The eighteen Card members run from here through CardWorkTaxationInfo and are the only
      /// texts in this class starting with "Card".
      /// </summary>
      public static String CardConfigurableFields
      {
          get
          {
              return "CardConfigurableFields";
          }
      }

      public static String CardFinanceInfo
      {
          get
          {
              return "CardFinanceInfo";
          }
      }

      public static String CardGeneral
      {
          get
          {
              return "CardGeneral";
          }
      }

      public static String CardPortfolio
      {
          get
          {
              return "CardPortfolio";
          }
      }

      public static String CardProjectAccess
      {
          get
          {
              return "CardProjectAccess";
          }
      }

      public static String CardProjectFiscalYearBreakDown
      {
          get
          {
              return "CardProjectFiscalYearBreakDown";
          }
      }

      public static String CardProjectMaterials
      {
          get
          {
              return "CardProjectMaterials";
          }
      }

      public static String CardProjectStatus
      {
          get
          {
              return "CardProjectStatus";
          }
      }

      public static String CardProjectTeam
      {
          get
          {
              return "CardProjectTeam";
          }
      }

      public static String CardRecordHistory
      {
          get
          {
              return "CardRecordHistory";
          }
      }

      public static String CardRelatedBudgetRevisions
      {
          get
          {
              return "CardRelatedBudgetRevisions";
          }
      }

      public static String CardRelatedKnowledge
      {
          get
          {
              return "CardRelatedKnowledge";
          }
      }

      public static String CardRelatedReports
      {
          get
          {
              return "CardRelatedReports";
          }
      }

      /// <summary>
      /// CardRelatedRequests is a leading part of CardRelatedRequestsUdf, so
      /// StartsWith("CardRelatedRequests") matches both and only an exact comparison selects this
      /// one. Request.CardRelatedRequests returns the same text.
      /// </summary>
      public static String CardRelatedRequests
      {
          get
          {
              return "CardRelatedRequests";
          }
      }

      public static String CardRelatedRequestsUdf
      {
          get
          {
              return "CardRelatedRequestsUdf";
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

      public static String CardWorkTaxationInfo
      {
          get
          {
              return "CardWorkTaxationInfo";
          }
      }

      /// <summary>
      /// CoMgrAddNewTask and SumMgrAddNewTask differ only in their "CoMgr" or "SumMgr" prefix, as
      /// do CoMgrDeleteTask and SumMgrDeleteTask. CoMgrAssignSumTask has no SumMgr partner, and
      /// SumMgrEditTask has no CoMgr partner.
      /// </summary>
      public static String CoMgrAddNewTask
      {
          get
          {
              return "CoMgrAddNewTask";
          }
      }

      public static String CoMgrAssignSumTask
      {
          get
          {
              return "CoMgrAssignSumTask";
          }
      }

      public static String CoMgrDeleteTask
      {
          get
          {
              return "CoMgrDeleteTask";
          }
      }

      public static String Comments
      {
          get
          {
              return "Comments";
          }
      }

      public static String CostCenter
      {
          get
          {
              return "CostCenter";
          }
      }

      public static String CPProjectType
      {
          get
          {
              return "CPProjectType";
          }
      }

      public static String CriticalPath
      {
          get
          {
              return "CriticalPath";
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

      /// <summary>
      /// DefWorkCat, DefWorkCode, DefWorkGrp and DefWorkLoc share the prefix "DefWork". DefWorkCat
      /// and DefWorkCode also share "DefWorkC", so a test on that longer prefix catches both.
      /// </summary>
      public static String DefWorkCat
      {
          get
          {
              return "DefWorkCat";
          }
      }

      public static String DefWorkCode
      {
          get
          {
              return "DefWorkCode";
          }
      }

      public static String DefWorkGrp
      {
          get
          {
              return "DefWorkGrp";
          }
      }

      public static String DefWorkLoc
      {
          get
          {
              return "DefWorkLoc";
          }
      }

      public static String DisableRequestRestriction
      {
          get
          {
              return "DisableRequestRestriction";
          }
      }

      public static String DisplaySubProject
      {
          get
          {
              return "DisplaySubProject";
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
      /// ExpBudget, LabourBudget and OtherBudget are three separate texts that all end in "Budget";
      /// no other text in this class does.
      /// </summary>
      public static String ExpBudget
      {
          get
          {
              return "ExpBudget";
          }
      }

      public static String FirstStatus
      {
          get
          {
              return "FirstStatus";
          }
      }

      /// <summary>
      /// FPBillingOffice returns the same text as the FPBillingOffice members of Budget and
      /// Opportunity.
      /// </summary>
      public static String FPBillingOffice
      {
          get
          {
              return "FPBillingOffice";
          }
      }

      public static String IncludePlannedInRollup
      {
          get
          {
              return "IncludePlannedInRollup";
          }
      }

      public static String InheritProjectManager
      {
          get
          {
              return "InheritProjectManager";
          }
      }

      public static String LabourBudget
      {
          get
          {
              return "LabourBudget";
          }
      }

      public static String MSPWBS
      {
          get
          {
              return "MSPWBS";
          }
      }

      public static String Name
      {
          get
          {
              return "Name";
          }
      }

      /// <summary>
      /// In expressions written inside Project, the simple name Opportunity binds to this string
      /// property and hides the Opportunity class of this namespace.
      /// </summary>
      public static String Opportunity
      {
          get
          {
              return "Opportunity";
          }
      }

      public static String OtherBudget
      {
          get
          {
              return "OtherBudget";
          }
      }

      /// <summary>
      /// PlannedDays, PlannedFinish, PlannedFTE, PlannedHours and PlannedStart share the prefix
      /// "Planned", so StartsWith("Planned") gives five matches. Contains("Planned") also matches
      /// IncludePlannedInRollup and the six Rest members, twelve texts in all.
      /// </summary>
      public static String PlannedDays
      {
          get
          {
              return "PlannedDays";
          }
      }

      public static String PlannedFinish
      {
          get
          {
              return "PlannedFinish";
          }
      }

      public static String PlannedFTE
      {
          get
          {
              return "PlannedFTE";
          }
      }

      public static String PlannedHours
      {
          get
          {
              return "PlannedHours";
          }
      }

      public static String PlannedStart
      {
          get
          {
              return "PlannedStart";
          }
      }

      /// <summary>
      /// PPWorkspaceId and PPWorkspaceLink share the prefix "PPWorkspace" and differ only after it.
      /// </summary>
      public static String PPWorkspaceId
      {
          get
          {
              return "PPWorkspaceId";
          }
      }

      public static String PPWorkspaceLink
      {
          get
          {
              return "PPWorkspaceLink";
          }
      }

      /// <summary>
      /// In expressions inside Project, the simple name Product binds to this string property
      /// rather than the Product class.
      /// </summary>
      public static String Product
      {
          get
          {
              return "Product";
          }
      }

      public static String ProjectContact
      {
          get
          {
              return "ProjectContact";
          }
      }

      /// <summary>
      /// ProjectID ends in upper-case "ID", while RequestId below ends in "Id". Default string
      /// equality is ordinal and case-sensitive, so "ProjectId" does not equal this text.
      /// </summary>
      public static String ProjectID
      {
          get
          {
              return "ProjectID";
          }
      }

      /// <summary>
      /// ProjTimeApp is contained in AllowProjTimeApp and SecondProjTimeApp, so a Contains test on
      /// "ProjTimeApp" matches three texts while StartsWith matches only this one.
      /// </summary>
      public static String ProjTimeApp
      {
          get
          {
              return "ProjTimeApp";
          }
      }

      public static String ProposedPhase
      {
          get
          {
              return "ProposedPhase";
          }
      }

      public static String ReplicateWithMSPS
      {
          get
          {
              return "ReplicateWithMSPS";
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
      /// The six Rest members pair TA, Task or Time with Dates or Effort. An ordinal
      /// StartsWith("RestTA") matches only the two TA texts because "RestTask" has a lower-case a,
      /// but a case-insensitive test also catches the two Task texts.
      /// </summary>
      public static String RestTAPlannedDates
      {
          get
          {
              return "RestTAPlannedDates";
          }
      }

      public static String RestTAPlannedEffort
      {
          get
          {
              return "RestTAPlannedEffort";
          }
      }

      public static String RestTaskPlannedDates
      {
          get
          {
              return "RestTaskPlannedDates";
          }
      }

      public static String RestTaskPlannedEffort
      {
          get
          {
              return "RestTaskPlannedEffort";
          }
      }

      public static String RestTimePlannedDates
      {
          get
          {
              return "RestTimePlannedDates";
          }
      }

      public static String RestTimePlannedEffort
      {
          get
          {
              return "RestTimePlannedEffort";
          }
      }

      public static String SecondProjTimeApp
      {
          get
          {
              return "SecondProjTimeApp";
          }
      }

      public static String ServiceSchedulerEnabled
      {
          get
          {
              return "ServiceSchedulerEnabled";
          }
      }

      /// <summary>
      /// Status returns the same text as Opportunity.Status, Product.Status and Request.Status.
      /// StatusFreq starts with "Status" and FirstStatus contains it, so prefix and substring tests
      /// on "Status" match more than this member.
      /// </summary>
      public static String Status
      {
          get
          {
              return "Status";
          }
      }

      public static String StatusFreq
      {
          get
          {
              return "StatusFreq";
          }
      }

      public static String SumMgrAddNewTask
      {
          get
          {
              return "SumMgrAddNewTask";
          }
      }

      public static String SumMgrDeleteTask
      {
          get
          {
              return "SumMgrDeleteTask";
          }
      }

      public static String SumMgrEditTask
      {
          get
          {
              return "SumMgrEditTask";
          }
      }

      public static String SyncProjectPlace
      {
          get
          {
              return "SyncProjectPlace";
          }
      }

      /// <summary>
      /// In expressions inside Project, the simple names Type and Value bind to these string
      /// properties; declarations still resolve Type as a type name through the using directive.
      /// </summary>
      public static String Type
      {
          get
          {
              return "Type";
          }
      }

      public static String Value
      {
          get
          {
              return "Value";
          }
      }

      public static String WorkPerffor
      {
          get
          {
              return "WorkPerffor";
          }
      }
    }
}
