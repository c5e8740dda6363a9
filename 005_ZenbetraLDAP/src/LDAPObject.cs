/*
 * Holds the attributes GetLdapObject copies from a search result. A field stays null, or at
 * DateTime's default, when its attribute was not requested or was empty.
 */
using System;
using System.Collections.Generic;

namespace Zenbetra.LDAP
{
    public class LDAPObject
    {
        public string cn;
        public string sAMAccountName;
        public string distinguishedName;
        public List<string> memberOf;
        public List<string> members;
        public string mail;
        public DateTime created;
        public DateTime modified;

        public string msExBaseDN;
        public string msExRecipientFilter;
    }
}
