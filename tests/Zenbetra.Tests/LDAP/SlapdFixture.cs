using System;
using System.Diagnostics;
using System.IO;

namespace Zenbetra.Tests.LDAP
{
    /// <summary>
    /// Starts an own slapd through stubs/ldap/start.sh with a directory written here: users, a
    /// distribution list Sales with a nested distribution list Team (nested back into Sales), and a
    /// security group. The code connects on port 389 only, so a taken address moves on to the next
    /// loopback address.
    /// </summary>
    public class SlapdFixture : IDisposable
    {
        /// <summary>
        /// The base DN, admin DN and password are constants so tests can pass them straight to the
        /// LDAP helpers; Ldif must use the same base DN.
        /// </summary>
        public const string BaseDn = "dc=zen,dc=test";
        public const string Admin = "cn=admin,dc=zen,dc=test";
        public const string Password = "secret";
        public string Server { get; private set; }
        /// <summary>
        /// A GUID in the folder name keeps parallel or leftover runs from sharing files.
        /// </summary>
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "zen-ldap-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Set only when a start succeeds; the constructor throws otherwise, so Dispose never runs
        /// with it unset.
        /// </summary>
        private readonly int _pid;

        /// <summary>
        /// The entries carry Active Directory style attributes (sAMAccountName, groupType,
        /// memberOf, whenCreated), which the code under test reads; memberOf is written directly
        /// rather than computed by the server.
        /// </summary>
        private const string Ldif = @"dn: dc=zen,dc=test
objectClass: dcObject
objectClass: organization
o: zen
dc: zen

dn: cn=Sales,dc=zen,dc=test
objectClass: group
cn: Sales
sAMAccountName: Sales
mail: sales@zen.test
groupType: 8
objectCategory: group
distinguishedName: cn=Sales,dc=zen,dc=test
memberOf: cn=Team,dc=zen,dc=test
whenCreated: 20240102030405.0Z
whenChanged: 20240203040506.0Z

dn: cn=Team,dc=zen,dc=test
objectClass: group
cn: Team
sAMAccountName: Team
mail: team@zen.test
groupType: 2
objectCategory: group
distinguishedName: cn=Team,dc=zen,dc=test
memberOf: cn=Sales,dc=zen,dc=test
whenChanged: 20240102030405Z

dn: cn=Admins,dc=zen,dc=test
objectClass: group
cn: Admins
sAMAccountName: Admins
mail: admins@zen.test
groupType: -2147483646
objectCategory: group
distinguishedName: cn=Admins,dc=zen,dc=test

dn: cn=Alice,dc=zen,dc=test
objectClass: user
cn: Alice
sAMAccountName: alice
mail: alice@zen.test
objectCategory: person
distinguishedName: cn=Alice,dc=zen,dc=test
memberOf: cn=Sales,dc=zen,dc=test
whenChanged: 20240102030405.0Z

dn: cn=Bob,dc=zen,dc=test
objectClass: user
cn: Bob
sAMAccountName: bob
mail: bob@zen.test
objectCategory: person
distinguishedName: cn=Bob,dc=zen,dc=test
memberOf: cn=Team,dc=zen,dc=test
memberOf: cn=Admins,dc=zen,dc=test

dn: cn=Carl,dc=zen,dc=test
objectClass: user
cn: Carl
sAMAccountName: carl
objectCategory: person
distinguishedName: cn=Carl,dc=zen,dc=test
memberOf: cn=Team,dc=zen,dc=test

dn: cn=Dora,dc=zen,dc=test
objectClass: user
cn: Dora
sAMAccountName: dora
mail: dora@zen.test
objectCategory: person
distinguishedName: cn=Dora,dc=zen,dc=test
memberOf: cn=Admins,dc=zen,dc=test
";

        /// <summary>
        /// Runs each attempt synchronously, so construction blocks until slapd is up or all twenty
        /// hosts have failed.
        /// </summary>
        public SlapdFixture()
        {
            var script = FindScript();
            Directory.CreateDirectory(_dir);
            var ldif = Path.Combine(_dir, "data.ldif");
            File.WriteAllText(ldif, Ldif);
            // Stderr from every failed attempt is appended, so the final exception shows why each
            // host was rejected.
            var errors = "";
            for (int i = 1; i <= 20; i++)
            {
                var host = "127.0.0." + i;
                // Each attempt gets its own run folder under _dir, so a failed start leaves
                // nothing behind that the next host would reuse, and Dispose removes them all.
                var run = Path.Combine(_dir, "run" + i);
                // The script receives the quoted script path, the run folder, the host, the port
                // and the quoted LDIF path.
                var psi = new ProcessStartInfo("bash", string.Format("\"{0}\" \"{1}\" {2} 389 \"{3}\"", script, run, host, ldif))
                {
                    UseShellExecute = false,
                    RedirectStandardOutput = true,
                    RedirectStandardError = true
                };
                using (var p = Process.Start(psi))
                {
                    // Both streams are read to the end before WaitForExit, so the child is not
                    // left blocked writing to a redirected pipe nobody drains.
                    var output = p.StandardOutput.ReadToEnd();
                    errors += p.StandardError.ReadToEnd();
                    p.WaitForExit();
                    if (p.ExitCode == 0)
                    {
                        // On success the script's stdout is expected to be just the slapd process
                        // id; anything else makes int.Parse throw and fails the fixture.
                        _pid = int.Parse(output.Trim());
                        Server = host;
                        return;
                    }
                }
            }
            throw new InvalidOperationException("slapd did not start: " + errors);
        }

        private static string FindScript()
        {
            // Walks up from the test assembly's folder to the filesystem root, so the script is
            // found whatever the build output depth.
            for (var dir = new DirectoryInfo(Path.GetDirectoryName(typeof(SlapdFixture).Assembly.Location)); dir != null; dir = dir.Parent)
            {
                var script = Path.Combine(dir.FullName, "stubs", "ldap", "start.sh");
                if (File.Exists(script))
                {
                    return script;
                }
            }
            throw new FileNotFoundException("stubs/ldap/start.sh");
        }

        /// <summary>
        /// Kills slapd by id and waits up to five seconds; GetProcessById throws ArgumentException
        /// when the process has already exited, and that case is ignored so the folder is still
        /// deleted.
        /// </summary>
        public void Dispose()
        {
            try
            {
                using (var p = Process.GetProcessById(_pid))
                {
                    p.Kill();
                    p.WaitForExit(5000);
                }
            }
            catch (ArgumentException)
            {
            }
            // Recursive delete removes the LDIF and every run folder together.
            Directory.Delete(_dir, true);
        }
    }
}
