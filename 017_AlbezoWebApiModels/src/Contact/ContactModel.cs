namespace Albezo.WebApi.Models.Contact
{
    /// <summary>
    /// A contact row for a customer, with phone, e-mail and naming parts.
    /// </summary>
    public class ContactModel : BaseModel
    {
        /// <summary>
        /// Indicates whether the contact is in My Contacts in Web Client; 0 indicates that the contact is not in My Contacts.
        /// </summary>
        public int AvailableToMe { get; set; }

        public string? BusinessPhone { get; set; }

        /// <summary>
        /// The unique identifier for a contact.
        /// </summary>
        public IdentityModel<Guid> Contact { get; set; }

        public IdentityModel<Guid> ContactType { get; set; }

        /// <summary>
        /// The unique identifier for a customer.
        /// </summary>
        public IdentityModel<Guid> Customer { get; set; }

        public string? Email { get; set; }

        /// <summary>
        /// Null when no access is recorded.
        /// </summary>
        public DateTime? LastAccess { get; set; }

        public string? Prefix { get; set; }

        /// <summary>
        /// Indicates if this is customer's Reference contact.
        /// </summary>
        public bool Reference { get; set; }

        public string? Suffix { get; set; }

        public string? Title { get; set; }
    }
}
