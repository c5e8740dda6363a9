/*
 * Queries Active Directory through System.DirectoryServices for groups and users, and copies the
 * requested attributes of each hit into LDAPGroup or LDAPUser objects. Each public finder builds
 * an LDAP filter, escaping caller-supplied values with EscapeLdapDistinguishNameFilter. It then
 * runs that filter with a property list on a paged DirectorySearcher, whose results stream through
 * SafeFindAll and are mapped by GetLdapObject, which fills only the fields named in that same
 * list. The GetLdapConnection family opens a DirectoryEntry and runs a probe search so that an
 * unreachable server or a rejected credential fails at connect time; ValidateLdap turns those
 * failures into a message. GetDistributionListMemberEmails walks a distribution group's nested
 * membership recursively, sharing a set of visited group DNs, to collect the addresses of the
 * users and subgroups below it.
 */
using System;
using System.Collections.Generic;
using System.DirectoryServices;
using System.DirectoryServices.Protocols;
using System.Globalization;
using System.Linq;
using System.Text;

namespace Zenbetra.LDAP
{
    public class LDAPAddress
    {
        public string EmailAddress { get; set; }
        public string Parent { get; set; }
        public bool IsParent { get; set; }
    }

    /// <summary>
    /// Stateless helper: every method is static and either takes the DirectoryEntry to search or
    /// creates its own, so nothing is cached between calls.
    /// </summary>
    public class LDAPAPI
    {
        /// <summary>
        /// Get all group object(s) with specified properties from Active Directory
        /// </summary>
        /// <param name="ldap">LDAP connection object</param>
        /// <param name="isDynamicGroupEnabled">Enable/Disable show all kind of group</param>
        /// <param name="properties">Specified property(ies) of the group object(s) that need to return</param>
        /// <returns>List of group object(s)</returns>
        public static IList<LDAPGroup> GetAllGroups(DirectoryEntry ldap, bool isDynamicGroupEnabled, string[] properties)
        {
            // With dynamic groups enabled, the OR also admits msExchDynamicDistributionList
            // objects; when fetched with their recipient filter loaded, these can be expanded into
            // users by GetAllMsExUsers.
            string groupFilter = isDynamicGroupEnabled ? "(&(|(objectClass=group)(objectClass=msExchDynamicDistributionList)))" : "(&(objectClass=group))";
            return GetGroups(ldap, groupFilter, properties);
        }

        /// <summary>
        /// Get group object(s) by name with specified properties from Active Directory
        /// </summary>
        /// <param name="ldap">LDAP connection object</param>
        /// <param name="groupName">name of group object to search</param>
        /// <param name="isDynamicGroupEnabled">Enable/Disable show all kind of group</param>
        /// <param name="properties">Specified property(ies) of the group object(s) that need to return</param>
        /// <returns>List of group object(s)</returns>
        public static IList<LDAPGroup> GetGroupsByName(DirectoryEntry ldap, string groupName, bool isDynamicGroupEnabled, string[] properties)
        {
            // The escaped name is matched against either sAMAccountName or cn. For example,
            // groupName "Sales (EU)" becomes (|(sAMAccountName=Sales \28EU\29)(cn=Sales
            // \28EU\29)), so the parentheses cannot break the filter.
            string groupFilter = isDynamicGroupEnabled ? string.Format("(&(|(objectClass=group)(objectClass=msExchDynamicDistributionList))(|(sAMAccountName={0})(cn={0})))", EscapeLdapDistinguishNameFilter(groupName)) : string.Format("(&(objectClass=group)(|(sAMAccountName={0})(cn={0})))", EscapeLdapDistinguishNameFilter(groupName));
            return GetGroups(ldap, groupFilter, properties);
        }

        /// <summary>
        /// Get group object(s) by email with specified properties from Active Directory
        /// </summary>
        /// <param name="ldap">LDAP connection object</param>
        /// <param name="groupEmail">email of group object to search</param>
        /// <param name="isDynamicGroupEnabled">Enable/Disable show all kind of group</param>
        /// <param name="properties">Specified property(ies) of the group object(s) that need to return</param>
        /// <returns>List of group object(s)</returns>
        public static IList<LDAPGroup> GetGroupsByEmail(DirectoryEntry ldap, string groupEmail, bool isDynamicGroupEnabled, string[] properties)
        {
            // Same shape as the name search, but it matches the mail attribute only.
            string groupFilter = isDynamicGroupEnabled ? string.Format("(&(|(objectClass=group)(objectClass=msExchDynamicDistributionList))(mail={0}))", EscapeLdapDistinguishNameFilter(groupEmail)) : string.Format("(&(objectClass=group)(mail={0}))", EscapeLdapDistinguishNameFilter(groupEmail));
            return GetGroups(ldap, groupFilter, properties);
        }

        /// <summary>
        /// Get distribution group(s) with specified properties from Active Directory
        /// </summary>
        /// <param name="ldap">LDAP connection object</param>
        /// <param name="properties">Specified property(ies) of the group object(s) that need to return</param>
        /// <returns>List of group object(s) and distribution group</returns>
        public static IList<LDAPGroup> GetAllDistributionGroups(DirectoryEntry ldap, string[] properties)
        {
            // The OID is Active Directory's bitwise-AND matching rule, so the negated clause keeps
            // only groups whose groupType lacks the 0x80000000 bit, the flag Active Directory sets
            // on security groups.
            string groupFilter = "(&(objectClass=group)(!(groupType:1.2.840.113556.1.4.803:=2147483648)))";
            return GetGroups(ldap, groupFilter, properties);
        }

        /// <summary>
        /// Get distribution group object(s) by name with specified properties from Active Directory
        /// </summary>
        /// <param name="ldap">LDAP connection object</param>
        /// <param name="groupName">name of group object to search</param>
        /// <param name="properties">Specified property(ies) of the group object(s) that need to return</param>
        /// <returns>List of group object(s) and distribution group</returns>
        public static IList<LDAPGroup> GetDistributionGroupsByName(DirectoryEntry ldap, string groupName, string[] properties)
        {
            // Unlike GetGroupsByName, this matches sAMAccountName only, not cn.
            // GetDistributionListMemberEmails passes its groupName here, so that name must be the
            // account name.
            string groupFilter = string.Format("(&(objectClass=group)(!(groupType:1.2.840.113556.1.4.803:=2147483648))(sAMAccountName={0}))", EscapeLdapDistinguishNameFilter(groupName));
            return GetGroups(ldap, groupFilter, properties);
        }

        /// <summary>
        /// Get distribution group object(s) by email with specified properties from Active Directory
        /// </summary>
        /// <param name="ldap">LDAP connection object</param>
        /// <param name="email">email of group object to search</param>
        /// <param name="properties">Specified property(ies) of the group object(s) that need to return</param>
        /// <returns>List of group object(s) and distribution group</returns>
        public static IList<LDAPGroup> GetDistributionGroupsByEmail(DirectoryEntry ldap, string email, string[] properties)
        {
            string groupFilter = string.Format("(&(objectClass=group)(!(groupType:1.2.840.113556.1.4.803:=2147483648))(mail={0}))", EscapeLdapDistinguishNameFilter(email));
            return GetGroups(ldap, groupFilter, properties);
        }

        /// <summary>
        /// Generic method to get group object(s) from Active Directory
        /// </summary>
        /// <param name="ldap">LDAP connection object</param>
        /// <param name="filter">Filter of the group object</param>
        /// <param name="properties">Specified property(ies) of the group object(s) that need to return</param>
        /// <returns>List of group object</returns>
        private static IList<LDAPGroup> GetGroups(DirectoryEntry ldap, string filter, string[] properties)
        {
            var list = new List<LDAPGroup>();
            using (var searcher = new DirectorySearcher(ldap))
            {
                searcher.Filter = filter;
                // The same array drives both what the server returns and what GetLdapObject
                // copies, so a name missing here leaves the matching field unset.
                searcher.PropertiesToLoad.AddRange(properties);
                // A non-zero PageSize makes the searcher fetch results in pages, so the total is
                // not capped by the server's per-request size limit.
                searcher.PageSize = 500;
                foreach (var result in SafeFindAll(searcher))
                {
                    // A mapping failure, such as an unreadable whenCreated value, propagates and
                    // abandons the whole search. The user searches below instead skip the bad
                    // entry and continue.
                    try
                    {
                        var ldapObj = GetLdapGroup(result, properties);
                        if (ldapObj != null)
                        {
                            list.Add(ldapObj);
                        }
                    }
                    catch
                    {
                        throw;
                    }
                }
            }
            return list;
        }

        /// <summary>
        /// Get all user object(s) with specified properties from Active Directory
        /// </summary>
        /// <param name="ldap">LDAP connection object</param>
        /// <param name="properties">Specified property(ies) of the user object(s) that need to return</param>
        /// <returns>List of user object(s)</returns>
        public static Dictionary<string, LDAPUser> GetAllUsers(DirectoryEntry ldap, string[] properties)
        {
            // Keyed by sAMAccountName: the first result with a given name wins, and later
            // duplicates are dropped.
            var list = new Dictionary<string, LDAPUser>();
            using (var searcher = new DirectorySearcher(ldap))
            {
                searcher.Filter = "(&(objectCategory=person)(objectClass=user))";
                searcher.PropertiesToLoad.AddRange(properties);
                searcher.PageSize = 500;
                foreach (var result in SafeFindAll(searcher))
                {
                    // properties must include sAMAccountName. Without it the key is null,
                    // ContainsKey throws ArgumentNullException, and the empty catch drops every
                    // user. Entries whose mapping fails are skipped the same way.
                    try
                    {
                        var user = GetLdapUser(result, properties);
                        if (user != null && !list.ContainsKey(user.sAMAccountName))
                        {
                            list.Add(user.sAMAccountName, user);
                        }
                    }
                    catch
                    {
                        // ignore;
                    }
                }
            }
            return list;
        }

        /// <summary>
        /// Get all user object(s) for user that are member of groups from Global Catalog
        /// </summary>
        /// <param name="server">Server name</param>
        /// <param name="group">List of group to search</param>
        /// <param name="properties">Specified property(ies) of the user object(s) that need to return</param>
        /// <returns>List of user group object(s)</returns>
        public static IList<LDAPUser> GetAllMultiDomainUsers(string server, IList<LDAPGroup> group, string[] properties)
        {
            // One dictionary spans all groups, so a user in several groups appears once, with the
            // attributes returned by the first group's search.
            var list = new Dictionary<string, LDAPUser>();
            var ldap = new DirectoryEntry(String.Format("GC://{0}", server));
            foreach (var g in group)
            {
                using (var searcher = new DirectorySearcher(ldap))
                {
                    // memberOf needs the group's full DN and matches direct membership only, so
                    // users reached through a nested group are not returned here.
                    searcher.Filter = string.Format("(&(objectCategory=Person)(memberOf={0}))", EscapeLdapDistinguishNameFilter(g.distinguishedName));
                    searcher.PropertiesToLoad.AddRange(properties);
                    searcher.PageSize = 500;
                    foreach (var result in SafeFindAll(searcher))
                    {
                        try
                        {
                            var user = GetLdapUser(result, properties);
                            if (user != null && !list.ContainsKey(user.sAMAccountName))
                            {
                                list.Add(user.sAMAccountName, user);
                            }
                        }
                        catch
                        {
                            // ignore;
                        }
                    }
                }
            }
            return list.Values.ToList();
        }

        /// <summary>
        /// Get user object by sAMAccountName with specified properties from Active Directory
        /// </summary>
        /// <param name="ldap">LDAP connection object</param>
        /// <param name="sam">sAMAccountNameof the user object to search</param>
        /// <param name="properties">Specified property(ies) of the user object(s) that need to return</param>
        /// <returns>User object that has matching sAMAccountName</returns>
        public static LDAPUser GetUserBySAM(DirectoryEntry ldap, string sam, string[] properties)
        {
            LDAPUser user = null;
            using (var searcher = new DirectorySearcher(ldap))
            {
                searcher.Filter = string.Format("(&(objectCategory=person)(objectClass=user)(sAMAccountName={0}))", EscapeLdapDistinguishNameFilter(sam));
                searcher.PropertiesToLoad.AddRange(properties);
                searcher.PageSize = 500;
                var results = SafeFindAll(searcher);
                // The user is returned only when exactly one entry matches; both no match and
                // several matches leave user null.
                if (results.Count() == 1)
                {
                    var result = results.First();
                    try
                    {
                        user = GetLdapUser(result, properties);
                    }
                    catch
                    {
                        throw;
                    }
                }
            }
            return user;
        }

        /// <summary>
        /// Get user object(s) with specified group name
        /// </summary>
        /// <param name="ldap">LDAP connection object</param>
        /// <param name="groupName">group name to search</param>
        /// <param name="properties">Specified property(ies) of the user object(s) that need to return</param>
        /// <returns>List of user object(s)</returns>
        public static IList<LDAPUser> GetUsersByGroup(DirectoryEntry ldap, string groupName, string[] properties)
        {
            var list = new List<LDAPUser>();
            using (var searcher = new DirectorySearcher(ldap))
            {
                // The group's DN is looked up by cn first, because memberOf holds whole DNs and
                // does not take wildcards.
                var groups = GetGroups(ldap, string.Format("(&(objectClass=group)(cn={0}))", EscapeLdapDistinguishNameFilter(groupName)), new[] { LDAPProperties.LDAP_PROPERT_DISTINGUISHED_NAME });
                // An unknown cn returns the empty list without running the user search.
                if (groups.Count == 0)
                {
                    return list;
                }
                // Several groups can share a cn in different containers, so all their DNs are
                // ORed. For example, two "Sales" groups give
                // (|(memberOf=CN=Sales,OU=A,…)(memberOf=CN=Sales,OU=B,…)).
                searcher.Filter = string.Format("(&(objectCategory=person)(objectClass=user)(|{0}))", string.Concat(groups.Select(g => string.Format("(memberOf={0})", EscapeLdapDistinguishNameFilter(g.distinguishedName)))));
                searcher.PropertiesToLoad.AddRange(properties);
                searcher.PageSize = 500;
                foreach (var result in SafeFindAll(searcher))
                {
                    try
                    {
                        var ldapObj = GetLdapUser(result, properties);
                        if (ldapObj != null)
                        {
                            list.Add(ldapObj);
                        }
                    }
                    catch
                    {
                        // ignore;
                    }
                }
            }
            return list;
        }

        /// <summary>
        /// Get user object(s) matching the recipient filter of a dynamic distribution list group
        /// </summary>
        /// <param name="ldap">LDAP connection object</param>
        /// <param name="distinguishName">Distinguished name of the distribution list group, added to each user's memberOf</param>
        /// <param name="filter">Recipient filter of the distribution list group</param>
        /// <param name="properties">Specified property(ies) of the user object(s) that need to return</param>
        /// <returns>List of user object(s) of the distribution list group</returns>
        public static IList<LDAPUser> GetUsersFromMsExchDistributionList(DirectoryEntry ldap, string distinguishName, string filter, string[] properties)
        {
            var list = new List<LDAPUser>();
            using (var searcher = new DirectorySearcher(ldap))
            {
                // filter is used as given, not escaped, because it is a complete LDAP filter,
                // normally the list's msExchDynamicDLFilter.
                searcher.Filter = filter;
                searcher.PropertiesToLoad.AddRange(properties);
                searcher.PageSize = 500;
                foreach (var result in SafeFindAll(searcher))
                {
                    try
                    {
                        var ldapObj = GetLdapUser(result, properties);
                        if (ldapObj != null)
                        {
                            // memberOf is null when it was not among the requested properties. The
                            // list's DN is appended so that code reading memberOf sees this
                            // dynamic list among the user's groups.
                            if (ldapObj.memberOf == null)
                            {
                                ldapObj.memberOf = new List<string>();
                            }
                            ldapObj.memberOf.Add(distinguishName);
                            list.Add(ldapObj);
                        }
                    }
                    catch
                    {
                        // ignore;
                    }
                }
            }
            return list;
        }

        /// <summary>
        /// Get user(s) object of each distribution list group by its recipient filter
        /// </summary>
        /// <param name="ldap">LDAP connection object</param>
        /// <param name="msExGroups">List of group object</param>
        /// <param name="properties">Specified property(ies) of the user object(s) that need to return</param>
        /// <returns>List of user object(s) of the distribution list groups</returns>
        public static IList<LDAPUser> GetAllMsExUsers(DirectoryEntry ldap, IList<LDAPGroup> msExGroups, string[] properties)
        {
            // Results are concatenated without de-duplication. A user matched by two lists appears
            // twice, as separate objects, each carrying its own list's DN in memberOf.
            var list = new List<LDAPUser>();
            foreach (var msExObj in msExGroups)
            {
                // Each group must have msExRecipientFilter loaded, for example by having been
                // fetched with AllGroupsProperties, because that value becomes the search filter.
                var users = GetUsersFromMsExchDistributionList(ldap, msExObj.distinguishedName, msExObj.msExRecipientFilter, properties);
                list.AddRange(users);
            }
            return list;
        }

        /// <summary>
        /// Binds on the default port 389 to the server root, using the identity of the running
        /// process.
        /// </summary>
        public static DirectoryEntry GetLdapConnection(string server)
        {
            return GetLdapConnection(server, null, null, null);
        }

        /// <summary>
        /// Explicit credentials, server root, port 389.
        /// </summary>
        public static DirectoryEntry GetLdapConnection(string server, string username, string password)
        {
            return GetLdapConnection(server, null, username, password);
        }

        /// <summary>
        /// Current process identity, scoped to baseDn, port 389.
        /// </summary>
        public static DirectoryEntry GetLdapConnection(string server, string baseDn)
        {
            return GetLdapConnection(server, baseDn, null, null);
        }

        public static DirectoryEntry GetLdapConnection(string server, string baseDn, string username, string password)
        {
            DirectoryEntry ldap = null;
            try
            {
                var ldapString = string.IsNullOrEmpty(baseDn) ? string.Format(LDAPProperties.LDAP_CONNECTION, server, LDAPProperties.LDAP_DEFAULT_PORT) : string.Format(LDAPProperties.LDAP_CONNECTION_WITH_DC, server, LDAPProperties.LDAP_DEFAULT_PORT, baseDn);
                // An empty username selects the DirectoryEntry constructor without credentials, so
                // the process's own identity is used and password is ignored.
                var ldapConn = string.IsNullOrEmpty(username) ? new DirectoryEntry(ldapString) : new DirectoryEntry(ldapString, username, password);
                ldap = ldapConn;
                var searcher = new DirectorySearcher(ldap)
                {
                    Filter = "(objectClass=*)"
                };
                // The probe search forces the entry to contact the server, so an unreachable host
                // or a rejected credential throws here rather than at the caller's first real
                // query.
                searcher.FindAll();
            }
            catch
            {
                throw;
            }
            // The entry is returned undisposed, and the caller owns it.
            return ldap;
        }

        public static DirectoryEntry GetSecureLdapConnection(string server, int port, string username, string password)
        {
            return GetSecureLdapConnection(server, port, null, username, password);
        }

        public static DirectoryEntry GetSecureLdapConnection(string server, int port, string baseDn, string username, string password)
        {
            DirectoryEntry ldap = null;
            try
            {
                // Unlike GetLdapConnection, the port comes from the caller (636 is the usual LDAPS
                // port), and the bind always passes credentials with SecureSocketsLayer set.
                ldap = new DirectoryEntry(string.IsNullOrEmpty(baseDn) ? string.Format(LDAPProperties.LDAP_CONNECTION, server, port.ToString()) : string.Format(LDAPProperties.LDAP_CONNECTION_WITH_DC, server, port.ToString(), baseDn), username, password, AuthenticationTypes.SecureSocketsLayer);
                var searcher = new DirectorySearcher(ldap)
                {
                    Filter = "(objectClass=*)"
                };
                // Same probe as GetLdapConnection: it makes a TLS or bind failure surface here.
                searcher.FindAll();
            }
            catch
            {
                throw;
            }
            return ldap;
        }

        /// <summary>
        /// Never throws: every failure is turned into the returned message, so callers test the
        /// text rather than catch.
        /// </summary>
        public static string ValidateLdap(string server, int port, string baseDn, string username, string password, bool ssl = false)
        {
            var message = string.Empty;
            try
            {
                // A blank baseDn connects to the server root.
                baseDn = string.IsNullOrWhiteSpace(baseDn) ? null : baseDn;
                // port is used only on the SSL path; a plain connection always goes to 389
                // whatever port says.
                if (!ssl)
                {
                    GetLdapConnection(server, baseDn, username, password);
                }
                else
                {
                    GetSecureLdapConnection(server, port, baseDn, username, password);
                }

                message = "The LDAP connection was successful.";
            }
            catch (LdapException ex)
            {
                // Codes with no case of their own fall to the default branch, which puts the raw
                // number into the message.
                switch (ex.ErrorCode)
                {
                    case 49:
                        message = "The supplied credential is invalid.";
                        break;
                    case 81:
                        message = "Cannot contact the LDAP server.";
                        break;
                    case 52:
                        message = "The server is unavailable.";
                        break;
                    case 34:
                        message = "The distinguished name has an invalid syntax.";
                        break;
                    default:
                        message = string.Format("An error {0} has occured when trying to connect.", ex.ErrorCode);
                        break;
                }
            }
            catch (DirectoryServicesCOMException directoryEx)
            {
                // COM-level failures from DirectoryEntry carry their own message, which is passed
                // through unchanged.
                message = directoryEx.Message;
            }
            catch
            {
                message = "An error has occured when trying to connect.";
            }

            return message;
        }

        public static DirectoryEntry GetLdapConnectionByPath(string path)
        {
            DirectoryEntry ldap = null;
            try
            {
                ldap = new DirectoryEntry(path);
                var searcher = new DirectorySearcher(ldap)
                {
                    Filter = "(objectClass=*)"
                };
                searcher.FindAll();
            }
            catch
            {
                throw;
            }

            return ldap;
        }

        private static string GetCurrentDomainPath()
        {
            var de = new DirectoryEntry("LDAP://RootDSE");
            return "LDAP://" + de.Properties["defaultNamingContext"][0].ToString();
        }

        /// <summary>
        /// searchUser true returns the direct user members of parentDN; false returns its direct
        /// group members. GetMembersOfGroup is called once in each mode per group visited.
        /// </summary>
        public static List<LDAPObject> GetMembersOfGroup(DirectoryEntry ldap, bool searchUser, string parentDN)
        {
            var userCategory = "";
            var userClass = "";
            if (searchUser)
            {
                userCategory = "person";
                userClass = "user";
            }
            else
            {
                userCategory = userClass = "group";
            }

            // The user attribute list is loaded even for groups; it carries distinguishedName and
            // mail, which are all the nested walk reads.
            var properties = LDAPProperties.AllUsersProperties;

            var groupUserList = new List<LDAPObject>();
            // Matching memberOf against the escaped parent DN finds only direct members, which is
            // why the walk recurses for nested groups.
            var distributionListFilter = string.Format("(&(objectCategory={0})(objectClass={1})(memberOf={2}))", userCategory, userClass, EscapeLdapDistinguishNameFilter(parentDN));
            using (var searcher = new DirectorySearcher(ldap))
            {
                searcher.Filter = distributionListFilter;
                searcher.PropertiesToLoad.AddRange(properties);
                searcher.PageSize = 500;
                foreach (var result in SafeFindAll(searcher))
                {
                    try
                    {
                        LDAPObject ldapObj;
                        if (searchUser)
                        {
                            ldapObj = GetLdapUser(result, properties);
                        }
                        else
                        {
                            ldapObj = GetLdapGroup(result, properties);
                        }
                        if (ldapObj != null)
                        {
                            groupUserList.Add(ldapObj);
                        }
                    }
                    catch
                    {
                        // A mapping failure ends the whole member search, and with it any
                        // GetDistributionListMemberEmails walk in progress.
                        throw;
                    }
                }
            }
            return groupUserList;
        }

        public static List<string> GetDistributionListMemberEmails(string groupAddress, string groupName)
        {
            // Serverless: the domain is found through RootDSE, so this works only where the
            // process can locate a controller for its own domain.
            return GetDistributionListMemberEmails(GetLdapConnectionByPath(GetCurrentDomainPath()), groupAddress, groupName);
        }

        public static List<string> GetDistributionListMemberEmails(string server, string groupAddress, string groupName)
        {
            return GetDistributionListMemberEmails(server, null, null, null, groupAddress, groupName);
        }

        public static List<string> GetDistributionListMemberEmails(string server, string baseDn, string groupAddress, string groupName)
        {
            return GetDistributionListMemberEmails(server, baseDn, null, null, groupAddress, groupName);
        }

        public static List<string> GetDistributionListMemberEmails(string server, string username, string password, string groupAddress, string groupName)
        {
            return GetDistributionListMemberEmails(server, null, username, password, groupAddress, groupName);
        }

        /// <summary>
        /// Every server-based overload ends here, connecting on port 389 without SSL.
        /// </summary>
        public static List<string> GetDistributionListMemberEmails(string server, string baseDN, string username, string password, string groupAddress, string groupName)
        {
            return GetDistributionListMemberEmails(GetLdapConnection(server, baseDN, username, password), groupAddress, groupName);
        }

        public static List<string> GetDistributionListMemberEmails(DirectoryEntry connection, string groupAddress, string groupName)
        {
        // A HashSet, so an address reached through several paths is kept once. The default
        // comparer is ordinal, so addresses that differ only in case are both kept.
        HashSet<string> ret = new HashSet<string>();
        // get all group matching our requirements
        IList<Zenbetra.LDAP.LDAPGroup> ldapGroups = Zenbetra.LDAP.LDAPAPI.GetDistributionGroupsByName(connection,groupName, LDAPProperties.AllDistributionGroupsProperties);
        // store all distribution list who has been looked at
        HashSet<string> checkedGroups = new HashSet<string>();

          // Each top-level group that shares the name is expanded. A group seen earlier is
          // skipped, because the visited set persists across all of them.
          foreach (var ldapGroup in ldapGroups) {
            Console.WriteLine("Distribution Group : " + ldapGroup.distinguishedName);
            if (!checkedGroups.Contains(ldapGroup.distinguishedName)) {
              if (!string.IsNullOrWhiteSpace(ldapGroup.mail)) {
                ret.Add(ldapGroup.mail);
              }
              // The group is marked before recursing, so a cycle leading back to it stops instead
              // of recursing forever.
              checkedGroups.Add(ldapGroup.distinguishedName);
              ret.UnionWith(UnpackageSubGroup(ldapGroup, connection, ref checkedGroups));
            }
          }

          // The order of the returned addresses is unspecified.
          return ret.ToList();
        }

        /// <summary>
        /// Returns the mail of every direct user member, then of every unvisited subgroup along
        /// with that subgroup's own expansion. checkedGroups is shared across the whole walk, so a
        /// subgroup reachable from two parents is expanded once. Subgroups are searched by
        /// objectCategory=group without the groupType test, so nested security groups are walked
        /// too.
        /// </summary>
        private static HashSet<string> UnpackageSubGroup(LDAP.LDAPObject group, DirectoryEntry connection, ref HashSet<string> checkedGroups) {
            HashSet<string> ret = new HashSet<string>();
            var users = LDAPAPI.GetMembersOfGroup(connection, true, group.distinguishedName);
            foreach (var user in users) {
                Console.WriteLine("user: " + user.distinguishedName);
                // Users without mail are skipped. Their own group memberships are not followed
                // here; only the group search below recurses.
                if (!ret.Contains(user.mail) && !(string.IsNullOrWhiteSpace(user.mail))) {
                    ret.Add(user.mail);
                }
            }
            var groups = LDAPAPI.GetMembersOfGroup(connection, false, group.distinguishedName);
            foreach (var subGroup in groups) {
                Console.WriteLine("subggroup: " + subGroup.distinguishedName);
                if (!checkedGroups.Contains(subGroup.distinguishedName)) {
                    if (!string.IsNullOrWhiteSpace(subGroup.mail)) {
                        ret.Add(subGroup.mail);
                    }
                    checkedGroups.Add(subGroup.distinguishedName);
                    ret.UnionWith(UnpackageSubGroup(subGroup, connection, ref checkedGroups));
                }
            }
            return ret;
        }

        private static LDAPGroup GetLdapGroup(SearchResult result, string[] properties)
        {
            // The object passed in is filled and returned as the same instance, so the cast back
            // to LDAPGroup always succeeds.
            LDAPObject obj = new LDAPGroup();
            obj = GetLdapObject(result, properties, obj);
            return obj as LDAPGroup;
        }

        private static LDAPUser GetLdapUser(SearchResult result, string[] properties)
        {
            // As in GetLdapGroup, the same LDAPUser instance comes back, so the cast cannot yield
            // null.
            LDAPObject obj = new LDAPUser();
            obj = GetLdapObject(result, properties, obj);
            return obj as LDAPUser;
        }

        private static LDAPObject GetLdapObject(SearchResult result, string[] properties, LDAPObject obj)
        {
            try
            {
                // Only names listed in properties are read, and the switch compares
                // case-sensitively. "mail" is mapped, but "Mail" would be loaded by the searcher
                // and then ignored; names with no case are skipped.
                foreach (var property in properties)
                {
                    switch (property)
                    {
                        // Single-valued attributes take the first value. An absent or empty
                        // attribute leaves the field at its prior value, which is null for new
                        // objects.
                        case LDAPProperties.LDAP_PROPERTY_CN:
                            if (result.Properties[LDAPProperties.LDAP_PROPERTY_CN] != null && result.Properties[LDAPProperties.LDAP_PROPERTY_CN].Count > 0)
                            {
                                obj.cn = result.Properties[LDAPProperties.LDAP_PROPERTY_CN][0].ToString();
                            }
                            break;
                        case LDAPProperties.LDAP_PROPERTY_SAM_ACCOUNT_NAME:
                            if (result.Properties[LDAPProperties.LDAP_PROPERTY_SAM_ACCOUNT_NAME] != null && result.Properties[LDAPProperties.LDAP_PROPERTY_SAM_ACCOUNT_NAME].Count > 0)
                            {
                                obj.sAMAccountName = result.Properties[LDAPProperties.LDAP_PROPERTY_SAM_ACCOUNT_NAME][0].ToString();
                            }
                            break;
                        case LDAPProperties.LDAP_PROPERT_DISTINGUISHED_NAME:
                            if (result.Properties[LDAPProperties.LDAP_PROPERT_DISTINGUISHED_NAME] != null && result.Properties[LDAPProperties.LDAP_PROPERT_DISTINGUISHED_NAME].Count > 0)
                            {
                                obj.distinguishedName = result.Properties[LDAPProperties.LDAP_PROPERT_DISTINGUISHED_NAME][0].ToString();
                            }
                            break;
                        // member and memberOf are multi-valued, so every value is copied as a
                        // string DN into a fresh list, replacing any earlier list.
                        case LDAPProperties.LDAP_PROPERTY_MEMBER:
                            if (result.Properties[LDAPProperties.LDAP_PROPERTY_MEMBER] != null)
                            {
                                var list = new List<string>();
                                foreach (var member in result.Properties[LDAPProperties.LDAP_PROPERTY_MEMBER])
                                {
                                    list.Add(member.ToString());
                                }
                                obj.members = list;
                            }
                            break;
                        case LDAPProperties.LDAP_PROPERTY_MEMBER_OF:
                            if (result.Properties[LDAPProperties.LDAP_PROPERTY_MEMBER_OF] != null)
                            {
                                var list = new List<string>();
                                foreach (var memberOf in result.Properties[LDAPProperties.LDAP_PROPERTY_MEMBER_OF])
                                {
                                    list.Add(memberOf.ToString());
                                }
                                obj.memberOf = list;
                            }
                            break;
                        case LDAPProperties.LDAP_PROPERTY_WHEN_CREATED:
                            if (result.Properties[LDAPProperties.LDAP_PROPERTY_WHEN_CREATED] != null && result.Properties[LDAPProperties.LDAP_PROPERTY_WHEN_CREATED].Count > 0)
                            {
                                // ParseLdapTime throws on a value it cannot read; that exception
                                // propagates to the caller's catch.
                                obj.created = ParseLdapTime(result.Properties[LDAPProperties.LDAP_PROPERTY_WHEN_CREATED][0]);
                            }
                            break;
                        case LDAPProperties.LDAP_PROPERTY_WHEN_CHANGED:
                            if (result.Properties[LDAPProperties.LDAP_PROPERTY_WHEN_CHANGED] != null && result.Properties[LDAPProperties.LDAP_PROPERTY_WHEN_CHANGED].Count > 0)
                            {
                                obj.modified = ParseLdapTime(result.Properties[LDAPProperties.LDAP_PROPERTY_WHEN_CHANGED][0]);
                            }
                            break;
                        case LDAPProperties.LDAP_PROPERTY_MAIL:
                            if (result.Properties[LDAPProperties.LDAP_PROPERTY_MAIL] != null && result.Properties[LDAPProperties.LDAP_PROPERTY_MAIL].Count > 0)
                            {
                                obj.mail = result.Properties[LDAPProperties.LDAP_PROPERTY_MAIL][0].ToString();
                            }
                            break;
                        case LDAPProperties.LDAP_PROPERTY_BASE_DN:
                            if (result.Properties[LDAPProperties.LDAP_PROPERTY_BASE_DN] != null && result.Properties[LDAPProperties.LDAP_PROPERTY_BASE_DN].Count > 0)
                            {
                                obj.msExBaseDN = result.Properties[LDAPProperties.LDAP_PROPERTY_BASE_DN][0].ToString();
                            }
                            break;
                        case LDAPProperties.LDAP_PROPERTY_RECIPIENT_FILTER:
                            if (result.Properties[LDAPProperties.LDAP_PROPERTY_RECIPIENT_FILTER] != null && result.Properties[LDAPProperties.LDAP_PROPERTY_RECIPIENT_FILTER].Count > 0)
                            {
                                obj.msExRecipientFilter = result.Properties[LDAPProperties.LDAP_PROPERTY_RECIPIENT_FILTER][0].ToString();
                            }
                            break;
                    }
                }
            }
            catch
            {
                throw;
            }
            return obj;
        }

        /// <summary>
        /// Windows hands whenCreated/whenChanged back as DateTime; other clients (Mono) hand back
        /// the GeneralizedTime string, such as "20240102030405.0Z", which DateTime.Parse rejects.
        /// </summary>
        private static DateTime ParseLdapTime(object value)
        {
            // On Windows, the value already arrives as a DateTime and is returned unchanged.
            if (value is DateTime)
            {
                return (DateTime)value;
            }
            // The first pattern takes a dot followed by up to seven optional fraction digits; the
            // second takes no dot at all. K reads the trailing zone designator, such as Z, and
            // AdjustToUniversal returns the result in UTC.
            return DateTime.ParseExact(value.ToString(), new[] { "yyyyMMddHHmmss.FFFFFFFK", "yyyyMMddHHmmssK" }, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal);
        }

        /// <summary>
        /// Lazy: nothing runs until the sequence is enumerated, and each new enumeration calls
        /// FindAll again.
        /// </summary>
        private static IEnumerable<SearchResult> SafeFindAll(DirectorySearcher searcher)
        {
            // The collection is disposed when the loop finishes or when the caller stops early and
            // the iterator is disposed, which releases the underlying search.
            using (SearchResultCollection results = searcher.FindAll())
            {
                foreach (SearchResult result in results)
                {
                    yield return result;
                }
            }
        }

        private static string EscapeLdapDistinguishNameFilter(string searchFilter)
        {
            // A null or empty input is returned as is, so the filter receives an empty value.
            if (string.IsNullOrEmpty(searchFilter))
            {
                return searchFilter;
            }
            var stringBuilder = new StringBuilder();
            // Each of the five listed characters becomes a backslash followed by its two-digit hex
            // code; every other character is copied unchanged. For example, a DN "CN=A\,B" becomes
            // "CN=A\5c,B", and "Sales (EU)" becomes "Sales \28EU\29".
            for (int i = 0; i < searchFilter.Length; i++)
            {
                char c = searchFilter[i];
                switch (c)
                {
                    case '\\':
                        stringBuilder.Append("\\5c");
                        break;
                    case '(':
                        stringBuilder.Append("\\28");
                        break;
                    case ')':
                        stringBuilder.Append("\\29");
                        break;
                    case '/':
                        stringBuilder.Append("\\2f");
                        break;
                    case '\0':
                        stringBuilder.Append("\\00");
                        break;
                    default:
                        stringBuilder.Append(c);
                        break;
                }
            }
            return stringBuilder.ToString();
        }
    }
}
