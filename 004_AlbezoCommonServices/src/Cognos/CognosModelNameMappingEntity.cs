using System;

namespace Albezo.CommonServices.Cognos
{
    /// <summary>
    /// Identity is the search path alone, so two mappings with different captions, offices or
    /// revisions still count as equal and collapse to one in hash sets or Distinct().
    /// </summary>
    public class CognosModelNameMappingEntity : IEquatable<CognosModelNameMappingEntity>
    {
        public CognosModelNameMappingEntity()
        {
        }

        public int AddedInRevision { get; set; }
        public string BillingOffice { get; set; }
        public Guid BillingOfficeId { get; set; }
        public string Caption { get; set; }
        public DateTime CreatedOn { get; set; }
        public bool CustomCaption { get; set; }
        public string DataType { get; set; }
        public int Id { get; set; }
        public int ModifiedInRevision { get; set; }
        public string Name { get; set; }
        public string Namespace { get; set; }
        public string PageContentId { get; set; }
        public string SearchPath { get; set; }
        public string Type { get; set; }
        public bool UDF { get; set; }
        public DateTime UpdatedOn { get; set; }

        /// <summary>
        /// string.Equals is ordinal and case-sensitive, and two mappings whose search paths are
        /// both null compare equal.
        /// </summary>
        public bool Equals(CognosModelNameMappingEntity other)
        {
            //Check whether the compared object is null. 
            if (Object.ReferenceEquals(other, null)) return false;

            //Check whether the compared object references the same data. 
            if (Object.ReferenceEquals(this, other)) return true;

            //Check whether the search paths are equal. 
            return string.Equals(SearchPath, other.SearchPath);
        }

        // If Equals() returns true for a pair of objects 
        // then GetHashCode() must return the same value for these objects.

        public override int GetHashCode()
        {
            //Get hash code for the SearchPath field if it is not null.
            int hashSearchPath = SearchPath == null ? 0 : SearchPath.GetHashCode();

            // Hashing only SearchPath keeps this in step with Equals, and a null path maps to
            // zero.
            return hashSearchPath;

        }


    }
}
