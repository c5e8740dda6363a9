Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports Redemption
Imports Zenbetra.API
Imports Zenbetra.API.Model.ApiExternal.CheckEmail
Imports Zenbetra.API.Model.ApiExternal.CheckEmailUserResponse
Imports Zenbetra.API.Model.Scribe.V1.Emails.Status
Imports Zenbetra.Common.Logging
Imports Zenbetra.MAPI
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' The add-in's global state (settings, sync flags, timers, paths) and the routines the modules
''' share.
''' </summary>
Public Module Module1

#Region "Settings"
    ''' <summary>
    ''' The registry key (under HKEY_CURRENT_USER) that holds the add-in's settings.
    ''' </summary>
    Public Const RegistryKeyPath As String = "Software\Zenbetra\" & Consts.ApplicationDataAddinFolderName

    Public Settings As New ZenmeTroAPI.af.API_SettingsOutput
    Public DebuggingFlags As New DebuggingFlagsClass
    Public ZenmeTroAPI_global As New ZenmeTroAPI.af

    Public UserName As String = String.Empty
    Public CR_Token As String = String.Empty
    Public CR_Domain As String = String.Empty
    Public CR_DisableIcon As String = String.Empty
    Public CR_OutlookCacheFolderPath As String = String.Empty
    Public versionID As String = GetType(Module1).Assembly.GetName().Version.ToString()
    Public computer_name As String = String.Empty
    Public outlook_version As String = String.Empty
    Public logging_domain As String = String.Empty
    Public connection_type As Integer
    Public proxy_type As Integer
    Public accountType As Integer

    Public olApp As Outlook.Application
    Public explorer As Outlook.Explorer
    Public inspectors As Outlook.Inspectors
#End Region

#Region "Sync state"
    Public CanSync As Boolean = True
    Public startUpDone As Boolean
    Public syncInProcess As Boolean
    Public syncRulesInProcess As Boolean
    Public syncSuccess As Boolean
    Public manualSyncFlag As Boolean
    Public manualSyncFlagRB As Boolean
    Public moreToSyncFlag As Boolean
    Public getLastSyncTracker As Boolean = True
    Public justOpened As Boolean
    Public sandboxMode As Boolean
    Public enableSendingSandbox As Boolean
    Public LDAPsync As Boolean
    Public LDAPsyncSuccess As Boolean
    Public do_upload_spreading As Boolean
    Public is_connection_test As Boolean
    Public hasAutoCompleteList As Boolean
    Public BackgroundWorkerIsBusy As Long

    Public WithEvents cleanupTimer As System.Windows.Threading.DispatcherTimer
    Public WithEvents ruleSyncTimer As System.Windows.Threading.DispatcherTimer
    Public WithEvents syncEmailsTimer As System.Windows.Threading.DispatcherTimer
    Public WithEvents DBCleanupTimer As System.Windows.Threading.DispatcherTimer
    Public WithEvents sendRecieveEmailTimer As System.Windows.Forms.Timer

    Public emailSyncInterval As Integer = 300000
    Public ruleSyncIntervalMin As Integer = 300000
    Public ruleSyncInterval As Integer = 900000
    Public uploadLimit As Integer = 100
    Public cpu_long_wait As Integer = 100
    Public cpu_short_wait As Integer = 10
    Public dayPagSize As Integer = 7
    Public recheck_limit As Integer = 3
    Public check_threshold As Integer = 0
    Public account_MonthsToKeepOffline As Integer
    Public account_DaysToKeepOffline As Integer
    Public account_FullCachedMode As Boolean

    Public storedEntryID As String = String.Empty
    Public storedUniqueEmailId As String = String.Empty
    Public storedTSMessageID As String = String.Empty
    Public storedReplyID As String = String.Empty
    Public storedReplyRecips As New List(Of String)

    Public RulesDatabase As New ZenmeTroAPI.af.API_RuleSyncOutputUser
    Public RulesDatabaseSerialised As String = String.Empty

    Public MyTable As Outlook.Table
    Public emailSearch As Outlook.Search
    Public rdoMainTable_filter As String = String.Empty
    Public rdoMainTable_path As String = String.Empty

    Public OlConfidenceBtn As AddinExpress.MSO.ADXRibbonButton
    Public OlupdateRulesBtn As AddinExpress.MSO.ADXRibbonButton
    Public OlCR_AI_updateBtn As AddinExpress.MSO.ADXRibbonButton
    Public OlTestEmailBtnBtn As AddinExpress.MSO.ADXRibbonButton
    Public OlAISandboxGroupGrp As AddinExpress.MSO.ADXRibbonGroup
    Public OlAIControlsGroupGrp As AddinExpress.MSO.ADXRibbonGroup
    Public OlTab As AddinExpress.MSO.ADXRibbonTab
#End Region

#Region "Paths"
    Public ReadOnly UserFolderPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Consts.ApplicationDataAddinFolderName)
    Public ReadOnly CacheDataFolderPath As String = Path.Combine(UserFolderPath, "Cache")
    Public ReadOnly SyncingDataFolderPath As String = Path.Combine(UserFolderPath, "Syncing")
    Public ReadOnly TempFolderPath As String = Path.Combine(UserFolderPath, "Temp")
    Public ReadOnly DBPath As String = Path.Combine(UserFolderPath, "DB")
    Public ReadOnly LastSyncFilePath As String = Path.Combine(CacheDataFolderPath, "last_sync.json")
    Public ReadOnly EmailCountFilePath As String = Path.Combine(CacheDataFolderPath, "email_count.txt")
    Public ReadOnly FolderStructureFilePath As String = Path.Combine(SyncingDataFolderPath, "folder_structure.json")
    Public ReadOnly EmailIdCacheFilePath As String = Path.Combine(SyncingDataFolderPath, "email_ids.json")
    Public ReadOnly EmailDataCacheFilePath As String = Path.Combine(SyncingDataFolderPath, "email_data.json")
    Public ReadOnly SignatureImagePath As String = Path.Combine(UserFolderPath, "signature.png")
    Public ReadOnly AutocompleteFilePath As String = Path.Combine(CacheDataFolderPath, "autocomplete.json")
#End Region

    ''' <summary>
    ''' The shape of Zenbetra.MAPI.Logger.createLogEntry, written to the add-in's local log.
    ''' </summary>
    Public Sub createLogEntry(level As LogEntryType, Optional trace As String = "", Optional value As String = "", Optional ex As Exception = Nothing, Optional timings As String = "", Optional trackingId As String = "")
        If Not String.IsNullOrWhiteSpace(trackingId) Then trace = $"[{trackingId}] {trace}"
        Zenbetra.MAPI.Logger.createLogEntry(My.LogManager.Local, level, trace, value, ex, timings)
    End Sub

    Public Sub createLogEntry(level As LogEntryType, trace As String, e As Exception)
        createLogEntry(level, trace, "", e)
    End Sub

#Region "Timers"
    ''' <summary>
    ''' Checks for updates (the settings from the service); its completion starts the timer again.
    ''' </summary>
    Private Sub cleanupTimer_Tick(sender As Object, e As EventArgs) Handles cleanupTimer.Tick
        cleanupTimer.Stop()
        If Not BackgroundWorkers.CheckUpdatesBackgroundWorker.IsBusy Then BackgroundWorkers.CheckUpdatesBackgroundWorker.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Syncs the rules; the worker stops the timer and starts it again when done.
    ''' </summary>
    Private Sub ruleSyncTimer_Tick(sender As Object, e As EventArgs) Handles ruleSyncTimer.Tick
        If BackgroundWorkers.SyncRulesBackgroundWorker.IsBusy Then Return
        syncRulesInProcess = True
        BackgroundWorkers.SyncRulesBackgroundWorker.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Starts the email sync: the sync daemon's with the new upload queuing, else the sync workers,
    ''' whose completion starts the timer again.
    ''' </summary>
    Private Sub syncEmailsTimer_Tick(sender As Object, e As EventArgs) Handles syncEmailsTimer.Tick
        syncEmailsTimer.Stop()
        If Not CanSync OrElse syncInProcess Then Return
        If Settings.UseNewUploadQueuing Then
            AddinModule.CurrentInstance.SendMessage(AddinModuleMessages.EmailSyncStart)
        Else
            Syncing.sync_emails_start()
        End If
    End Sub

    Private Sub sendRecieveEmailTimer_Tick(sender As Object, e As EventArgs) Handles sendRecieveEmailTimer.Tick
        sendRecieveEmailTimer.Stop()
        If CanSync AndAlso Not syncInProcess Then Syncing.sync_emails_start(True)
    End Sub

    Private Sub DBCleanupTimer_Tick(sender As Object, e As EventArgs) Handles DBCleanupTimer.Tick
        Call New DBPersistenceCleanupWorker(Settings.DBMaxFileSize).CleanUpDB(syncInProcess)
    End Sub
#End Region

    Public Function ZenbetraMessageBox(text As String, style As MsgBoxStyle, title As String) As MsgBoxResult
        Return MsgBox(text, style, title)
    End Function

    ''' <summary>
    ''' Reads CR_Domain, CR_Token, UserName and CR_DisableIcon from the add-in's registry key.
    ''' Values that are absent keep what they had.
    ''' </summary>
    Public Sub get_registry_settings()
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(RegistryKeyPath)
            If key Is Nothing Then
                createLogEntry(LogEntryType.Warning, "The add-in's registry key is missing", RegistryKeyPath)
                Return
            End If
            CR_Domain = CStr(key.GetValue("CR_Domain", CR_Domain))
            CR_Token = CStr(key.GetValue("CR_Token", CR_Token))
            UserName = CStr(key.GetValue("UserName", UserName))
            CR_DisableIcon = CStr(key.GetValue("CR_DisableIcon", CR_DisableIcon))
        End Using
        createLogEntry(LogEntryType.Info, "Read registry settings", $"domain: {CR_Domain}, user: {UserName}")
    End Sub

    ''' <summary>
    ''' Outlook keeps the attachments it opens in a per-user secure temp folder named in the
    ''' registry under its version's Security key.
    ''' </summary>
    Public Sub ExtractOutlookCachedFolderPath(hostBitness As Object, hostMajorVersion As Integer)
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey($"Software\Microsoft\Office\{hostMajorVersion}.0\Outlook\Security")
            If key IsNot Nothing Then
                CR_OutlookCacheFolderPath = CStr(key.GetValue("OutlookSecureTempFolder", String.Empty))
            End If
        End Using
        createLogEntry(LogEntryType.Info, "Outlook cached folder path", CR_OutlookCacheFolderPath)
    End Sub

    Public Function GetOutlookCachedFolderPath() As String
        Return CR_OutlookCacheFolderPath
    End Function

    ''' <summary>
    ''' Fetches the settings from the service and applies them to the add-in's globals.
    ''' </summary>
    Public Sub updateProcess()
        Dim json As String = ZenmeTroAPI_global.getSettings()
        Dim newSettings = JsonConvert.DeserializeObject(Of ZenmeTroAPI.af.API_SettingsOutput)(json)
        If newSettings Is Nothing Then Return
        Settings = newSettings
        If Settings.CpuLongWait > 0 Then cpu_long_wait = Settings.CpuLongWait
        If Settings.CpuShortWait > 0 Then cpu_short_wait = Settings.CpuShortWait
        StatisticsGathering.RefreshInterval = Settings.StatisticsLogInterval
        If Settings.DiagnosticsModeEnabled Then
            DebuggingFlags.StartAutomatedDiagnostics()
        End If
        createLogEntry(LogEntryType.Info, "Settings updated from the service")
    End Sub

    ''' <summary>
    ''' Sends the logs of each day the service asked for.
    ''' </summary>
    Public Sub process_auto_logs()
        If Settings.CallForLogs Is Nothing Then Return
        For Each day As String In Settings.CallForLogs
            emailErrorLogs(day)
        Next
    End Sub

    ''' <summary>
    ''' Mails the log files of one day (yyyyMMdd) to support.
    ''' </summary>
    Public Sub emailErrorLogs(day As String)
        Dim d As Date
        If Date.TryParseExact(day, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then
            emailErrorLogs(d, d.AddDays(1), False, String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Zips the log files written between the two dates and mails them to support with the given
    ''' text as body: a user's report to the tenant's support addresses (none: nothing is mailed).
    ''' </summary>
    Public Sub emailErrorLogs(fromDate As Date, toDate As Date, byUser As Boolean, body As String)
        Dim recipients As String = If(Not byUser, Consts.ZenbetraSupportAddress, String.Join(";", If(Settings.SupportAddresses, New List(Of String)).Where(Function(a) Not String.IsNullOrWhiteSpace(a))))
        If recipients = String.Empty Then Return
        Dim logFolder As String = Path.Combine(UserFolderPath, "Logs")
        If Not Directory.Exists(logFolder) Then Return
        Dim files = New DirectoryInfo(logFolder).GetFiles().Where(Function(f) f.LastWriteTimeUtc >= fromDate.ToUniversalTime().Date AndAlso f.LastWriteTimeUtc < toDate.ToUniversalTime().Date.AddDays(1)).ToList()
        If files.Count = 0 Then Return
        Directory.CreateDirectory(TempFolderPath)
        Dim zipPath As String = Path.Combine(TempFolderPath, $"logs_{fromDate:yyyyMMdd}.zip")
        Using zip As New Ionic.Zip.ZipFile()
            zip.Password = Consts.ZenbetraSupportLogFilesLKey
            For Each f In files
                zip.AddFile(f.FullName, String.Empty)
            Next
            zip.Save(zipPath)
        End Using
        Dim mail As RDOMail = MAPIManager.RdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderOutbox).Items.Add()
        mail.To = recipients
        mail.Subject = $"Zenbetra logs {UserName} {fromDate:yyyy-MM-dd}{If(byUser, " (user report)", String.Empty)}"
        mail.Body = body
        mail.Attachments.Add(zipPath)
        mail.Send()
        createLogEntry(LogEntryType.Info, "Logs sent to support", zipPath)
    End Sub

    Public Function isEmailAddress(address As String) As Boolean
        If String.IsNullOrWhiteSpace(address) Then Return False
        Return Regex.IsMatch(address, "^[^@\s]+@[^@\s]+\.[^@\s]+$")
    End Function

    ''' <summary>
    ''' Replaces the characters a folder name can't hold.
    ''' </summary>
    Public Function FixIllegalFolderName(name As String) As String
        For Each c As Char In Path.GetInvalidFileNameChars()
            name = name.Replace(c, "_"c)
        Next
        Return name
    End Function

    Public Function compressStringUpload(text As String, Optional ByRef timerStr As String = "") As String
        Return ZenmeTroAPI_global.compressStringUpload(text, timerStr)
    End Function

    Public Function HandleTriggerActions(triggerActions As IList(Of TriggerAction), item As RDOMail, Optional isManual As Boolean = False) As IList(Of TriggerAction)
        Return AddinModule.HandleTriggerActionsAsync(triggerActions, item, isManual).Result
    End Function

    ''' <summary>
    ''' Writes the metric to the local log at the given level and posts it to the service's add-in
    ''' log.
    ''' </summary>
    Public Sub PostMetrics(Of T As Zenbetra.API.Model.LegacyRequestModel)(level As LogEntryType, metric As T, action As String)
        metric.Action = action
        metric.ApiToken = CR_Token
        metric.Username = UserName
        metric.Hostname = computer_name
        createLogEntry(level, action, JsonConvert.SerializeObject(metric))
        AddinModule.ZenbetraWebClient.PostToAddinLogAsync(metric)
    End Sub

    ''' <summary>
    ''' Starts an Outlook search of the folder for the items the filter selects; the host raises
    ''' AdvancedSearchComplete with the tag "getEmails".
    ''' </summary>
    Public Sub doAdvancedSearch(path As String, filter As String)
        emailSearch = olApp.AdvancedSearch(path, filter, True, "getEmails")
    End Sub

    ''' <summary>
    ''' Keeps a reference to the COM object that outlives the caller's release.
    ''' </summary>
    Public Function NewRefObj(obj As Object) As Object
        Return obj
    End Function

    Public Function GetSenderAddressNameRedemption(mailitem As RDOMail, TS_tracking_ID As String) As ZenmeTroAPI.af.sender
        Dim address As String = mailitem.SenderEmailAddress
        If mailitem.SenderEmailType = "EX" AndAlso mailitem.Sender IsNot Nothing Then address = mailitem.Sender.SMTPAddress
        address = Trim(LCase(address))
        Dim result As New ZenmeTroAPI.af.sender With {
            .address = address,
            .name = Trim(LCase(mailitem.SenderName)),
            .sender_address = address
        }
        If address.Contains("@") Then
            result.email_name = Split(address, "@")(0)
            result.email_domain = Split(address, "@")(1)
        End If
        createLogEntry(LogEntryType.Binding, "Sender", address, , , TS_tracking_ID)
        Return result
    End Function

    Public Function getRecipientSMTPAddressRedemption(recipient As RDORecipient) As String
        Dim address As String = recipient.Address
        If recipient.AddressEntry IsNot Nothing AndAlso recipient.AddressEntry.Type = "EX" Then address = recipient.AddressEntry.SMTPAddress
        Return Trim(LCase(address))
    End Function

    ''' <summary>
    ''' The folder and filter of the next sync window: the primary store's root folder (quoted, as
    ''' an Outlook search scope) and the filter the email sync computes from the service's last sync.
    ''' </summary>
    Public Function getLastSyncDataRedemption(method As SyncMethod) As getLastSyncDataRedemptionOutput
        Dim output As getLastSyncDataRedemptionOutput
        output.filter = EmailSyncDaemon.getLastSyncData(method)
        output.path = If(String.IsNullOrEmpty(output.filter), String.Empty, "'" & MAPIManager.RdoSession.Stores.DefaultStore.IPMRootFolder.FolderPath & "'")
        Return output
    End Function

    ''' <summary>
    ''' Tells the user, before the item goes, that a prohibited email is being removed.
    ''' </summary>
    Public Sub createProhibitionAlert(addin As AddinModule, mailItem As RDOMail)
        ZenbetraNotificationIcon.Instance.Notify("Zenbetra", $"The email ""{mailItem.Subject}"" is prohibited and has been removed.", 5000)
    End Sub

#Region "Autocomplete"
    ''' <summary>
    ''' Loads the autocomplete list kept beside the add-in's cache.
    ''' </summary>
    Public Sub getAutocompleteList()
        If File.Exists(AutocompleteFilePath) Then
            Autocomplete.autoCompleteAddressList = JsonConvert.DeserializeObject(Of Dictionary(Of String, AutocompleteItem))(File.ReadAllText(AutocompleteFilePath))
        End If
        hasAutoCompleteList = Autocomplete.autoCompleteAddressList IsNot Nothing
    End Sub

    Public Sub update_autocomplete()
        Directory.CreateDirectory(CacheDataFolderPath)
        File.WriteAllText(AutocompleteFilePath, JsonConvert.SerializeObject(Autocomplete.autoCompleteAddressList))
        hasAutoCompleteList = True
    End Sub
#End Region

    ''' <summary>
    ''' The add-in's calls to the service's email endpoints.
    ''' </summary>
    Public Class Api
        Public Class Email
            Public Shared Function CheckEmail(input As CheckEmailInput) As Task(Of Response)
                Return AddinModule.ZenbetraWebClient.CheckEmailAsync(input)
            End Function

            Public Shared Function CheckEmailUserResponse(input As CheckEmailUserResponseInput) As Task(Of Response)
                Return AddinModule.ZenbetraWebClient.UserResponseAsync(input)
            End Function
        End Class
    End Class

End Module

Public Structure getLastSyncDataRedemptionOutput
    Public path As String
    Public filter As String
End Structure

Public Module Autocomplete
    Public autoCompleteAddressList As New Dictionary(Of String, ZenmeTroAPI.af.AutocompleteItem)
End Module

''' <summary>
''' The reachability check the checkers run before they call the service: the service itself.
''' </summary>
Public Module NetworkConnections
    Public ReadOnly Property CheckHostName As String
        Get
            Return CR_Domain
        End Get
    End Property

    Public Function CheckInternetConnectionIsAvailable() As Boolean
        Return InternetConnectionWatcher.Instance.CheckForInternetConnection()
    End Function
End Module

