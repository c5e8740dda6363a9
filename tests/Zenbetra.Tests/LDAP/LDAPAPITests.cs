/*
 * Integration tests that run the LDAPAPI helpers against a real slapd holding the directory the
 * fixture writes. One test checks credential validation, including with a blank base DN. The
 * others check distribution-group listing, nested distribution-list expansion across the cycle
 * between the Sales and Team groups, listing a group's users, and that a security group or an
 * unknown name expands to nothing. Every call connects to the fixture's chosen loopback host,
 * mostly on port 389.
 */
using System;
using System.Linq;
using Xunit;
using Zenbetra.LDAP;

namespace Zenbetra.Tests.LDAP
{
    /// <summary>
    /// IClassFixture makes xUnit start one slapd for the whole class and dispose it after the last
    /// test, so these tests share and must not change the directory.
    /// </summary>
    public class LDAPAPITests : IClassFixture<SlapdFixture>
    {
        private readonly SlapdFixture _ldap;

        public LDAPAPITests(SlapdFixture ldap)
        {
            _ldap = ldap;
        }

        [Fact]
        public void ValidateLdapTellsGoodFromBadCredentials()
        {
            // The success text is matched exactly, so any change to the wording ValidateLdap
            // returns breaks these assertions.
            Assert.Equal("The LDAP connection was successful.", LDAPAPI.ValidateLdap(_ldap.Server, 389, SlapdFixture.BaseDn, SlapdFixture.Admin, SlapdFixture.Password));
            Assert.NotEqual("The LDAP connection was successful.", LDAPAPI.ValidateLdap(_ldap.Server, 389, SlapdFixture.BaseDn, SlapdFixture.Admin, "wrong"));
            // Anonymous null credentials against a base DN that does not exist in the directory
            // must not be reported as success.
            Assert.NotEqual("The LDAP connection was successful.", LDAPAPI.ValidateLdap(_ldap.Server, 389, "dc=nowhere,dc=test", null, null));
        }

        [Fact]
        public void ValidateLdapTestsTheCredentialsAlsoWithABlankBaseDn()
        {
            // With an empty base DN the bind itself still decides the result: good credentials
            // pass and a wrong password fails.
            Assert.Equal("The LDAP connection was successful.", LDAPAPI.ValidateLdap(_ldap.Server, 389, "", SlapdFixture.Admin, SlapdFixture.Password));
            Assert.NotEqual("The LDAP connection was successful.", LDAPAPI.ValidateLdap(_ldap.Server, 389, "", SlapdFixture.Admin, "wrong"));
        }

        [Fact]
        public void ConnectsAndListsDistributionGroupsWithoutSecurityGroups()
        {
            var ldap = LDAPAPI.GetLdapConnection(_ldap.Server, SlapdFixture.BaseDn, SlapdFixture.Admin, SlapdFixture.Password);
            var groups = LDAPAPI.GetAllDistributionGroups(ldap, LDAPProperties.AllDistributionGroupsProperties);
            // The Admins group from the LDIF is left out of the listing, and sorting makes the
            // check independent of search order.
            Assert.Equal(new[] { "Sales", "Team" }, groups.Select(g => g.sAMAccountName).OrderBy(n => n));
            var sales = groups.Single(g => g.cn == "Sales");
            Assert.Equal("sales@zen.test", sales.mail);
            // created comes from whenCreated and modified from whenChanged, both expected as UTC
            // DateTimes.
            Assert.Equal(new DateTime(2024, 1, 2, 3, 4, 5, DateTimeKind.Utc), sales.created);
            Assert.Equal(new DateTime(2024, 2, 3, 4, 5, 6, DateTimeKind.Utc), sales.modified);
            // Team's whenChanged has no fractional ".0" part, so this also checks that both
            // generalized-time forms parse to the same instant.
            Assert.Equal(new DateTime(2024, 1, 2, 3, 4, 5, DateTimeKind.Utc), groups.Single(g => g.cn == "Team").modified);
        }

        [Fact]
        public void ExpandsADistributionListWithNestedGroupsIntoMemberAddresses()
        {
            var mails = LDAPAPI.GetDistributionListMemberEmails(_ldap.Server, SlapdFixture.BaseDn, "sales@zen.test", "Sales");
            // Team is a member of Sales and Sales of Team, so expansion must stop at the cycle;
            // the groups' own addresses are included, and the Team member without a mail attribute
            // contributes nothing.
            Assert.Equal(new[] { "alice@zen.test", "bob@zen.test", "sales@zen.test", "team@zen.test" }, mails.OrderBy(m => m));
        }

        [Fact]
        public void ListsTheUsersOfAGroupByItsName()
        {
            var ldap = LDAPAPI.GetLdapConnection(_ldap.Server, SlapdFixture.BaseDn, SlapdFixture.Admin, SlapdFixture.Password);
            var users = LDAPAPI.GetUsersByGroup(ldap, "Team", LDAPProperties.AllUsersProperties);
            // The user without a mail attribute is still listed here, because this looks members
            // up by group rather than by address.
            Assert.Equal(new[] { "bob", "carl" }, users.Select(u => u.sAMAccountName).OrderBy(n => n));
        }

        [Fact]
        public void ExpandsNothingForASecurityGroupOrAnUnknownName()
        {
            // The Admins group is not a distribution list, so even though two users are its
            // members, nothing comes back for it.
            Assert.Empty(LDAPAPI.GetDistributionListMemberEmails(_ldap.Server, SlapdFixture.BaseDn, "admins@zen.test", "Admins"));
            Assert.Empty(LDAPAPI.GetDistributionListMemberEmails(_ldap.Server, SlapdFixture.BaseDn, "x@zen.test", "Nobody"));
        }
    }
}
