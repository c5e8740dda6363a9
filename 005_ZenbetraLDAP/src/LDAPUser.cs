namespace Zenbetra.LDAP
{
    /// <summary>
    /// Kept as its own type so user results can be told apart from group results.
    /// </summary>
    public class LDAPUser : LDAPObject
    {
    }
}
