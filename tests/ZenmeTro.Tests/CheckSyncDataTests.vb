Imports Newtonsoft.Json

''' <summary>
''' The check of a mail about to be sent parses it in the foundation (004) with the settings the
''' service sent: its extractors, attachment options and lowercase_regex.
''' </summary>
Public Class CheckSyncDataTests

    <Fact>
    Public Sub TheCheckParsesAMailWithAttachmentsUnderTheServicesOptions()
        StandIn.UseStandIn()
        ' The JSON "\\d" becomes the regex "Invoice \d+", scoped to the body only. lowercase_regex
        ' is set to true.
        Module1.Settings = JsonConvert.DeserializeObject(Of ZenmeTroAPI.af.API_SettingsOutput)("{""has_guardian"": true, ""lowercase_regex"": true, " &
            """attachment_options"": {""compression_depth"": 1, ""max_sub_files"": 10}, " &
            """extractors"": [{""id"": ""invoice"", ""method"": ""regex"", ""scopes"": [{""location"": ""body""}], ""steps"": [{""regex"": ""Invoice \\d+""}]}]}")
        Dim bus As New ZenmeTroAPI.af.checkEmailBus With {
            .username = StandIn.User, .token = StandIn.Token, .tenant = StandIn.Url,
            .sender = New ZenmeTroAPI.af.sender_check_email With {.address = StandIn.User, .name = "tester"},
            .ai_recipients = New List(Of ZenmeTroAPI.af.newRecipient), .rb_recipients = New Dictionary(Of String, ZenmeTroAPI.af.rb_recipient),
            .emailSubject = "Invoice", .emailBody = "Invoice 42 is attached.",
            .emailAttachments = New List(Of ZenmeTroAPI.af.attachment) From {
                New ZenmeTroAPI.af.attachment With {.name = "invoice.txt", .id = "1", .bytes = Text.Encoding.ASCII.GetBytes("Invoice 42: 100 EUR")}}}
        Dim email As New ZenmeTroAPI.af.emailData

        ' Call is needed in Visual Basic to invoke a method on a newly constructed instance as a
        ' statement.
        Call New ZenmeTroAPI.af().CheckEmail(bus, email)

        ' The attachment also contains "Invoice 42", but the extractor's scope is the body, so
        ' exactly one match is expected. It comes back lower-cased because lowercase_regex is set.
        Assert.Equal({"invoice 42"}, email.regex_filters_return("invoice"))
    End Sub

End Class
