using System;
using Fendelor.DirectoryServices.Users;
using Fendelor.Security;
using Xunit;

namespace Fendelor.Tests
{
    /// <summary>The branches that run before the Windows host call (ADSI, LogonUser).</summary>
    public class WindowsHostTests
    {
        [Fact]
        public void PasswordExpiryNeedsADomainQualifiedName()
        {
            Assert.Equal(-1, UserDirectory.GetPasswordExpirationDaysLeft("alice"));
            // A failed lookup is thrown to a caller that asks for it, not shown as a never-expiring password.
            Assert.Equal(-1, UserDirectory.GetPasswordExpirationDaysLeft("alice", "DOMAIN"));
            Assert.ThrowsAny<Exception>(() => UserDirectory.GetPasswordExpirationDaysLeft("alice", "DOMAIN", true));
        }

        [Fact]
        public void ImpersonationRejectsMissingCredentialsAndFailsWithoutLogonUser()
        {
            using (UserImpersonator impersonator = new UserImpersonator())
            {
                Assert.Throws<ArgumentException>(() => impersonator.Impersonate("alice", ""));
                Assert.False(impersonator.Impersonate(@"DOMAIN\alice", "secret"));
            }
        }
    }
}
