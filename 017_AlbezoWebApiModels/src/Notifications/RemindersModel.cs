using System.Collections.Generic;

namespace Albezo.WebApi.Models.Notifications
{
    /// <summary>
    /// Model to represent reminders
    /// </summary>
    public class RemindersModel : BaseModel
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="RemindersModel" /> class
        /// </summary>
        public RemindersModel()
        {
            // The setter is private, so this constructor is the only place the dictionary is
            // created; entries are added to it, and it is never null on a new instance.
            Reminders = new Dictionary<string, object>();
        }

        /// <summary>
        /// Gets the reminders
        /// </summary>
        public IDictionary<string, object> Reminders { get; private set; }
    }
}
