/*
 * Validates web API models the way Web API does, through Validator.TryValidateObject, and compares
 * the sorted error messages. The tests cover a time entry's required task and date, and a
 * notification's recipient lists and e-mail addresses.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using Albezo.WebApi.Models;
using Albezo.WebApi.Models.Notifications;
using Albezo.WebApi.Models.TimeSheet;
using Xunit;

namespace Albezo.WebApi.Models.Tests
{
    /// <summary>
    /// The models are validated as Web API does it: Validator over every property attribute.
    /// </summary>
    public class ValidationAttributeTests
    {
        static List<ValidationResult> Validate(object model)
        {
            var results = new List<ValidationResult>();
            // The final true makes Validator run every attribute; with false only Required
            // attributes are checked.
            Validator.TryValidateObject(model, new ValidationContext(model), results, true);
            return results;
        }

        /// <summary>
        /// Messages are sorted so the comparison does not depend on the order attributes are
        /// evaluated.
        /// </summary>
        static string[] Messages(List<ValidationResult> results) =>
            results.Select(x => x.ErrorMessage).OrderBy(x => x).ToArray();

        [Fact]
        public void TimeEntryTurnsDownAnEmptyGuidAndAMissingDate()
        {
            var time = new SimpleStandardTimeModel { Task = new IdentityModel<Guid>() };

            // Task and DateBooked allow no defaults; BookedBy and Resource ([RequiredGuid])
            // accept the empty identities the constructor gives them.
            Assert.Equal(new[] { "Date is required.", "Guid is required." }, Messages(Validate(time)));

            // A null Task gives the same "Guid is required." message as an empty Guid.
            time.Task = null;
            time.DateBooked = new DateTime(2024, 5, 6);
            Assert.Equal(new[] { "Guid is required." }, Messages(Validate(time)));

            time.Task = new IdentityModel<Guid> { Id = Guid.NewGuid() };
            Assert.Empty(Validate(time));
        }

        [Fact]
        public void NotificationNeedsRecipientsWithValidAddresses()
        {
            var notification = new NotificationsModel { FromAddress = "planner@example.com", NotificationId = Guid.NewGuid() };

            // An empty ToAddress list is rejected even though the sender is set.
            Assert.Equal(new[] { "'ToAddress' must have at least one element." }, Messages(Validate(notification)));

            notification.ToAddress.Add("lead@example.com");
            notification.CcAddress.Add("lead@example.com");
            // A duplicate address in the CC list is accepted; only the malformed entry is
            // reported.
            notification.CcAddress.Add("not an address");
            Assert.Equal(new[] { "'CcAddress' contains an invalid email address." }, Messages(Validate(notification)));

            // Index 1 is "not an address", so the notification becomes valid.
            notification.CcAddress.RemoveAt(1);
            Assert.Empty(Validate(notification));
        }
    }
}
