/*
 * Holds the strings shared by the LDAP layer: connection-path templates, the attribute names that
 * GetLdapObject switches on, LDAP filter templates, and the attribute lists passed as the
 * properties of searches.
 */
namespace Zenbetra.LDAP
{
    public static class LDAPProperties
    {
        public const string LDAP_CONNECTION = "LDAP://{0}:{1}/";
        /// <summary>
        /// {2} is a base DN placed after the port's slash, which scopes every search on that entry
        /// to that subtree.
        /// </summary>
        public const string LDAP_CONNECTION_WITH_DC = "LDAP://{0}:{1}/{2}";
        public const string LDAP_SECURE_CONNECTION = "";
        /// <summary>
        /// Kept as a string because it goes only into string.Format; secure connections take their
        /// port as an int instead.
        /// </summary>
        public const string LDAP_DEFAULT_PORT = "389";
        /// <summary>
        /// These values are both the names requested from the directory and the case labels in
        /// GetLdapObject, so each must match exactly, including case.
        /// </summary>
        public const string LDAP_PROPERTY_CN = "cn";
        public const string LDAP_PROPERTY_SAM_ACCOUNT_NAME = "sAMAccountName";
        public const string LDAP_PROPERT_DISTINGUISHED_NAME = "distinguishedName";
        public const string LDAP_PROPERTY_MEMBER = "member";
        public const string LDAP_PROPERTY_MEMBER_OF = "memberOf";
        public const string LDAP_PROPERTY_WHEN_CREATED = "whenCreated";
        public const string LDAP_PROPERTY_WHEN_CHANGED = "whenChanged";
        public const string LDAP_PROPERTY_MAIL = "mail";
        /// <summary>
        /// The two msExch attributes hold a dynamic distribution list's base DN and recipient
        /// filter; the filter is what GetUsersFromMsExchDistributionList searches with.
        /// </summary>
        public const string LDAP_PROPERTY_BASE_DN = "msExchDynamicDLBaseDN";
        public const string LDAP_PROPERTY_RECIPIENT_FILTER = "msExchDynamicDLFilter";
        public const string LDAP_GROUP_ALL_SEARCH = "(&(objectClass=group))";
        public const string LDAP_GROUP_NAME_SEARCH = "(&(objectClass=group)(|(sAMAccountName={0})(cn={0})))";
        public const string LDAP_GROUP_MAIL_SEARCH = "(&(objectClass=group)(mail={0}))";
        public const string LDAP_GROUP_EXTENDED_SEARCH = "(&(|(objectClass=group)(objectClass=msExchDynamicDistributionList)))";
        public const string LDAP_GROUP_EXTENDED_NAME_SEARCH = "(&(|(objectClass=group)(objectClass=msExchDynamicDistributionList))(|(sAMAccountName={0})(cn={0})))";
        public const string LDAP_GROUP_EXTENDED_MAIL_SEARCH = "(&(|(objectClass=group)(objectClass=msExchDynamicDistributionList))(mail={0}))";
        /// <summary>
        /// The bitwise-AND rule with the negation keeps groups whose groupType lacks the 0x80000000
        /// security flag; {0} in the two variants below is an escaped value.
        /// </summary>
        public const string LDAP_DISTRIBUTION_GROUP_ALL_SEARCH = "(&(objectClass=group)(!(groupType:1.2.840.113556.1.4.803:=2147483648)))";
        public const string LDAP_DISTRIBUTION_GROUP_SAM_SEARCH = "(&(objectClass=group)(!(groupType:1.2.840.113556.1.4.803:=2147483648))(sAMAccountName={0}))";
        public const string LDAP_DISTRIBUTION_GROUP_MAIL_SEARCH = "(&(objectClass=group)(!(groupType:1.2.840.113556.1.4.803:=2147483648))(mail={0}))";
        public const string LDAP_USER_ALL_SEARCH = "(&(objectCategory=person)(objectClass=user))";
        public const string LDAP_USER_SAM_SEARCH = "(&(objectCategory=person)(objectClass=user)(sAMAccountName={0}))";
        public const string LDAP_USER_MAIL_SEARCH = "(&(objectCategory=person)(objectClass=user)(mail={0}))";
        public const string LDAP_USER_GROUP_SEARCH = "(&(objectCategory=person)(objectClass=user)(memberOf=cn={0},ou=*,dc=*,dc=*))";
        public const string LDAP_USER_MEMBER_OF = "(&(objectCategory=Person)(memberOf={0}))";
        /// <summary>
        /// {0} is objectCategory, {1} is objectClass and {2} is an escaped parent DN. Filled with
        /// person and user, or with group and group, it matches the direct members of {2}.
        /// </summary>
        public const string LDAP_GROUP_OR_USER_MEMBER_OF = "(&(objectCategory={0})(objectClass={1})(memberOf={2}))";
        
        /// <summary>
        /// Only this list includes both msExch attributes, so groups fetched with it carry what
        /// GetAllMsExUsers needs to expand dynamic lists. These arrays are shared static instances
        /// passed straight into searches, so changing an element changes every later search that
        /// uses it.
        /// </summary>
        public static string[] AllGroupsProperties = new string[] { LDAP_PROPERTY_CN, LDAP_PROPERTY_SAM_ACCOUNT_NAME, LDAP_PROPERT_DISTINGUISHED_NAME, LDAP_PROPERTY_MEMBER_OF, LDAP_PROPERTY_WHEN_CREATED, LDAP_PROPERTY_WHEN_CHANGED, LDAP_PROPERTY_MAIL, LDAP_PROPERTY_BASE_DN, LDAP_PROPERTY_RECIPIENT_FILTER };
        public static string[] SearchGroupsProperties = new string[] { LDAP_PROPERTY_CN, LDAP_PROPERTY_SAM_ACCOUNT_NAME, LDAP_PROPERT_DISTINGUISHED_NAME, LDAP_PROPERTY_WHEN_CREATED, LDAP_PROPERTY_WHEN_CHANGED, LDAP_PROPERTY_MAIL };
        /// <summary>
        /// Used by GetDistributionListMemberEmails; its walk reads only distinguishedName and mail
        /// from each group.
        /// </summary>
        public static string[] AllDistributionGroupsProperties = new string[] { LDAP_PROPERTY_CN, LDAP_PROPERTY_SAM_ACCOUNT_NAME, LDAP_PROPERT_DISTINGUISHED_NAME, LDAP_PROPERTY_WHEN_CREATED, LDAP_PROPERTY_WHEN_CHANGED, LDAP_PROPERTY_MAIL };
        /// <summary>
        /// GetMembersOfGroup loads this list for users and groups alike. It lacks whenCreated, so
        /// created stays at its default on those objects.
        /// </summary>
        public static string[] AllUsersProperties = new string[] { LDAP_PROPERTY_CN, LDAP_PROPERTY_SAM_ACCOUNT_NAME, LDAP_PROPERT_DISTINGUISHED_NAME, LDAP_PROPERTY_MEMBER_OF, LDAP_PROPERTY_WHEN_CHANGED, LDAP_PROPERTY_MAIL };        
    }
}
