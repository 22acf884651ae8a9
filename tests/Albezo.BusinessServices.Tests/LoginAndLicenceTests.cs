using System;
using System.ComponentModel;
using Albezo.BusinessServices.Login;
using Albezo.BusinessServices.Shared;
using Albezo.CommonServices;
using Xunit;

namespace Albezo.BusinessServices.Tests
{
    /// <summary>
    /// Passwords are checked, changed and reset against SQL Server only (the password rules of the resource are in
    /// DeliveryRulesTests); licence counting reads the registration there first, so nothing is granted without it.
    /// </summary>
    public class LoginAndLicenceTests
    {
        public LoginAndLicenceTests()
        {
            TestContext.Set();
        }

        [Fact]
        public void PasswordsAreCheckedChangedAndResetInTheDatabaseOnlyForKnownKindsOfLogin()
        {
            ILogin login = new Login.Login();
            var id = Guid.NewGuid();

            Assert.True(TestContext.ReachedSqlServer(Record.Exception(() => login.ValidatePassword(LoginType.Resource, id, "s3cret"))));
            Assert.True(TestContext.ReachedSqlServer(Record.Exception(() => login.UpdatePassword(LoginType.Contact, id, "s3cret"))));
            // The reset looks the account up by its e-mail address first.
            Assert.True(TestContext.ReachedSqlServer(Record.Exception(() => login.ResetPassword("pat@example.com", LoginType.Resource, Guid.NewGuid()))));

            Assert.Throws<InvalidEnumArgumentException>(() => login.ValidatePassword((LoginType)7, id, "s3cret"));
            Assert.Throws<InvalidEnumArgumentException>(() => login.UpdatePassword((LoginType)7, id, "s3cret"));
            Assert.Throws<InvalidEnumArgumentException>(() => login.ResetPassword("pat@example.com", (LoginType)7, Guid.NewGuid()));
            Assert.ThrowsAny<ArgumentException>(() => login.ResetPassword(string.Empty, LoginType.Contact, Guid.NewGuid()));
        }

        [Fact]
        public void NoLicenceIsCountedWithoutTheRegistration()
        {
            var resource = Guid.NewGuid().ToString();

            // A counted feature and the guest licence a contact's guest access takes: both read the registration and
            // usage from SQL Server first, and fail rather than grant.
            Assert.True(TestContext.ReachedSqlServer(Record.Exception(() => FeaturesRolesCommand.AddFeature(resource, Guid.NewGuid().ToString(), false, "TIM", true, null))));
            Assert.ThrowsAny<Exception>(() => new CPLicenses().MaxUsage("GUL"));
            Assert.ThrowsAny<Exception>(() => new CPLicenses().ModifyUsage("GUL", 1, true));
            // Feature rows are signed with the registration key, which only the database holds.
            Assert.True(TestContext.ReachedSqlServer(Record.Exception(() => FeaturesRolesCommand.CreateSignature(resource, "2", "TIM"))));
        }
    }
}
