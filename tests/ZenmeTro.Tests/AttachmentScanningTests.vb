Imports Newtonsoft.Json.Linq

Partial Public Class StartTests
    ''' <summary>
    ''' A file attached in the compose window is scanned while the mail is written; at send a rule that searches
    ''' attachment content meets its keyword there (not in the subject or body) and holds the mail, while a mail whose
    ''' attachment lacks the keyword goes out.
    ''' </summary>
    <Fact>
    Public Sub ARuleMeetsAKeywordInTheTextOfAnAttachedFile()
        Const user As String = "attaching@example.com"
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "zenmetro-attachments-" & Guid.NewGuid().ToString("N"))).FullName
        File.WriteAllText(Path.Combine(folder, "plans.txt"), "Project Falcon starts in May.")
        File.WriteAllText(Path.Combine(folder, "notes.txt"), "The team meets in May.")
        Try
            Dim run = StandIn.WithTenantFile("rules.json",
                Sub(rules) CType(rules, JArray).Add(New JObject From {{"rule_id", 31}, {"modified", Date.Now.AddDays(-1)}, {"message", "Falcon is named in an attachment."}, {"users", New JArray(user)},
                    {"triggers", New JObject From {{"keywords", New JObject From {{"activated", True}, {"keywords_type", "Any Keywords"}, {"keywords", New JArray("falcon")}, {"search_attachment_content", True}}}}}}),
                Function() RunOutlook(user, Function(log) log.Contains("Path: /api_external/sync_down_rules"), RuleWarning,
                    "wait 2", "send someone@example.com | Notes | see attached | " & Path.Combine(folder, "notes.txt"),
                    "send someone@example.com | Plans | see attached | " & Path.Combine(folder, "plans.txt")))

            Assert.Contains("+ Sent Items: ""Notes""", run.Output)
            ' The check's own scan of the attachments (ElveNix) gets their content.
            Assert.DoesNotContain("Exception on Foundation Email Scanning", run.Log)
            Assert.Contains("""message"":""Falcon is named in an attachment.""", run.Log)
            Assert.Contains(RuleWarning, run.Log)
            Assert.DoesNotContain("+ Sent Items: ""Plans""", run.Output)
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary>
    ''' A rule keyword with regex characters in it (C++) is matched as written, so the scan of the attached file still
    ''' meets the rule's other keyword and holds the mail.
    ''' </summary>
    <Fact>
    Public Sub AKeywordWithAPlusSignLeavesTheAttachmentScanWhole()
        Const user As String = "plussing@example.com"
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "zenmetro-attachments-" & Guid.NewGuid().ToString("N"))).FullName
        File.WriteAllText(Path.Combine(folder, "plans.txt"), "Project Falcon starts in May.")
        Try
            Dim run = StandIn.WithTenantFile("rules.json",
                Sub(rules) CType(rules, JArray).Add(New JObject From {{"rule_id", 32}, {"modified", Date.Now.AddDays(-1)}, {"message", "A project is named in an attachment."}, {"users", New JArray(user)},
                    {"triggers", New JObject From {{"keywords", New JObject From {{"activated", True}, {"keywords_type", "Any Keywords"}, {"keywords", New JArray("C++", "falcon")}, {"search_attachment_content", True}}}}}}),
                Function() RunOutlook(user, Function(log) log.Contains("Path: /api_external/sync_down_rules"), RuleWarning,
                    "wait 2", "send someone@example.com | Plans | see attached | " & Path.Combine(folder, "plans.txt")))

            Assert.Contains("""message"":""A project is named in an attachment.""", run.Log)
            Assert.DoesNotContain("+ Sent Items: ""Plans""", run.Output)
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
