using System;
using System.Data.SqlClient;
using Games.Tests;
using SqlServerStandIn;
using Xunit;
using static CyleNor.Security.UserSecurity;

namespace CyleNor.Security.Tests
{
    public class UserSecurityTests
    {
        // Starts the stand-in, and points the event log at the run's folder, before UserSecurity is made.
        readonly Server server = StandIn.Server;
        readonly UserSecurity security = new UserSecurity();

        [Fact]
        public void RightPasswordsAuthenticateTwoUsers()
        {
            Assert.Equal(LoginReturnCode.AccessAuthenticated, security.ValidateUserLogin("alice", "wonderland"));
            Assert.Equal(LoginReturnCode.AccessAuthenticated, security.ValidateUserLogin("bob", "builder"));
        }

        [Fact]
        public void WrongPasswordGivesIncorrectPasswordAndAnAuditWarning()
        {
            LoginReturnCode result = LoginReturnCode.AccessAuthenticated;
            string entry = Assert.Single(StandIn.NewEntries(() => result = security.ValidateUserLogin("alice", "rabbit")));
            Assert.Equal(LoginReturnCode.AccessIncorrectPassword, result);
            Assert.Contains("EntryType: 2", entry);
            Assert.Contains("Source: CyleNor.Security", entry);
            Assert.Contains("Login Failure for user : alice", entry);
        }

        [Fact]
        public void UnknownUserIsInvalidWithNoAuditEntry()
        {
            LoginReturnCode result = LoginReturnCode.AccessAuthenticated;
            Assert.Empty(StandIn.NewEntries(() => result = security.ValidateUserLogin("mallory", "wonderland")));
            Assert.Equal(LoginReturnCode.AccessInvalid, result);
        }

        [Fact]
        public void NoAuditEntryWhenSecurityAuditIsFalse()
        {
            object result = null;
            Assert.Empty(StandIn.NewEntries(() => result = StandIn.WithSetting("SecurityAudit", "false", () => new UserSecurity().ValidateUserLogin("alice", "rabbit"))));
            Assert.Equal(LoginReturnCode.AccessIncorrectPassword, result);
        }

        [Fact]
        public void LookupShowsTheUserWithTheDateALoginJustMoved()
        {
            string fullName = null, email = null;
            DateTime authDate = DateTime.MinValue;
            security.ValidateUserLogin("bob", "builder");
            security.GetUserInfo("bob", ref fullName, ref email, ref authDate);
            Assert.Equal("Bob Stone", fullName);
            Assert.Equal("bob@example.com", email);
            Assert.InRange(authDate, DateTime.Now.AddMinutes(-1), DateTime.Now.AddSeconds(1));

            // For an unknown user the result set has no row, and the asserts require the ref
            // values left from bob to be replaced by empty strings and MinValue.
            security.GetUserInfo("mallory", ref fullName, ref email, ref authDate);
            Assert.Equal("", fullName);
            Assert.Equal("", email);
            Assert.Equal(DateTime.MinValue, authDate);
        }

        [Fact]
        public void StoppedServerErrorIsPassedOn()
        {
            // The SqlException raised in the other domain reaches this call through DoCallBack.
            Assert.Throws<SqlException>(() => StandIn.WithSetting("SecurityConnection", StandIn.StoppedConnection(), () => new UserSecurity().ValidateUserLogin("alice", "wonderland")));
        }
    }
}
