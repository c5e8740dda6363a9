Partial Public Module ZenmeTroAPI
    ''' <summary>
    ''' Settings request sent to the e-mail protection service. The JsonProperty names set the keys
    ''' on the wire, so renaming a property does not change the JSON, but changing a name string
    ''' does.
    ''' </summary>
    <Serializable(), Newtonsoft.Json.JsonObjectAttribute> Public Class API_SettingsInput
        <Newtonsoft.Json.JsonPropertyAttribute("cr_action")> Public Property Action As String
        <Newtonsoft.Json.JsonPropertyAttribute("api_token")> Public Property Token As String
        <Newtonsoft.Json.JsonPropertyAttribute("username")> Public Property UserName As String
        <Newtonsoft.Json.JsonPropertyAttribute("version")> Public Property Version As String
        <Newtonsoft.Json.JsonPropertyAttribute("server_version")> Public Property ServerVersion As String
        <Newtonsoft.Json.JsonPropertyAttribute("machine_name")> Public Property MachineName As String
        ''' <summary>
        ''' Starts as an empty list, so it is sent as [] rather than null when no peers are added.
        ''' </summary>
        <Newtonsoft.Json.JsonPropertyAttribute("peers")> Public Property Peers As List(Of String) = New List(Of String)()
        <Newtonsoft.Json.JsonPropertyAttribute("local_time")> Public Property LocalTime As DateTime
        <Newtonsoft.Json.JsonPropertyAttribute("connection_type")> Public Property ConnectionType As Integer
        <Newtonsoft.Json.JsonPropertyAttribute("days_cached")> Public Property DaysCached As Integer
        <Newtonsoft.Json.JsonPropertyAttribute("months_cached")> Public Property MonthsCached As Integer
        <Newtonsoft.Json.JsonPropertyAttribute("outlook_version")> Public Property OutlookVersion As String
    End Class
End Module
