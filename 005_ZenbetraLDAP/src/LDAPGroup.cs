/*
 * Marks an LDAPObject as a group result; it adds no fields of its own.
 */
namespace Zenbetra.LDAP
{
    public class LDAPGroup : LDAPObject
    {
    }
}
