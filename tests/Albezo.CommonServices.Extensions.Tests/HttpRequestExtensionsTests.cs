/*
 * Tests the HttpRequest extensions that read typed, enum and whitelisted values from the query
 * string and the url-encoded form. Each scenario runs through TestHost.RunWeb in the shared web
 * domain, which null settings select. It builds requests with TestHost.Request and packs the
 * results into an object array that crosses back to the test's domain to be asserted. The Get
 * methods end a request with status 500 on a value they refuse, and a bad typed value also throws.
 * The TryGet methods give a default and leave the status at 200.
 */
using System;
using Albezo.Tests;
using Xunit;

namespace Albezo.CommonServices.Extensions.Tests
{
    /// <summary>
    /// Each scenario runs in the web application's domain on a request handed in by the host.
    /// </summary>
    public class HttpRequestExtensionsTests
    {
        /// <summary>
        /// Whitelist used for both query and form lookups: "Delete" is never in it, and lowercase
        /// "edit" matches only when a case-insensitive comparer is passed.
        /// </summary>
        private static readonly string[] Modes = { "View", "Edit" };

        /// <summary>
        /// Only supplies the type argument for GetFormEnum; the enum readers return the matching
        /// name as a string, not the enum value.
        /// </summary>
        public enum Mode { View, Edit }

        [Fact]
        public void TypedAndWhitelistedValuesComeFromQueryStringAndForm()
        {
            // Null settings give the same host key as empty settings, so every test in this class
            // shares one web domain and its static state.
            var values = TestHost.RunWeb(null, () =>
            {
                var id = new Guid("6f9619ff-8b86-d011-b42d-00c04fc964ff");
                // The query's %20 decodes to a space and the hyphen stays, giving "Ann Lee-Smith";
                // the form body is read because the request is a url-encoded POST.
                var context = TestHost.Request(
                    "id=42&day=Monday&name=Ann%20Lee-Smith&guid=" + id,
                    "amount=12.5&mode=Edit&when=2024-01-31");
                var request = context.Request;
                // Values are boxed into one array so Assert.Equal can compare them element by
                // element after the array is marshalled out of the web domain.
                return new object[]
                {
                    request.GetQueryStringValue<int>("id"),
                    request.GetQueryStringValue<Guid>("guid"),
                    request.GetQueryStringEnum<DayOfWeek>("day"),
                    request.GetQueryStringValue("name"),
                    request.GetFormValue<decimal>("amount"),
                    request.GetFormValue<DateTime>("when"),
                    request.GetFormValue("mode", Modes),
                    request.GetFormEnum<Mode>("mode"),
                    request.IsNullOrEmpty("mode"),
                    request.IsNullOrEmpty("absent"),
                    context.Response.StatusCode
                };
            });

            // 42 is an int, both enum readers give names ("Monday", "Edit"), IsNullOrEmpty is
            // false for a present key and true for an absent one, and status 200 shows no call
            // ended the request.
            Assert.Equal(new object[] { 42, new Guid("6f9619ff-8b86-d011-b42d-00c04fc964ff"), "Monday", "Ann Lee-Smith", 12.5m, new DateTime(2024, 1, 31), "Edit", "Edit", false, true, 200 }, values);
        }

        [Fact]
        public void DisallowedValueEndsTheRequestWithStatus500()
        {
            var results = TestHost.RunWeb(null, () =>
            {
                // %3B decodes to a semicolon, which GetQueryStringValue without a whitelist
                // refuses by setting status 500 instead of throwing.
                var name = TestHost.Request("name=x%3By");
                name.Request.GetQueryStringValue("name");

                // Each refused value gets a request of its own so that each status code can be
                // checked separately.
                var mode = TestHost.Request("", "mode=Delete");
                mode.Request.GetFormValue("mode", Modes);

                var amount = TestHost.Request("", "amount=lots");
                // An unparseable int both sets status 500 and throws; Throws keeps the exception
                // name so the scenario can go on.
                var thrown = TestHost.Throws(() => amount.Request.GetFormValue<int>("amount"));

                // "Someday" is not a DayOfWeek name, so the strict enum reader ends this request
                // too.
                var day = TestHost.Request("day=Someday");
                day.Request.GetQueryStringEnum<DayOfWeek>("day");

                return new object[]
                {
                    name.Response.StatusCode, mode.Response.StatusCode, mode.Response.StatusDescription,
                    amount.Response.StatusCode, thrown, day.Response.StatusCode
                };
            });

            Assert.Equal(500, results[0]);
            Assert.Equal(500, results[1]);
            // Only the whitelist refusal's status description is checked, and only its start.
            Assert.StartsWith("ERROR - Data appears to have been tampered with", (string)results[2]);
            Assert.Equal(500, results[3]);
            Assert.NotNull(results[4]);
            Assert.Equal(500, results[5]);
        }

        [Fact]
        public void TryGetGivesTheDefaultInsteadOfEndingTheRequest()
        {
            var values = TestHost.RunWeb(null, () =>
            {
                // The query holds lowercase mode=edit and the form holds mode=Delete, so the same
                // key gives different results depending on which collection is read.
                var context = TestHost.Request("name=x%3By&mode=edit&day=Someday", "amount=lots&mode=Delete");
                var request = context.Request;
                return new object[]
                {
                    request.TryGetQueryStringValue("name", "fallback"),
                    request.TryGetFormValue<int>("amount"),
                    request.TryGetFormValue("mode", Modes, "View"),
                    request.TryGetQueryStringEnum<DayOfWeek>("day"),
                    request.TryGetQueryStringValue("mode", Modes, StringComparer.OrdinalIgnoreCase),
                    request.TryGetQueryStringValue("mode", Modes),
                    request.TryGetQueryStringValue("absent", "fallback"),
                    request.TryGetQueryStringValue<Guid>("absent"),
                    context.Response.StatusCode
                };
            });

            // Trace: a refused name gives "fallback" and the unparseable amount gives default(int)
            // 0. Form mode Delete gives the "View" default, and the unknown day gives "" rather
            // than a default enum. With OrdinalIgnoreCase, "edit" passes and comes back as sent,
            // while without a comparer it gives "". An absent key gives "" even with a fallback,
            // and Guid.Empty for the typed read. The status stays 200.
            Assert.Equal(new object[] { "fallback", 0, "View", "", "edit", "", "", Guid.Empty, 200 }, values);
        }

        [Fact]
        public void EmptyKeysMissingValuesAndEmptyWhitelistsAreRefused()
        {
            var thrown = TestHost.RunWeb(null, () =>
            {
                // The request holds only "name", so every other key is absent.
                var request = TestHost.Request("name=Ann").Request;
                return new[]
                {
                    TestHost.Throws(() => request.GetQueryStringValue("")),
                    TestHost.Throws(() => request.GetFormValue<int>(null)),
                    TestHost.Throws(() => request.GetQueryStringValue("absent")),
                    TestHost.Throws(() => request.GetFormValue<int>("absent")),
                    TestHost.Throws(() => request.GetQueryStringValue("name", new string[0])),
                    TestHost.Throws(() => request.IsNullOrEmpty("")),
                    request.GetFormEnum<Mode>("")
                };
            });

            // An empty or null key gives ArgumentException, but IsNullOrEmpty("") gives
            // ArgumentOutOfRangeException. An absent key for a Get gives
            // ArgumentOutOfRangeException, and an empty whitelist gives ArgumentException.
            // GetFormEnum with an empty key returns "" without throwing.
            Assert.Equal(
                new[] { "ArgumentException", "ArgumentException", "ArgumentOutOfRangeException", "ArgumentOutOfRangeException", "ArgumentException", "ArgumentOutOfRangeException", "" },
                thrown);
        }
    }
}
