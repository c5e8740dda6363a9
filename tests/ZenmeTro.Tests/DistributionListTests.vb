Imports System.Diagnostics
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Partial Public Class StartTests
    ''' <summary>
    ''' A mail to a distribution list, with a rule for one of its members: the add-in expands the list through the
    ''' directory on its own serverless path (LDAP://RootDSE, then its default naming context, which nss_wrapper's
    ''' hosts file points at the stand-in directory, as the start command does), and the rule fires; a list of
    ''' Outlook's address list that the directory doesn't hold is expanded from Outlook's data.
    ''' </summary>
    <Fact>
    Public Sub AListIsExpandedFromTheDirectoryOrElseFromOutlooksAddressListAndItsMembersMeetTheRules()
        Dim folder = Path.Combine(Path.GetTempPath(), "zenmetro-lists-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Dim directoryLdif = "dn: dc=zen,dc=test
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
"
        Dim members = String.Concat({"Alice", "Bob"}.Select(Function(name) $"
dn: cn={name},dc=zen,dc=test
objectClass: user
cn: {name}
sAMAccountName: {name.ToLower()}
mail: {name.ToLower()}@zen.test
objectCategory: person
distinguishedName: cn={name},dc=zen,dc=test
memberOf: cn=Sales,dc=zen,dc=test
"))
        File.WriteAllText(Path.Combine(folder, "directory.ldif"), directoryLdif & members)
        File.WriteAllText(Path.Combine(folder, "gal.ldif"), directoryLdif & members & "
dn: cn=Partners,dc=zen,dc=test
objectClass: group
cn: Partners
mail: partners@zen.test

dn: cn=Carol,dc=zen,dc=test
objectClass: user
cn: Carol
mail: carol@zen.test
memberOf: cn=Partners,dc=zen,dc=test
")
        Dim slapd = StartDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "hosts"), slapd.Host & " RootDSE dc=zen,dc=test")
        Try
            Dim run = StandIn.WithTenantFile("rules.json",
                Sub(rules) CType(rules, JArray).Add(New JObject From {{"rule_id", 23}, {"modified", Date.Now.AddDays(-1)}, {"message", "Bob is on this mail."},
                    {"triggers", New JObject From {{"recipients", New JObject From {{"activated", True}, {"recipients", New JArray(New JObject From {{"emails", New JArray("bob@zen.test")}})}}}}}}),
                Function() RunOutlook("lists@zen.test", Function(log) log.Contains("Path: /api_external/sync_down_rules"), RuleWarning,
                    New Dictionary(Of String, String) From {{"LD_PRELOAD", "libnss_wrapper.so"}, {"NSS_WRAPPER_HOSTS", Path.Combine(folder, "hosts")}, {"GAL_LDIF", Path.Combine(folder, "gal.ldif")}},
                    "wait 2", "send partners@zen.test | Offer | hello", "send sales@zen.test | Figures | hello"))

            ' Partners: nothing in the directory, then Carol from Outlook's list; Sales: the list, Alice and Bob.
            Assert.Equal({"0", "3"}, Regex.Matches(run.Log, "recpipients in DL group, value: (\d+)").Cast(Of Match)().Select(Function(m) m.Groups(1).Value))
            Assert.Single(Regex.Matches(run.Log, "0 results in AD, switching to Outlook's Data").Cast(Of Match)())
            Assert.Contains("added to newRecipients recipient 2, value: carol@zen.test", run.Log)
            Assert.Contains("+ Sent Items: ""Offer"" from lists@zen.test to partners@zen.test", run.Output)
            Assert.Contains("""message"":""Bob is on this mail.""", run.Log)
            Assert.Contains(RuleWarning, run.Log)
        Finally
            Using directoryServer = Process.GetProcessById(slapd.Pid)
                directoryServer.Kill()
                directoryServer.WaitForExit(5000)
            End Using
            IO.Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary>
    ''' The stand-in directory (stubs/ldap) loaded with the folder's directory.ldif, on port 389 of the first
    ''' 127.0.0.x where that is free, as the start command starts it.
    ''' </summary>
    Private Shared Function StartDirectory(folder As String) As (Host As String, Pid As Integer)
        Dim dir = New DirectoryInfo(Path.GetDirectoryName(GetType(StartTests).Assembly.Location))
        While Not File.Exists(Path.Combine(dir.FullName, "stubs", "ldap", "start.sh"))
            dir = dir.Parent
        End While
        Dim errors = ""
        For i = 1 To 20
            Dim info As New ProcessStartInfo("bash", $"""{Path.Combine(dir.FullName, "stubs", "ldap", "start.sh")}"" ""{Path.Combine(folder, "ldap" & i)}"" 127.0.0.{i} 389 ""{Path.Combine(folder, "directory.ldif")}""") With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
            Using start = Process.Start(info)
                Dim pid = start.StandardOutput.ReadToEnd()
                errors &= start.StandardError.ReadToEnd()
                start.WaitForExit()
                If start.ExitCode = 0 Then Return ($"127.0.0.{i}", CInt(pid.Trim()))
            End Using
        Next
        Throw New InvalidOperationException("slapd did not start: " & errors)
    End Function
End Class
