/*
 * Gives the field names of a contact record as static string properties, each returning text equal
 * to its name. FieldPrefix "Co" is set on the BusinessEntity attribute, with no UpdateMethod. Most
 * names fall into numbered or paired families: three business address blocks, phone and fax lines,
 * and triples of email, code and text fields. The class keeps no state, so the values can be read
 * in any order.
 */
using Albezo.CommonServices.Entities;

namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
    /// <summary>
    /// The prefix "Co" is held only in the attribute, so FirstName still returns "FirstName", not
    /// "CoFirstName".
    /// </summary>
    [BusinessEntity(
        FieldPrefix = "Co"
        )]
    public static class Contact
    {
        public static string Anniversary { get { return "Anniversary"; } }

        public static string AssistantName { get { return "AssistantName"; } }

        public static string AssistantPh { get { return "AssistantPh"; } }

        public static string Available { get { return "Available"; } }

        public static string Birthday { get { return "Birthday"; } }

        /// <summary>
        /// Each business address block, Bus1, Bus2 and Bus3, has the same nine fields: Addr, Addr2,
        /// Addr3, City, Country, Postal, Prov, WorkGrp and WorkLoc. The digit sits right after Bus,
        /// so the third block's city is "Bus3City", and all three blocks are complete sets of nine.
        /// </summary>
        public static string Bus1Addr { get { return "Bus1Addr"; } }

        public static string Bus1Addr2 { get { return "Bus1Addr2"; } }

        public static string Bus1Addr3 { get { return "Bus1Addr3"; } }

        public static string Bus1City { get { return "Bus1City"; } }

        public static string Bus1Country { get { return "Bus1Country"; } }

        public static string Bus1Postal { get { return "Bus1Postal"; } }

        public static string Bus1Prov { get { return "Bus1Prov"; } }

        public static string Bus1WorkGrp { get { return "Bus1WorkGrp"; } }

        public static string Bus1WorkLoc { get { return "Bus1WorkLoc"; } }

        public static string Bus2Addr { get { return "Bus2Addr"; } }

        public static string Bus2Addr2 { get { return "Bus2Addr2"; } }

        public static string Bus2Addr3 { get { return "Bus2Addr3"; } }

        public static string Bus2City { get { return "Bus2City"; } }

        public static string Bus2Country { get { return "Bus2Country"; } }

        public static string Bus2Postal { get { return "Bus2Postal"; } }

        public static string Bus2Prov { get { return "Bus2Prov"; } }

        public static string Bus2WorkGrp { get { return "Bus2WorkGrp"; } }

        public static string Bus2WorkLoc { get { return "Bus2WorkLoc"; } }

        public static string Bus3Addr { get { return "Bus3Addr"; } }

        public static string Bus3Addr2 { get { return "Bus3Addr2"; } }

        public static string Bus3Addr3 { get { return "Bus3Addr3"; } }

        public static string Bus3City { get { return "Bus3City"; } }

        public static string Bus3Country { get { return "Bus3Country"; } }

        public static string Bus3Postal { get { return "Bus3Postal"; } }

        public static string Bus3Prov { get { return "Bus3Prov"; } }

        public static string Bus3WorkGrp { get { return "Bus3WorkGrp"; } }

        public static string Bus3WorkLoc { get { return "Bus3WorkLoc"; } }

        /// <summary>
        /// Phone names end in Ph and fax names in Fax, with a trailing 2 for second lines.
        /// BusinessPh2 and HomePh2 exist, but there is no second fax, car or mobile line.
        /// </summary>
        public static string BusinessFax { get { return "BusinessFax"; } }

        public static string BusinessPh { get { return "BusinessPh"; } }

        public static string BusinessPh2 { get { return "BusinessPh2"; } }

        public static string CarPh { get { return "CarPh"; } }

        /// <summary>
        /// Code1 to Code3, like Email1 to Email3 and Text1 to Text3 below, are numbered from 1, and
        /// none of these families has an unnumbered base name.
        /// </summary>
        public static string Code1 { get { return "Code1"; } }

        public static string Code2 { get { return "Code2"; } }

        public static string Code3 { get { return "Code3"; } }

        public static string Customer { get { return "Customer"; } }

        public static string Department { get { return "Department"; } }

        public static string Description { get { return "Description"; } }

        public static string Email1 { get { return "Email1"; } }

        public static string Email2 { get { return "Email2"; } }

        public static string Email3 { get { return "Email3"; } }

        public static string FirstName { get { return "FirstName"; } }

        public static string GuestAccess { get { return "GuestAccess"; } }

        public static string History { get { return "History"; } }

        public static string HomeFax { get { return "HomeFax"; } }

        public static string HomePh { get { return "HomePh"; } }

        public static string HomePh2 { get { return "HomePh2"; } }

        public static string LastName { get { return "LastName"; } }

        public static string Manager { get { return "Manager"; } }

        public static string ManagerPh { get { return "ManagerPh"; } }

        public static string MiddleName { get { return "MiddleName"; } }

        public static string MobilePh { get { return "MobilePh"; } }

        /// <summary>
        /// Name is a field separate from FirstName, MiddleName and LastName, and nothing here
        /// builds it from them.
        /// </summary>
        public static string Name { get { return "Name"; } }

        public static string Nickname { get { return "Nickname"; } }

        public static string Office { get { return "Office"; } }

        public static string OtherFax { get { return "OtherFax"; } }

        public static string OtherPh { get { return "OtherPh"; } }

        public static string Pager { get { return "Pager"; } }

        /// <summary>
        /// Password, like every other entry, returns only the field's name, not any value stored in
        /// that field.
        /// </summary>
        public static string Password { get { return "Password"; } }

        public static string Prefix { get { return "Prefix"; } }

        public static string PrimaryPh { get { return "PrimaryPh"; } }

        public static string Profession { get { return "Profession"; } }

        public static string Reference { get { return "Reference"; } }

        public static string Spouse { get { return "Spouse"; } }

        public static string Suffix { get { return "Suffix"; } }

        public static string Text1 { get { return "Text1"; } }

        public static string Text2 { get { return "Text2"; } }

        public static string Text3 { get { return "Text3"; } }

        public static string Title { get { return "Title"; } }

        public static string Type { get { return "Type"; } }

        /// <summary>
        /// The entries are kept in sorted order by name, and WebAddress comes last. C# rejects
        /// duplicate member names, so no name can appear twice within the class.
        /// </summary>
        public static string WebAddress { get { return "WebAddress"; } }
    }
}
