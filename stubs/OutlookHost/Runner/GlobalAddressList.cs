// Stands in for Exchange filling Outlook's global address list from the directory: the mail users and the
// distribution lists of an LDIF file (such as the one the stand-in directory, stubs/ldap, is loaded with),
// each group with a mail address as a distribution list (DisplayType 1) holding the entries that name it
// in their memberOf.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Redemption;

namespace OutlookHost.Runner
{
    static class GlobalAddressList
    {
        /// <summary>Adds the LDIF file's entries that have a mail address to the address list, as Exchange users and lists.</summary>
        public static void Load(RDOAddressList gal, string ldifPath)
        {
            var entries = Entries(File.ReadAllText(ldifPath)).Where(e => e.ContainsKey("mail") && e.ContainsKey("dn")).ToList();
            var byDn = new Dictionary<string, RDOAddressEntry>(StringComparer.OrdinalIgnoreCase);
            foreach (var entry in entries)
            {
                var isList = entry.TryGetValue("objectclass", out var classes) && classes.Contains("group", StringComparer.OrdinalIgnoreCase);
                var name = entry.TryGetValue("cn", out var cn) ? cn[0] : entry["mail"][0];
                var address = new RDOAddressEntry(name, entry["mail"][0], "EX", isList ? 1 : 0);
                byDn[entry["dn"][0]] = address;
                gal.AddressEntries.Add(address);
            }
            foreach (var entry in entries.Where(e => e.ContainsKey("memberof")))
            {
                foreach (var dn in entry["memberof"])
                {
                    if (byDn.TryGetValue(dn, out var list) && list.DisplayType == 1)
                    {
                        list.Members.Add(byDn[entry["dn"][0]]);
                    }
                }
            }
        }

        /// <summary>The LDIF's entries: the values of each attribute (and "dn") by its name in lower case.</summary>
        private static IEnumerable<Dictionary<string, List<string>>> Entries(string ldif)
        {
            // A line that starts with a space continues the one before; a blank line ends an entry.
            var unfolded = ldif.Replace("\r\n", "\n").Replace("\n ", "");
            foreach (var block in unfolded.Split(new[] { "\n\n" }, StringSplitOptions.RemoveEmptyEntries))
            {
                var entry = new Dictionary<string, List<string>>();
                foreach (var line in block.Split('\n').Where(l => l.Contains(":") && !l.StartsWith("#")))
                {
                    var colon = line.IndexOf(':');
                    var value = line.Substring(colon + 1);
                    // "name:: value" holds the value in base64.
                    value = value.StartsWith(":") ? Encoding.UTF8.GetString(Convert.FromBase64String(value.Substring(1).Trim())) : value.Trim();
                    var name = line.Substring(0, colon).ToLowerInvariant();
                    if (!entry.TryGetValue(name, out var values))
                    {
                        entry[name] = values = new List<string>();
                    }
                    values.Add(value);
                }
                yield return entry;
            }
        }
    }
}
