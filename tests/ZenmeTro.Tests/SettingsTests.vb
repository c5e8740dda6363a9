Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Every test class shares Module1's globals and this registry key. The assembly attribute above
''' turns off parallel runs across all collections, so these tests cannot overlap.
''' </summary>
Public Class SettingsTests

    <Fact>
    Public Sub SettingsComeFromTheRegistryKeyAndTheService()
        StandIn.UseStandIn()
        ' get_registry_settings reads these three values into Module1. updateProcess then fetches
        ' settings from the service at that URL. Settings is reset first, so the asserted flags
        ' and domains can only come from the service's answer.
        Using key = Registry.CurrentUser.CreateSubKey(Module1.RegistryKeyPath)
            key.SetValue("CR_Domain", StandIn.Url)
            key.SetValue("CR_Token", StandIn.Token)
            key.SetValue("UserName", StandIn.User)
        End Using
        Module1.Settings = New ZenmeTroAPI.af.API_SettingsOutput()

        Module1.get_registry_settings()
        Module1.updateProcess()

        Assert.Equal(StandIn.Url, Module1.CR_Domain)
        Assert.Equal(StandIn.User, Module1.UserName)
        Assert.True(Module1.Settings.HasInboundCheck)
        Assert.True(Module1.Settings.UseNewUploadQueuing)
        Assert.Contains("example.com", Module1.Settings.InternalDomains)
    End Sub

    <Fact>
    Public Sub AMissingRegistryValueKeepsWhatWasSet()
        Using key = Registry.CurrentUser.CreateSubKey(Module1.RegistryKeyPath)
            ' With False, DeleteValue does not throw when the value is already absent.
            key.DeleteValue("CR_DisableIcon", False)
        End Using
        Module1.CR_DisableIcon = "true"

        Module1.get_registry_settings()

        Assert.Equal("true", Module1.CR_DisableIcon)
    End Sub

    <Fact>
    Public Sub MetricsArePostedToTheServiceLogUnderTheUser()
        StandIn.UseStandIn()
        Dim metric As New Zenbetra.API.Model.Telemetry.V1.Metrics.GenericMetric(StandIn.Token, StandIn.User, Module1.versionID)
        metric.Add("rows_removed", 7)

        Module1.PostMetrics(Zenbetra.Common.Logging.LogEntryType.Metrics, metric, "db_metrics")

        Dim log = Path.Combine(StandIn.DataFolder, "addin_log.jsonl")
        Dim deadline = Date.UtcNow.AddSeconds(10)
        ' The metric reaches the service's log file after the call returns. The test therefore
        ' polls every 50 ms for up to 10 s, then takes the last line that has the tag.
        While Not (File.Exists(log) AndAlso File.ReadAllText(log).Contains("db_metrics")) AndAlso Date.UtcNow < deadline
            System.Threading.Thread.Sleep(50)
        End While
        Dim entry = File.ReadAllLines(log).Last(Function(l) l.Contains("db_metrics"))
        Assert.Contains(StandIn.User, entry)
        Assert.Contains("""rows_removed"":7", entry)
    End Sub

End Class
