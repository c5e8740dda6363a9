Imports ZenmeTro.SearchExtensions
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json
Imports System.Threading
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Windows.Forms
Imports System.IO
Imports System.Net
Imports System.Net.Cache
Imports System.Text.Encoding
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms.ComboBox
Imports System.Net.Mail
Imports System.Reflection
Imports ZenmeTro.Module1
Imports Microsoft.Win32
Imports System.Threading.Tasks
Imports System.Collections.Concurrent
Imports ZenmeTro.HelperErrorFunctions
Imports System.Globalization.CultureInfo
Imports System.Diagnostics
Imports NLog
Imports NLog.Config

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

#Region "Outlook Events"

#End Region

#Region "Defender Skipped Folders"

    ''' <summary>
    ''' Exposes the same HashSet instance that ExtractSkippedFolderIds fills, so a caller holding
    ''' the set sees folders added by later runs. Only this class can replace the set, through the
    ''' private setter.
    ''' </summary>
    Public Property SkippedFoldersBag As HashSet(Of String)
        Get
            Return _defenderSkippedFolders
        End Get
        Private Set(value As HashSet(Of String))
            _defenderSkippedFolders = value
        End Set
    End Property

    ''' <summary>
    ''' Retrieves the EntryIds of folders we want to skip in defender
    ''' </summary>
    Public Sub ExtractSkippedFolderIds()
        ' The RDO session comes from MAPIManager, which AddinModule_AddinStartupComplete
        ' initializes. The Finally block calls ReleaseSession after every run, including runs that
        ' fail.
        Dim session = Zenbetra.MAPI.MAPIManager.RdoSession

        Dim draftFolder As Global.Redemption.RDOFolder = Nothing
        Dim syncIssueFolder As Global.Redemption.RDOFolder = Nothing
        Dim serverFailureFolder As Global.Redemption.RDOFolder = Nothing
        Dim localFailureFolder As Global.Redemption.RDOFolder = Nothing
        Dim rssSubscriptionFolder As Global.Redemption.RDOFolder = Nothing
        Dim outboxFolder As Global.Redemption.RDOFolder = Nothing
        Dim taskFolder As Global.Redemption.RDOFolder = Nothing

        Dim stores As Global.Redemption.RDOStores = Nothing
        Dim store As Global.Redemption.RDOStore = Nothing
        Dim storeFolder As Global.Redemption.RDOFolder = Nothing
        Dim storeFolders As Global.Redemption.RDOFolders = Nothing

        Dim subfolders As Global.Redemption.RDOFolders = Nothing

        ' Compared with ex.HResult in the Sync Issues, Server Failures and Local Failures
        ' handlers. Only an exception with this exact HResult is logged there; any other exception
        ' in those three blocks is caught and dropped without a log entry.
        Const folderNotAvailable As Integer = -2147418113

        ' The outer Try catches failures outside the per-folder Try blocks, such as reading the
        ' default store. Its Finally releases every COM object that was obtained, whichever step
        ' stopped the method.
        Try
            Try
                ' Each default folder is read in its own Try, so if one folder is missing only
                ' that folder is skipped. HashSet.Add returns False on a duplicate EntryID and
                ' does not throw, so running this method again adds nothing twice.
                draftFolder = session.GetDefaultFolder(Global.Redemption.rdoDefaultFolders.olFolderDrafts)
                Me._defenderSkippedFolders.Add(draftFolder.EntryID)
            Catch ex As Exception
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.ERROR, "Can't retrieve the Draft folder", "", ex, "", "")
            End Try

            Try
                rssSubscriptionFolder = session.GetDefaultFolder(Global.Redemption.rdoDefaultFolders.olFolderRssSubscriptions)
                Me._defenderSkippedFolders.Add(rssSubscriptionFolder.EntryID)
            Catch ex As Exception
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.ERROR, "Can't retrieve the RssSubscriptions folder", "", ex, "", "")
            End Try

            Try
                outboxFolder = session.GetDefaultFolder(Global.Redemption.rdoDefaultFolders.olFolderOutbox)
                Me._defenderSkippedFolders.Add(outboxFolder.EntryID)
            Catch ex As Exception
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.ERROR, "Can't retrieve the Outbox folder", "", ex, "", "")
            End Try

            Try
                taskFolder = session.GetDefaultFolder(Global.Redemption.rdoDefaultFolders.olFolderTasks)
                Me._defenderSkippedFolders.Add(taskFolder.EntryID)
            Catch ex As Exception
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.ERROR, "Can't retrieve the Tasks folder", "", ex, "", "")
            End Try

            'add the Search folder to the foldersToSkip collection
            stores = session.Stores
            ' Only the default store's search root is scanned, so search folders in other stores
            ' are not added. If this or the next line throws, control jumps to the outer Catch,
            ' and the Sync Issues, Server Failures and Local Failures folders are not added on
            ' that run.
            store = stores.DefaultStore
            storeFolder = store.SearchRootFolder
            If storeFolder IsNot Nothing Then
                storeFolders = storeFolder.Folders
                Dim count As Integer = storeFolders.Count
                Dim oneFolder2 As Global.Redemption.RDOFolder = Nothing
                ' RDO collections are 1-based, so the loop runs from 1 to Count. A Count of zero
                ' skips the loop.
                For i As Integer = 1 To count
                    Try
                        oneFolder2 = storeFolders.Item(i)
                        If oneFolder2 IsNot Nothing Then
                            Me._defenderSkippedFolders.Add(oneFolder2.EntryID)
                            ' The folder is released and set to Nothing right after its EntryID is
                            ' stored. The Finally below then releases only a folder whose Add
                            ' threw, so no reference is released twice.
                            Marshal.ReleaseComObject(oneFolder2)
                            oneFolder2 = Nothing
                        End If
                    Catch ex As Exception
                        createLogEntry(Zenbetra.Common.Logging.LogEntryType.ERROR, "general error", "", ex, "", "")
                    Finally
                        If oneFolder2 IsNot Nothing Then
                            Marshal.ReleaseComObject(oneFolder2)
                            oneFolder2 = Nothing
                        End If
                    End Try
                Next
            End If
            ' Retrieve sub-folders for the Sync Issues folder
            Try
                ' When this folder exists, it is added together with its direct child folders.
                ' Deeper levels are not walked.
                syncIssueFolder = session.GetDefaultFolder(Global.Redemption.rdoDefaultFolders.olFolderSyncIssues)
                If syncIssueFolder IsNot Nothing Then
                    ' Add Sync Issues folder to the skipped folder list 
                    Me._defenderSkippedFolders.Add(syncIssueFolder.EntryID)

                    subfolders = syncIssueFolder.Folders
                    Dim count As Integer = subfolders.Count
                    Dim oneFolder As Global.Redemption.RDOFolder = Nothing
                    ' The same 1-based, release-per-item pattern as the search folder loop. A
                    ' failure on one subfolder is logged and the loop goes on to the next index.
                    For i As Integer = 1 To count
                        Try
                            oneFolder = subfolders.Item(i)
                            If oneFolder IsNot Nothing Then
                                Me._defenderSkippedFolders.Add(oneFolder.EntryID)
                                Marshal.ReleaseComObject(oneFolder)
                                oneFolder = Nothing
                            End If
                        Catch ex As Exception
                            createLogEntry(Zenbetra.Common.Logging.LogEntryType.ERROR, "general error", "", ex, "", "")
                        Finally
                            If oneFolder IsNot Nothing Then
                                Marshal.ReleaseComObject(oneFolder)
                                oneFolder = Nothing
                            End If
                        End Try
                    Next
                End If
            Catch ex As Exception
                If ex.HResult = folderNotAvailable Then
                    createLogEntry(Zenbetra.Common.Logging.LogEntryType.VERY_DETAIL, "The Sync Issues folder may not exist in some environments.", "", ex, "", "")
                End If
            End Try
            ' This folder may not exists on some computers
            Try
                serverFailureFolder = session.GetDefaultFolder(Global.Redemption.rdoDefaultFolders.olFolderServerFailures)
                If serverFailureFolder IsNot Nothing Then
                    ' This Contains check keeps the EntryID from being added twice; HashSet.Add
                    ' alone would also ignore a duplicate.
                    If Not Me._defenderSkippedFolders.Contains(serverFailureFolder.EntryID) Then
                        Me._defenderSkippedFolders.Add(serverFailureFolder.EntryID)
                    End If
                End If
            Catch ex As Exception
                If ex.HResult = folderNotAvailable Then
                    createLogEntry(Zenbetra.Common.Logging.LogEntryType.VERY_DETAIL, "The Server Failures folder may not exist in some environments.", "", ex, "", "")
                End If
            End Try

            Try
                localFailureFolder = session.GetDefaultFolder(Global.Redemption.rdoDefaultFolders.olFolderLocalFailures)
                If localFailureFolder IsNot Nothing Then
                    If Not Me._defenderSkippedFolders.Contains(localFailureFolder.EntryID) Then
                        Me._defenderSkippedFolders.Add(localFailureFolder.EntryID)
                    End If
                End If
            Catch ex As Exception
                If ex.HResult = folderNotAvailable Then
                    createLogEntry(Zenbetra.Common.Logging.LogEntryType.VERY_DETAIL, "The Local Failures folder may not exist in some environments.", "", ex, "", "")
                End If
            End Try
        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.ERROR, "general error", "", ex, "", "")
        Finally
            ' Each reference is released only if it was assigned, so a folder whose lookup threw
            ' is left alone.
            If draftFolder IsNot Nothing Then
                Marshal.ReleaseComObject(draftFolder)
                draftFolder = Nothing
            End If
            If subfolders IsNot Nothing Then
                Marshal.ReleaseComObject(subfolders)
                subfolders = Nothing
            End If
            If syncIssueFolder IsNot Nothing Then
                Marshal.ReleaseComObject(syncIssueFolder)
                syncIssueFolder = Nothing
            End If
            If serverFailureFolder IsNot Nothing Then
                Marshal.ReleaseComObject(serverFailureFolder)
                serverFailureFolder = Nothing
            End If
            If localFailureFolder IsNot Nothing Then
                Marshal.ReleaseComObject(localFailureFolder)
                localFailureFolder = Nothing
            End If
            If rssSubscriptionFolder IsNot Nothing Then
                Marshal.ReleaseComObject(rssSubscriptionFolder)
                rssSubscriptionFolder = Nothing
            End If
            If outboxFolder IsNot Nothing Then
                Marshal.ReleaseComObject(outboxFolder)
                outboxFolder = Nothing
            End If
            If taskFolder IsNot Nothing Then
                Marshal.ReleaseComObject(taskFolder)
                taskFolder = Nothing
            End If
            If stores IsNot Nothing Then
                Marshal.ReleaseComObject(stores)
                stores = Nothing
            End If
            If store IsNot Nothing Then
                Marshal.ReleaseComObject(store)
                store = Nothing
            End If
            If storeFolder IsNot Nothing Then
                Marshal.ReleaseComObject(storeFolder)
                storeFolder = Nothing
            End If
            If storeFolders IsNot Nothing Then
                Marshal.ReleaseComObject(storeFolders)
                storeFolders = Nothing
            End If
            ' The session is released last, after every RDO object taken from it has been
            ' released.
            Zenbetra.MAPI.MAPIManager.ReleaseSession()
        End Try
    End Sub

#End Region

    ''' <summary>
    '''     Replace the getvisible tags with visible attributes
    '''     The correct way to do it would be to set the Ribbon visible property in the ribbon designer.
    '''     We are doing this because the designer does not allow us to manipulate the visible attribute
    '''     of builtin tabs
    ''' </summary>
    Private Function ReplaceGetVisibleWithVisible(ribbonXML As String, visible As Boolean, ParamArray aBuiltinRibbonTabs As AddinExpress.MSO.ADXRibbonTab()) As String
        ' The ribbon XML is split on Environment.NewLine so each line can be matched on its own.
        ' Lines joined by a bare line feed on a platform whose newline is CR LF stay in one
        ' element and are edited together.
        Dim idMsoArray As String() = ribbonXML.Split({Environment.NewLine}, StringSplitOptions.None)
        Dim idMso As String = String.Empty

        ' Every given tab is tested against every line. A line is edited when it contains the
        ' tab's IdMso anywhere, so one line can be touched by several tabs. Editing the same line
        ' twice does nothing more, because the callback text is already gone.
        For j = 0 To aBuiltinRibbonTabs.Length - 1 Step 1
            idMso = aBuiltinRibbonTabs(j).IdMso
            For i As Integer = 0 To idMsoArray.Length - 1 Step 1
                If idMsoArray(i).Contains(idMso) Then
                    ' Only the exact text getVisible="getVisible_Callback" is replaced. With
                    ' visible True, Boolean.ToString gives "True" and ToLower turns it into
                    ' "true", so the line gets visible="true". Lines that use other callback names
                    ' are left unchanged.
                    idMsoArray(i) = idMsoArray(i).Replace("getVisible=""getVisible_Callback""", "visible=""" + visible.ToString.ToLower + """")
                End If
            Next
        Next

        ' The output is rebuilt line by line, and a newline is added after every element,
        ' including the last. Input of "a" CR LF "b" therefore comes back as "a" CR LF "b" CR LF.
        Dim idMsoReturn As String = String.Empty
        For index As Integer = 0 To idMsoArray.Length - 1 Step 1
            idMsoReturn &= idMsoArray(index) & Environment.NewLine
        Next
        Return idMsoReturn
    End Function

    ''' <summary>
    ''' Central place to toggle outlook events
    ''' </summary>
    Public Sub ToggleOutlookEventSubscriptions()

        ' The DebuggingFlags switches decide what gets attached. Each flag set to True turns off
        ' the matching subscription and writes a log entry saying so.
        Me.adxOutlookEvents.Enabled = Not DebuggingFlags.NO_ADX_OUTLOOK_EVENTS
        createLogEntry(Zenbetra.Common.Logging.LogEntryType.MEDIUM, String.Format("ADX Outlook Events Enabled:{0}", Not DebuggingFlags.NO_ADX_OUTLOOK_EVENTS), "", Nothing, "", "")

        If Not DebuggingFlags.NO_ITEM_EVENTS_HANDLER_ADDED Then
            ' The item events object is only created here. It is bound to a specific item later,
            ' in adxOutlookEvents_InspectorActivate, each time an inspector is activated.
            If outlookItemEvents Is Nothing Then
                outlookItemEvents = New OutlookItemEventsClass(Me)
            End If
        Else
            If outlookItemEvents IsNot Nothing Then
                ' When the flag is set, any existing item connection is removed but the object is
                ' kept. Turning the flag off again reuses it.
                outlookItemEvents.RemoveConnection()
            End If
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.MEDIUM, "Debugging Flag NO_ITEM_EVENTS_HANDLER_ADDED", DebuggingFlags.NO_ITEM_EVENTS_HANDLER_ADDED, Nothing, "", "")
        End If

        If Not DebuggingFlags.NO_DELETED_ITEM_EVENTS_HANDLER_ADDED Then
            If outlookDeletedItemEvents Is Nothing Then
                outlookDeletedItemEvents = New OutlookDeletedItemsEventsClass(Me)
            End If
            ' The deleted-items handler is connected to the default Deleted Items folder on every
            ' call, not only when the object is first created. The sent-items handler below
            ' follows the same pattern with Sent Mail.
            outlookDeletedItemEvents.ConnectTo(AddinExpress.MSO.ADXOlDefaultFolders.olFolderDeletedItems, True)
        Else
            If outlookDeletedItemEvents IsNot Nothing Then
                outlookDeletedItemEvents.RemoveConnection()
            End If
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.MEDIUM, "Debugging Flag NO_DELETED_ITEM_EVENTS_HANDLER_ADDED", DebuggingFlags.NO_DELETED_ITEM_EVENTS_HANDLER_ADDED, Nothing, "", "")
        End If

        If Not DebuggingFlags.NO_SENT_ITEM_EVENTS_HANDLER_ADDED Then
            If outlookSentItemEvents Is Nothing Then
                outlookSentItemEvents = New OutlookSentItemsEventsClass(Me)
            End If
            outlookSentItemEvents.ConnectTo(AddinExpress.MSO.ADXOlDefaultFolders.olFolderSentMail, True)
        Else
            If outlookSentItemEvents IsNot Nothing Then
                outlookSentItemEvents.RemoveConnection()
            End If
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.MEDIUM, "Debugging Flag NO_SENT_ITEM_EVENTS_HANDLER_ADDED", DebuggingFlags.NO_SENT_ITEM_EVENTS_HANDLER_ADDED, Nothing, "", "")
        End If

    End Sub

    Private Sub AddinModule_AddinInitialize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.AddinInitialize

        Try
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.DETAIL, Environment.NewLine & Environment.NewLine & "................ Starting ..............." & Environment.NewLine, "", Nothing, "", "")

            ' Limits outgoing ServicePointManager connections to TLS 1.0, 1.1 and 1.2, set before
            ' any web request the add-in makes after this point.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
            ElveNix.IO.StreamManagerSingleton.Metrics = AppMetrics.Instance

            ' The flag is cleared and the semaphore is created with one free slot. Only one holder
            ' at a time can acquire it, until that holder releases it.
            _mapiLogonRan = False
            MapiLogonCompleteSemaphore = New SemaphoreSlim(1, 1)

            ' The NLog configuration is loaded from an NLog folder next to the executing assembly.
            ' For an assembly in folder D, the file read is D\NLog\NLog.config. An exception here
            ' skips the essential-logging setup on the next line.
            LogManager.Configuration = New XmlLoggingConfiguration(Path.Combine(Path.GetDirectoryName(New Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath), "NLog\", "NLog.config"))
            Zenbetra.Common.Logging.NLog.ConfigurationManager.SetUpEssentialLogging(versionID)

        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.ERROR, "general error", "", ex, "", "")
        End Try

    End Sub

#Region "HandleAddinInitialize"
    ''' <summary>
    ''' Runs about ten seconds after startup completes, on the UI thread, through the continuation
    ''' scheduled in AddinModule_AddinStartupComplete. Running on that thread matters because a
    ''' DispatcherTimer is tied to the dispatcher of the thread that creates it.
    ''' </summary>
    Private Sub HandleAddinInitialize()

        Try
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.MEDIUM, "", "", Nothing, "", "")

            cleanupTimer = New System.Windows.Threading.DispatcherTimer
            sendRecieveEmailTimer = New System.Windows.Forms.Timer()
            ruleSyncTimer = New System.Windows.Threading.DispatcherTimer
            syncEmailsTimer = New System.Windows.Threading.DispatcherTimer

            ' The database cleanup timer uses background priority and a one-hour interval. It is
            ' the only timer here that is both given an interval and started in the same step; the
            ' sync and rule timers only get their intervals further down.
            DBCleanupTimer = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.Background)
            DBCleanupTimer.Interval = New TimeSpan(1, 0, 0)

            DBCleanupTimer.Start()

            Try
                computer_name = Environment.MachineName
            Catch e As Exception
                computer_name = String.Empty
            End Try


            ' When the main module reports no file version, Outlook's own HostVersion is used
            ' instead. A failure anywhere in this block is logged and startup continues.
            Try
                Dim p As Process = Process.GetCurrentProcess()

                'Figure out outlook version
                outlook_version = p.MainModule.FileVersionInfo.FileVersion
                ' A process whose main module carries no file version (a host's own loader) gives
                ' the version Outlook reports.
                If String.IsNullOrEmpty(outlook_version) Then outlook_version = Me.HostVersion
                Helper.LogOutlookInformation(p)
            Catch er As Exception
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.ERROR, "Error on setting outlook version on startup", "", er, "", "")
            End Try

            Helper.LogComputerInformation()

            ' HostVersion must parse as a System.Version. If it does not, the outer Catch takes
            ' over and every later step is skipped: the registry settings, the domain parsing, the
            ' timers and the tray icon.
            Dim asmv As Version = New Version(Me.HostVersion)
            Me.inspectorController = New OutlookUtils.RichEditController(asmv.Major)

            Try
                get_registry_settings()
            Catch er4 As Exception
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.ERROR, "error reading settings from registry", "", er4, "", "")
            End Try


            Try
                ExtractOutlookCachedFolderPath(Me.HostBitness, Me.HostMajorVersion)
            Catch er5 As Exception
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.ERROR, "error reading settings from registry", "", er5, "", "")
            End Try

            ' Takes the text after the scheme and cuts it at the first dot, so a host of
            ' tenant.example.com gives "tenant". If CR_Domain has neither scheme, logging_domain
            ' keeps its current value.
            Try
                If CR_Domain.Contains("https://") Then
                    logging_domain = Split(CR_Domain, "https://")(1)
                    logging_domain = Split(logging_domain, ".")(0)
                ElseIf CR_Domain.Contains("http://") Then
                    logging_domain = Split(CR_Domain, "http://")(1)
                    logging_domain = Split(logging_domain, ".")(0)
                End If
            Catch ex As Exception
                ' An exception here, for example a CR_Domain of Nothing, makes logging_domain the
                ' raw CR_Domain wrapped in double quotes.
                logging_domain = """" & CR_Domain & """"
            End Try

            ' cold start get all inspectors
            inspectors = Me.OutlookApp.Inspectors

            explorer = Me.OutlookApp.ActiveExplorer

            ' These set the sync interval to 25 seconds and the rule-sync interval to 15 seconds.
            ' Neither timer is started here; syncEmailsTimer is started by the search handlers
            ' below.
            syncEmailsTimer.Interval = New TimeSpan(0, 0, 25)
            ruleSyncTimer.Interval = New TimeSpan(0, 0, 15)

            cleanupTimer.Start()
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.MEDIUM, "cleanupTimer has just been started", "", Nothing, "", "")

            ' The tray icon is not created directly; a message is posted and
            ' AddinModule_OnSendMessage creates it when it handles CreateTrayIcon.
            Me.SendMessage(AddinModuleMessages.CreateTrayIcon)
            ' FullSync is written under EmailSyncingLock, the same lock EmailSyncDaemon uses, so
            ' the sync worker never sees the flag change in the middle of its own locked section.
            SyncLock EmailSyncDaemon.EmailSyncingLock
                EmailSyncDaemon.FullSync = True
            End SyncLock
        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.ERROR, "general error", "", ex, "", "")

        End Try
    End Sub
#End Region

    Private Sub AddinModule_AddinStartupComplete(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.AddinStartupComplete

        Try
            ' Event subscriptions are set up before the MAPI session exists.
            ' ExtractSkippedFolderIds and ExchangeOfflineStateChange both depend on MAPIManager,
            ' which is initialized on the next lines.
            ToggleOutlookEventSubscriptions()
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.DETAIL, "", "", Nothing, "", "")
            justOpened = True
            olApp = DirectCast(OutlookApp, Outlook.Application)
            ' The RDO session is built from Outlook's MAPIOBJECT. The current thread ID is also
            ' passed, which records the add-in's startup thread with MAPIManager.
            Zenbetra.MAPI.MAPIManager.Initialize(OutlookApp.Session.MAPIOBJECT, My.LogManager.Local, System.Threading.Thread.CurrentThread.ManagedThreadId)
            ' The handler is attached once, right after initialization, so Exchange online and
            ' offline changes reach ExchangeOfflineStateChange.
            AddHandler Zenbetra.MAPI.MAPIManager.RdoSession.OnConnectionStateChange, AddressOf ExchangeOfflineStateChange
            ' UIContext is initialized before the delayed task, because the continuation reads its
            ' CancellationTokenSource token.
            Zenbetra.Common.Windows.WindowsAPIManager.UIContext.Initialize()
            ' TaskScheduler.FromCurrentSynchronizationContext captures the UI context, so
            ' HandleAddinInitialize and the watcher start on the UI thread ten seconds later.
            ' Without a synchronization context this call throws, and the exception is logged by
            ' the Catch below.
            Task.Delay(TimeSpan.FromSeconds(10)).ContinueWith(Sub(t As Task)
                                                                  HandleAddinInitialize()
                                                                  InternetConnectionWatcher.Initialize(Zenbetra.Common.Windows.WindowsAPIManager.UIContext.CancellationTokenSource.Token)
                                                              End Sub, TaskScheduler.FromCurrentSynchronizationContext())
        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.ERROR, "general error", "", ex, "", "")

        End Try

    End Sub

    Private Sub ExchangeOfflineStateChange()

        Try
            ' Going offline records the UTC time and resets both manual events, so threads waiting
            ' on them block. Going online sets both events and posts OfflineStateChanged;
            ' AddinModule_OnSendMessage then decides on the UI thread whether an email sync is
            ' needed.
            If Zenbetra.MAPI.MAPIManager.RdoSession.Offline Then
                InternetConnectionWatcher.OfflineStateDate = DateTime.UtcNow
                ConnectionManualEvent.Reset()
                ComplianceManualEvent.Reset()
            Else
                Me.SendMessage(AddinModuleMessages.OfflineStateChanged)
                ConnectionManualEvent.Set()
                ComplianceManualEvent.Set()
            End If
        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.ERROR, "general error", "", ex, "", "")

        End Try

    End Sub

    ''' <summary>
    ''' The messages the add-in posts to itself (AddinModuleMessages), handled on the UI thread.
    ''' </summary>
    Private Sub AddinModule_OnSendMessage(sender As Object, e As AddinExpress.MSO.ADXSendMessageEventArgs) Handles Me.OnSendMessage

        Try
            ' Messages from SendMessage come here one at a time. Most cases only set or reset an
            ' event that a background worker waits on. Select Case runs only the first Case whose
            ' value matches e.Message.
            Select Case e.Message
                Case AddinModuleMessages.InternetConnectionTurnedOn
                    ConnectionManualEvent.Set()
                    ' The connection event is set every time, but the email sync is woken only
                    ' when InternetConnectionWatcher reports that a sync is required.
                    If InternetConnectionWatcher.IsSyncRequired Then EmailSyncAutoResetEvent.Set()
                Case AddinModuleMessages.InternetConnectionTurnedOff
                    ConnectionManualEvent.Reset()
                Case AddinModuleMessages.RunSendRecieveEmailSyncTimer
                    sendRecieveEmailTimer.Start()
                Case AddinModuleMessages.ResumeStatisticsDaemon
                    StatisticsDaemonResetEvent.Set()
                Case AddinModuleMessages.PauseStatisticsDaemon
                    StatisticsDaemonResetEvent.Reset()
                Case AddinModuleMessages.StartSendRecieve
                    OutlookApp.Session.SendAndReceive(False)
                Case AddinModuleMessages.InitializeDaemons
                    initialiseDaemons()
                Case AddinModuleMessages.ShowNonexistantMessageActionResponse
                    ZenbetraMessageBox("Zenbetra does not know this email yet. It has been sent again, please retry in a moment.", MsgBoxStyle.OkOnly, "Zenbetra")
                Case AddinModuleMessages.ShowUnsupportedItemMessage
                    ZenbetraMessageBox("This item is not a supported mailItem type.", MsgBoxStyle.OkOnly, "Zenbetra")
                Case AddinModuleMessages.InvalidateDefenderUI
                    ' Does nothing when no defender form is currently shown.
                    Dim form = AdxOlFormsCollectionItem.GetCurrentForm()
                    If form IsNot Nothing Then form.ADXPostMessage(form.Handle, Nothing)
                Case AddinModuleMessages.UpdateDefenderState
                    ' Rebuilds the skipped-folder set. Since HashSet ignores duplicates, the set
                    ' can only grow; EntryIDs of folders no longer found are not removed.
                    ExtractSkippedFolderIds()
                Case AddinModuleMessages.ItemDeleted
                    ReportItemsManualEvent.Set()
                Case AddinModuleMessages.CreateTrayIcon
                    ZenbetraNotificationIcon.InitialiseIcon()
                Case AddinModuleMessages.EmailUploadItemQueued
                    EmailSyncDaemon.OnboardingEmailUploadWorker.EmailUploadManualEvent.Set()
                Case AddinModuleMessages.EmailSyncStart
                    EmailSyncAutoResetEvent.Set()
                Case AddinModuleMessages.OfflineStateChanged
                    If InternetConnectionWatcher.IsOfflineSyncRequired Then EmailSyncAutoResetEvent.Set()
                Case AddinModuleMessages.SendReceiveEmailUploadItemQueued
                    SendReceiveEmailUploadWorker.EmailUploadManualEvent.Set()
                Case AddinModuleMessages.ClickedEmailUploadItemQueued
                    ClickedEmailUploadWorker.EmailUploadManualEvent.Set()
                Case AddinModuleMessages.UpdateDefenderUI
                    Dim context As DefenderNotificationContext = Nothing
                    ' Drains the whole queue in one message, applying each queued status to
                    ' matching explorers and then inspectors. Contexts queued while the loop runs
                    ' are picked up before it ends.
                    While DefenderQueue.TryDequeue(context)
                        ApplyDefenderToItemExplorers(context.EntryID, context.Status)
                        ApplyDefenderToItemInspectors(context.EntryID, context.Status)
                    End While
                Case AddinModuleMessages.ForceResync
                    EmailSyncDaemon.ForceResync(True)
                ' This value comes from SendMessages, not AddinModuleMessages, but is matched
                ' against the same e.Message.
                Case SendMessages.Calendar_Item_Sending
                    OfflineSendStartedManualEvent.Set()
            End Select
        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.ERROR, "general error", "", ex, "", "")
        End Try

    End Sub

#Region "Inspector Activate"

    Private Sub adxOutlookEvents_AdvancedSearchComplete(ByVal sender As Object, ByVal hostObj As Object) Handles adxOutlookEvents.AdvancedSearchComplete

        Try
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.DETAIL, "", "", Nothing, "", "")

            ' hostObj is read late-bound; only searches tagged "getEmails" are handled, and any
            ' other tag is ignored.
            If hostObj.Tag = "getEmails" Then
                Try

                    createLogEntry(Zenbetra.Common.Logging.LogEntryType.MEDIUM, "Creating table", "", Nothing, "", "")

                    Dim Table As Outlook.Table
                    Table = emailSearch.GetTable

                    createLogEntry(Zenbetra.Common.Logging.LogEntryType.MEDIUM, "Retrieved table", "", Nothing, "", "")

                    ' The wrapped Outlook table is stored in MyTable and handed to the email sync
                    ' background worker, which reads the search results from there.
                    MyTable = DirectCast(NewRefObj(Table), Outlook.Table)

                    createLogEntry(Zenbetra.Common.Logging.LogEntryType.MEDIUM, "Called async process", "", Nothing, "", "")

                    ' If the worker is already running, BackgroundWorker.RunWorkerAsync throws
                    ' InvalidOperationException, which sends control to the Catch below so the
                    ' sync is rescheduled.
                    BackgroundWorkers.SyncEmailsBackgroundWorker.RunWorkerAsync(MyTable)
                Catch
                    manualSyncFlag = False
                    syncInProcess = False
                    ' emailSyncInterval is in milliseconds and Fix drops the fraction of a second.
                    ' For example, 90500 becomes 90.5 and then a 90-second interval.
                    syncEmailsTimer.Interval = New TimeSpan(0, 0, CInt(Fix(emailSyncInterval / 1000)))
                    syncEmailsTimer.Start()
                Finally
                    ' The search reference is cleared on success and on failure alike, so the next
                    ' sync starts a new search.
                    emailSearch = Nothing
                End Try
            End If

        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.ERROR, "general error", "", ex, "", "")

        End Try

    End Sub

    Private Sub adxOutlookEvents_AdvancedSearchStopped(ByVal sender As Object, ByVal hostObj As Object) Handles adxOutlookEvents.AdvancedSearchStopped

        Try
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.MEDIUM, "thread", Thread.CurrentThread.ManagedThreadId, Nothing, "", "")

            If hostObj.Tag = "getEmails" Then
                Try

                    createLogEntry(Zenbetra.Common.Logging.LogEntryType.MEDIUM, "resetting variables", "", Nothing, "", "")

                    ' A stopped search ends the current sync without scheduling another one. It
                    ' also sets getLastSyncTracker to True.
                    syncInProcess = False
                    moreToSyncFlag = False
                    getLastSyncTracker = True
                    emailSearch = Nothing
                Catch ex As Exception
                    createLogEntry(Zenbetra.Common.Logging.LogEntryType.ERROR, "error resetting variables", "", ex, "", "")
                    ' The timer is restarted only when resetting the flags throws, the same
                    ' recovery path the search-complete handler uses.
                    manualSyncFlag = False
                    syncInProcess = False
                    syncEmailsTimer.Interval = New TimeSpan(0, 0, CInt(Fix(emailSyncInterval / 1000)))
                    syncEmailsTimer.Start()
                End Try
            End If

        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.ERROR, "general error", "", ex, "", "")

        End Try

    End Sub

    Private Sub adxOutlookEvents_InspectorActivate(sender As Object, inspector As Object, folderName As String) Handles adxOutlookEvents.InspectorActivate
        Dim inspectorItem As Object = Nothing
        Dim appointmentItem As Outlook.MeetingItem = Nothing
        Dim connectionSuccess = False
        Dim outlookItemConnected As Boolean = True

        Try

            If Not DebuggingFlags.NO_ITEM_CONNECTION Then
                ' The item is fetched only when item connection is enabled. If NO_ITEM_CONNECTION
                ' is set, outlookItemConnected stays True and the ribbon invalidation below still
                ' runs.
                inspectorItem = DirectCast(inspector, Outlook._Inspector).CurrentItem
                If TypeOf inspectorItem Is Outlook.MeetingItem Then
                    appointmentItem = CType(inspectorItem, Outlook.MeetingItem)
                    Dim messageClass = appointmentItem.MessageClass
                    ' Meeting responses (accept, decline, tentative) and cancellations are
                    ' skipped. Their reference is released and the method returns before the
                    ' previous item is disconnected. And evaluates both operands, unlike AndAlso.
                    If Not String.IsNullOrWhiteSpace(messageClass) And
                            (messageClass.StartsWith("IPM.Schedule.Meeting.Resp.Neg") Or
                             messageClass.StartsWith("IPM.Schedule.Meeting.Resp.Pos") Or
                             messageClass.StartsWith("IPM.Schedule.Meeting.Resp.Tent") Or
                             messageClass.StartsWith("IPM.Schedule.Meeting.Canceled")) Then
                        createLogEntry(Zenbetra.Common.Logging.LogEntryType.DETAIL, "adxOutlookEvents_InspectorActivate: skipping a meeting item. The message class is " & messageClass, "", Nothing, "", "")
                        If Not appointmentItem Is Nothing Then
                            Marshal.ReleaseComObject(appointmentItem)
                        End If
                        Return
                    End If
                End If

                ' Only one item is connected at a time, so the previously connected item is
                ' detached before a new one is attached.
                If outlookItemEvents IsNot Nothing AndAlso outlookItemEvents.IsConnected Then
                    createLogEntry(Zenbetra.Common.Logging.LogEntryType.VERY_DETAIL, "Disconnecting from the previously connected Inspector item", "", Nothing, "", "")
                    outlookItemEvents.RemoveConnection()
                End If


                If ((TypeOf inspectorItem Is Outlook.AppointmentItem) Or (TypeOf inspectorItem Is Outlook.MailItem)) Then

                    ' Only appointments and mail items are connected, and only while at least one
                    ' explorer window is open. Otherwise the previous connection stays removed.
                    If COMHelper.GetExplorersCount() > 0 Then
                        If outlookItemEvents IsNot Nothing Then
                            ' connectionSuccess holds the negation of ConnectTo's return value. It
                            ' decides only whether the Finally block releases inspectorItem.
                            connectionSuccess = Not outlookItemEvents.ConnectTo(inspectorItem, True)
                        End If

                        ' An item that has not been saved yet has an empty EntryID. That leaves
                        ' outlookItemConnected False, so both the defender check and the ribbon
                        ' invalidation are skipped for it.
                        outlookItemConnected = Not String.IsNullOrWhiteSpace(inspectorItem.EntryID)
                        createLogEntry(Zenbetra.Common.Logging.LogEntryType.VERY_DETAIL, "Connected to this Outlook item", "", Nothing, "", "")

                        ' processDefender runs only for a saved item with inbound checks turned on
                        ' and defender debugging not disabled. Items in folders that
                        ' COMHelper.IsForbiddenFolder flags are excluded.
                        If outlookItemConnected _
                            AndAlso Settings.HasInboundCheck _
                            AndAlso Not COMHelper.IsForbiddenFolder(inspectorItem) _
                            AndAlso Not DebuggingFlags.NO_DEFENDER_CHECK Then

                            processDefender(inspectorItem, inspector, False)
                        End If
                    Else
                        createLogEntry(Zenbetra.Common.Logging.LogEntryType.VERY_DETAIL, "Do not connect to this Outlook item", "", Nothing, "", "")
                    End If

                End If
            Else
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.MEDIUM, "DebuggingFlags.NO_ITEM_CONNECTION", DebuggingFlags.NO_ITEM_CONNECTION, Nothing, "", "")
            End If

            ' Invalidate makes Outlook query the defender read tab's ribbon callbacks again, so
            ' they show the state for the newly active item.
            If Settings.HasInboundCheck Then
                If Not DebuggingFlags.NO_DEFENDER_CHECK Then
                    If outlookItemConnected Then
                        Me.AdxDefenderRibbonMailReadTab.Invalidate()
                    End If
                End If
            End If

        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.ERROR, "General error", "", ex, "", "")

        Finally
            ' The item's COM reference is released only when ConnectTo returned False. Otherwise
            ' the reference is left as it is when the method ends.
            If connectionSuccess AndAlso inspectorItem IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(inspectorItem)
                inspectorItem = Nothing
            End If

        End Try

    End Sub
#End Region

End Class
