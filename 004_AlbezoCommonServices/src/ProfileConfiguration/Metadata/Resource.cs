/*
 * Exposes resource-related name strings as read-only static properties, each getter returning a
 * literal equal to the property name, for example HireDate returning "HireDate", plus one nested
 * static class with no members. The class keeps no state, so calls may come in any order and
 * always return the same text. Many texts, such as "Name", "Currency", "CostCenter" and the Card
 * texts, equal texts from other classes in this namespace. Because the values are properties
 * rather than constants, they are read at run time and cannot be case labels or attribute
 * arguments.
 */
using System;

namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
  public  static class Resource

    {
      /// <summary>
      /// Address is a leading part of AddressLocation, so StartsWith("Address") matches both and
      /// only an exact comparison picks this one.
      /// </summary>
      public static String Address
      {
          get
          {
              return "Address";
          }
      }

      public static String AddressLocation
      {
          get
          {
              return "AddressLocation";
          }
      }

      public static String AllowGaps
      {
          get
          {
              return "AllowGaps";
          }
      }

      /// <summary>
      /// AltExpApp, AltName and AltTimeApp share the prefix "Alt". AltExpApp and AltTimeApp end
      /// with ExpApp and TimeApp, the texts of members below, so an EndsWith test on "TimeApp"
      /// matches both AltTimeApp and TimeApp.
      /// </summary>
      public static String AltExpApp
      {
          get
          {
              return "AltExpApp";
          }
      }

      public static String AltName
      {
          get
          {
              return "AltName";
          }
      }

      public static String AltTimeApp
      {
          get
          {
              return "AltTimeApp";
          }
      }

      public static String AnnualHrs
      {
          get
          {
              return "AnnualHrs";
          }
      }

      /// <summary>
      /// The nine Card members run from here through CardTeamFolders and are the only texts in this
      /// class starting with "Card".
      /// </summary>
      public static String CardConfigurableFields
      {
          get
          {
              return "CardConfigurableFields";
          }
      }

      public static String CardFunctionsInfo
      {
          get
          {
              return "CardFunctionsInfo";
          }
      }

      public static String CardGeneral
      {
          get
          {
              return "CardGeneral";
          }
      }

      public static String CardProjectHistory
      {
          get
          {
              return "CardProjectHistory";
          }
      }

      public static String CardQualifications
      {
          get
          {
              return "CardQualifications";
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

      public static String CardRelatedReports
      {
          get
          {
              return "CardRelatedReports";
          }
      }

      public static String CardTeamFolders
      {
          get
          {
              return "CardTeamFolders";
          }
      }

      public static String Cell
      {
          get
          {
              return "Cell";
          }
      }

      public static String City
      {
          get
          {
              return "City";
          }
      }

      public static String ConversionToDay
      {
          get
          {
              return "ConversionToDay";
          }
      }

      /// <summary>
      /// CostCenter returns the same text as Opportunity.CostCenter and Project.CostCenter.
      /// </summary>
      public static String CostCenter
      {
          get
          {
              return "CostCenter";
          }
      }

      public static String Country
      {
          get
          {
              return "Country";
          }
      }

      /// <summary>
      /// Currency differs from RateCurrency, which ends in it, so an EndsWith test on "Currency"
      /// matches both while an exact comparison matches one.
      /// </summary>
      public static String Currency
      {
          get
          {
              return "Currency";
          }
      }

      /// <summary>
      /// DailyCost and DailyRate, HrCost and HrRate, and OTCost and OTRate are three pairs whose
      /// members differ only in ending with "Cost" or "Rate". RateCurrency and RateEffDate start
      /// with "Rate" instead.
      /// </summary>
      public static String DailyCost
      {
          get
          {
              return "DailyCost";
          }
      }

      public static String DailyRate
      {
          get
          {
              return "DailyRate";
          }
      }

      /// <summary>
      /// DayEndTime and DayStartTime share "Day" and end in "Time". DailyCost and DailyRate start
      /// with "Da" but not with "Day", so a prefix test on "Day" leaves them out.
      /// </summary>
      public static String DayEndTime
      {
          get
          {
              return "DayEndTime";
          }
      }

      public static String DayStartTime
      {
          get
          {
              return "DayStartTime";
          }
      }

      public static String DBLogin
      {
          get
          {
              return "DBLogin";
          }
      }

      public static String Description
      {
          get
          {
              return "Description";
          }
      }

      public static String Email
      {
          get
          {
              return "Email";
          }
      }

      public static String ExpApp
      {
          get
          {
              return "ExpApp";
          }
      }

      public static String Fax
      {
          get
          {
              return "Fax";
          }
      }

      public static String Features
      {
          get
          {
              return "Features";
          }
      }

      /// <summary>
      /// FirstName, MiddleName and LastName all end in "Name", as do AltName and Name, so an
      /// EndsWith test on "Name" matches five texts here.
      /// </summary>
      public static String FirstName
      {
          get
          {
              return "FirstName";
          }
      }

      public static String FullDayHrs
      {
          get
          {
              return "FullDayHrs";
          }
      }

      /// <summary>
      /// GlobalWorkgroup contains Workgroup, the text of the member at the end of this class, so
      /// Contains("Workgroup") matches both while an exact comparison matches one.
      /// </summary>
      public static String GlobalWorkgroup
      {
          get
          {
              return "GlobalWorkgroup";
          }
      }

      public static String HireDate
      {
          get
          {
              return "HireDate";
          }
      }

      public static String HomePh
      {
          get
          {
              return "HomePh";
          }
      }

      public static String HrCost
      {
          get
          {
              return "HrCost";
          }
      }

      public static String HrRate
      {
          get
          {
              return "HrRate";
          }
      }

      public static String LastName
      {
          get
          {
              return "LastName";
          }
      }

      public static String License
      {
          get
          {
              return "License";
          }
      }

      public static String LieuCarryOver
      {
          get
          {
              return "LieuCarryOver";
          }
      }

      public static String MiddleName
      {
          get
          {
              return "MiddleName";
          }
      }

      /// <summary>
      /// Name returns the same text as Opportunity.Name, Portfolio.Name, Product.Name and
      /// Project.Name.
      /// </summary>
      public static String Name
      {
          get
          {
              return "Name";
          }
      }

      public static String NTLogon
      {
          get
          {
              return "NTLogon";
          }
      }

      /// <summary>
      /// Number returns the same text as Product.Number.
      /// </summary>
      public static String Number
      {
          get
          {
              return "Number";
          }
      }

      public static String OfficeExt
      {
          get
          {
              return "OfficeExt";
          }
      }

      public static String OfficePh
      {
          get
          {
              return "OfficePh";
          }
      }

      public static String OrganizationalInfoEffDate
      {
          get
          {
              return "OrganizationalInfoEffDate";
          }
      }

      public static String OTCost
      {
          get
          {
              return "OTCost";
          }
      }

      public static String OTRate
      {
          get
          {
              return "OTRate";
          }
      }

      public static String Pager
      {
          get
          {
              return "Pager";
          }
      }

      /// <summary>
      /// PayFreq, PayLag, PayrollEndDate and PayrollGroup all start with "Pay"; only the last two
      /// start with "Payroll".
      /// </summary>
      public static String PayFreq
      {
          get
          {
              return "PayFreq";
          }
      }

      public static String PayLag
      {
          get
          {
              return "PayLag";
          }
      }

      public static String PayrollEndDate
      {
          get
          {
              return "PayrollEndDate";
          }
      }

      public static String PayrollGroup
      {
          get
          {
              return "PayrollGroup";
          }
      }

      public static String Postal
      {
          get
          {
              return "Postal";
          }
      }

      public static String PrimaryFunction
      {
          get
          {
              return "PrimaryFunction";
          }
      }

      public static String Prov
      {
          get
          {
              return "Prov";
          }
      }

      public static String RateCurrency
      {
          get
          {
              return "RateCurrency";
          }
      }

      /// <summary>
      /// RateEffDate and OrganizationalInfoEffDate both end in "EffDate", so an EndsWith test on
      /// that suffix matches both.
      /// </summary>
      public static String RateEffDate
      {
          get
          {
              return "RateEffDate";
          }
      }

      public static String ReportsTo
      {
          get
          {
              return "ReportsTo";
          }
      }

      public static String Roles
      {
          get
          {
              return "Roles";
          }
      }

      /// <summary>
      /// SubCycle and SubHrs share the prefix "Sub". SubHrs, VacHrs, AnnualHrs and FullDayHrs all
      /// end in "Hrs".
      /// </summary>
      public static String SubCycle
      {
          get
          {
              return "SubCycle";
          }
      }

      public static String SubHrs
      {
          get
          {
              return "SubHrs";
          }
      }

      public static String TerminationDate
      {
          get
          {
              return "TerminationDate";
          }
      }

      public static String TimeApp
      {
          get
          {
              return "TimeApp";
          }
      }

      public static String TimeZone
      {
          get
          {
              return "TimeZone";
          }
      }

      public static String Title
      {
          get
          {
              return "Title";
          }
      }

      /// <summary>
      /// In expressions inside Resource, the simple name Type binds to this string property.
      /// Declarations that use Type as a type name still resolve it through the using directive.
      /// </summary>
      public static String Type
      {
          get
          {
              return "Type";
          }
      }

      /// <summary>
      /// VacCarryOver and LieuCarryOver both end in "CarryOver", and VacCarryOver and VacHrs both
      /// start with "Vac".
      /// </summary>
      public static String VacCarryOver
      {
          get
          {
              return "VacCarryOver";
          }
      }

      public static String VacHrs
      {
          get
          {
              return "VacHrs";
          }
      }

      /// <summary>
      /// Workgroup returns the same text as Request.Workgroup.
      /// </summary>
      public static String Workgroup
      {
          get
          {
              return "Workgroup";
          }
      }

      /// <summary>
      /// Keys of the resource manager of a resource. The resource request profile imports it; it uses
      /// none of its keys there.
      /// </summary>
      public static class ResourceManager
      {
      }
    }
}
