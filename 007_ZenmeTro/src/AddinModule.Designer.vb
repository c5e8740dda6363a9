Imports System.ComponentModel
Imports AddinExpress.MSO
Imports AddinExpress.OL
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Zenbetra.Common.Logging
Imports Zenbetra.Outlook.Filters

Partial Public Class AddinModule
    Inherits ADXAddinModule

    Private WithEvents AdxBackstageViewInspectors As ADXBackstageView
    Friend WithEvents AdxRibbonReportDeleteExplorerButton As ADXRibbonButton
    Friend WithEvents AdxRibbonReportDeleteInspectorButton As ADXRibbonButton

    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AddinModule))
        adxOutlookEvents = New AddinExpress.MSO.ADXOutlookAppEvents(components)
        ZenmeTroAI_tab = New AddinExpress.MSO.ADXRibbonTab(components)
        AIControlsGroup = New AddinExpress.MSO.ADXRibbonGroup(components)
        ConfidenceBtn = New AddinExpress.MSO.ADXRibbonButton(components)
        ImageList1 = New System.Windows.Forms.ImageList(components)
        updateRulesBtn = New AddinExpress.MSO.ADXRibbonButton(components)
        CR_AI_updateBtn = New AddinExpress.MSO.ADXRibbonButton(components)
        ZenmeTroSandbox_tab = New AddinExpress.MSO.ADXRibbonTab(components)
        AISandboxGroup = New AddinExpress.MSO.ADXRibbonGroup(components)
        TestEmailBtn = New AddinExpress.MSO.ADXRibbonButton(components)
        EnableSendingCbx = New AddinExpress.MSO.ADXRibbonCheckBox(components)
        AdxBackstageView = New AddinExpress.MSO.ADXBackstageView(components)
        AdxBackstageFastCommandButtonExit = New AddinExpress.MSO.ADXBackstageFastCommandButton(components)
        AdxBackstageFastCommandButtonCustomExit = New AddinExpress.MSO.ADXBackstageFastCommandButton(components)
        AdxOlFormsManager = New AddinExpress.OL.ADXOlFormsManager(components)
        AdxOlFormsCollectionItem = New AddinExpress.OL.ADXOlFormsCollectionItem(components)
        AdxDefenderRibbonTab = New AddinExpress.MSO.ADXRibbonTab(components)
        AdxDefenderRibbonExplorerGroup = New AddinExpress.MSO.ADXRibbonGroup(components)
        AdxRibbonReportDeleteExplorerButton = New AddinExpress.MSO.ADXRibbonButton(components)
        AdxDefenderRibbonMailReadTab = New AddinExpress.MSO.ADXRibbonTab(components)
        AdxDefenderMailReadRibbonGroup = New AddinExpress.MSO.ADXRibbonGroup(components)
        AdxRibbonReportDeleteInspectorButton = New AddinExpress.MSO.ADXRibbonButton(components)
        AdxBackstageViewInspectors = New AddinExpress.MSO.ADXBackstageView(components)
        adxOutlookEvents.HandleEvents = New AddinExpress.MSO.ADXOutlookAppEvents.HandledOutlookEvents(False, False)
        ZenmeTroAI_tab.Caption = "Zenbetra"
        ZenmeTroAI_tab.Controls.Add(AIControlsGroup)
        ZenmeTroAI_tab.Id = "adxRibbonTab_1254d35e52fc49c9860485ec7d3ef6fc"
        ZenmeTroAI_tab.IdMso = "TabMail"
        ZenmeTroAI_tab.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        AIControlsGroup.AutoScale = True
        AIControlsGroup.Caption = "Zenbetra"
        AIControlsGroup.Controls.Add(ConfidenceBtn)
        AIControlsGroup.Controls.Add(updateRulesBtn)
        AIControlsGroup.Controls.Add(CR_AI_updateBtn)
        AIControlsGroup.Id = "adxRibbonGroup_e82d9fa5117b482c8871ec8e9fbd8501"
        AIControlsGroup.ImageTransparentColor = System.Drawing.Color.Transparent
        AIControlsGroup.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        AIControlsGroup.Visible = False
        ConfidenceBtn.Caption = "Confidence Level"
        ConfidenceBtn.Id = "adxRibbonButton_28123f2c32d943859c14784c0d46b6d5"
        ConfidenceBtn.Image = 0
        ConfidenceBtn.ImageList = ImageList1
        ConfidenceBtn.ImageTransparentColor = System.Drawing.Color.Transparent
        ConfidenceBtn.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        ConfidenceBtn.ScreenTip = "Increase / decrease the threshold level over which a recipient will be flagged."
        ConfidenceBtn.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        ImageList1.TransparentColor = System.Drawing.Color.Transparent
        ImageList1.Images.SetKeyName(0, "confidence_level.png")
        ImageList1.Images.SetKeyName(1, "navy.ico")
        ImageList1.Images.SetKeyName(2, "transparent.ico")
        ImageList1.Images.SetKeyName(3, "on_off.png")
        ImageList1.Images.SetKeyName(4, "on_off_debug_01.png")
        ImageList1.Images.SetKeyName(5, "retry.png")
        ImageList1.Images.SetKeyName(6, "sync_now.png")
        ImageList1.Images.SetKeyName(7, "sync_now_01.png")
        ImageList1.Images.SetKeyName(8, "test_email.png")
        ImageList1.Images.SetKeyName(9, "malicious.png")
        ImageList1.Images.SetKeyName(10, "spam.png")
        updateRulesBtn.Caption = "Update Rules"
        updateRulesBtn.Id = "adxRibbonButton_bbae3ba6303346d9b3dfcc21d6cccd90"
        updateRulesBtn.Image = 5
        updateRulesBtn.ImageList = ImageList1
        updateRulesBtn.ImageTransparentColor = System.Drawing.Color.Transparent
        updateRulesBtn.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        updateRulesBtn.ScreenTip = "Update Zenbetra RuleBuilder rules."
        updateRulesBtn.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        CR_AI_updateBtn.Caption = "Sync Stats"
        CR_AI_updateBtn.Id = "adxRibbonButton_b9df1b0f1f164e6e84ce4b5340429e7c"
        CR_AI_updateBtn.Image = 6
        CR_AI_updateBtn.ImageList = ImageList1
        CR_AI_updateBtn.ImageTransparentColor = System.Drawing.Color.Transparent
        CR_AI_updateBtn.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        CR_AI_updateBtn.ScreenTip = "Update Zenbetra AI email statistics."
        CR_AI_updateBtn.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        ZenmeTroSandbox_tab.Caption = "Zenbetra"
        ZenmeTroSandbox_tab.Controls.Add(AISandboxGroup)
        ZenmeTroSandbox_tab.Id = "adxRibbonTab_6c9c9940b8524d0d82e30441b9fff3bc"
        ZenmeTroSandbox_tab.IdMso = "TabNewMailMessage"
        ZenmeTroSandbox_tab.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookMailCompose
        AISandboxGroup.Caption = "Zenbetra"
        AISandboxGroup.Controls.Add(TestEmailBtn)
        AISandboxGroup.Controls.Add(EnableSendingCbx)
        AISandboxGroup.Id = "adxRibbonGroup_8f6c208e77644f779ac2231c754d899a"
        AISandboxGroup.ImageTransparentColor = System.Drawing.Color.Transparent
        AISandboxGroup.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookMailCompose
        AISandboxGroup.Visible = False
        TestEmailBtn.Caption = "Test Email"
        TestEmailBtn.Id = "adxRibbonButton_f5469ed006d64371a549f8a3bc4bcf36"
        TestEmailBtn.Image = 8
        TestEmailBtn.ImageList = ImageList1
        TestEmailBtn.ImageTransparentColor = System.Drawing.Color.Transparent
        TestEmailBtn.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookMailCompose
        TestEmailBtn.ScreenTip = "Click to test the current recipients and see whether Zenbetra would flag any."
        TestEmailBtn.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        EnableSendingCbx.Caption = "Enable Sending"
        EnableSendingCbx.Id = "adxRibbonCheckBox_b9333cb3847f4caab6d4e2545c4796e5"
        EnableSendingCbx.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookMailCompose
        AdxBackstageView.Controls.Add(AdxBackstageFastCommandButtonExit)
        AdxBackstageView.Controls.Add(AdxBackstageFastCommandButtonCustomExit)
        AdxBackstageView.Id = "adxBackstageView_510bcd755eb54066b425f69a467224db"
        AdxBackstageView.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        AdxBackstageFastCommandButtonExit.Id = "adxBackstageFastCommandButton_0c13299c50cb46c8b47b422cc7acd2b6"
        AdxBackstageFastCommandButtonExit.IdMso = "FileCloseAndLogOff"
        AdxBackstageFastCommandButtonExit.ImageTransparentColor = System.Drawing.Color.Transparent
        AdxBackstageFastCommandButtonExit.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        AdxBackstageFastCommandButtonExit.Visible = False
        AdxBackstageFastCommandButtonCustomExit.Caption = "Exit"
        AdxBackstageFastCommandButtonCustomExit.Id = "adxBackstageFastCommandButton_dafa7294d3244387948832d96b795602"
        AdxBackstageFastCommandButtonCustomExit.ImageTransparentColor = System.Drawing.Color.Transparent
        AdxBackstageFastCommandButtonCustomExit.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        AdxOlFormsManager.Items.Add(AdxOlFormsCollectionItem)
        AdxOlFormsManager.SetOwner(Me)
        AdxOlFormsCollectionItem.Cached = CType(2, AddinExpress.OL.ADXOlCachingStrategy)
        AdxOlFormsCollectionItem.Enabled = False
        AdxOlFormsCollectionItem.ExplorerItemTypes = CType(11, AddinExpress.OL.ADXOlExplorerItemTypes)
        AdxOlFormsCollectionItem.ExplorerLayout = CType(10, AddinExpress.OL.ADXOlExplorerLayout)
        AdxOlFormsCollectionItem.FormClassName = "ZenmeTro.DefenderFormRegion"
        AdxOlFormsCollectionItem.InspectorItemTypes = CType(514, AddinExpress.OL.ADXOlInspectorItemTypes)
        AdxOlFormsCollectionItem.InspectorLayout = CType(1, AddinExpress.OL.ADXOlInspectorLayout)
        AdxOlFormsCollectionItem.InspectorMode = CType(1, AddinExpress.OL.ADXOlInspectorMode)
        AdxOlFormsCollectionItem.IsHiddenStateAllowed = False
        AdxOlFormsCollectionItem.IsMinimizedStateAllowed = False
        AdxOlFormsCollectionItem.RegionBorder = CType(0, AddinExpress.OL.ADXRegionBorderStyle)
        AdxOlFormsCollectionItem.Splitter = CType(0, AddinExpress.OL.ADXOlSplitterBehavior)
        AdxDefenderRibbonTab.Controls.Add(AdxDefenderRibbonExplorerGroup)
        AdxDefenderRibbonTab.Id = "adxRibbonTab_76d8bd453ad2470890ab3932b5e24c9c"
        AdxDefenderRibbonTab.IdMso = "TabMail"
        AdxDefenderRibbonTab.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        AdxDefenderRibbonExplorerGroup.AutoScale = True
        AdxDefenderRibbonExplorerGroup.Caption = "Zenbetra"
        AdxDefenderRibbonExplorerGroup.Controls.Add(AdxRibbonReportDeleteExplorerButton)
        AdxDefenderRibbonExplorerGroup.Id = "adxRibbonGroup_c0b63338244c4d5fad1ccbcefaed6599"
        AdxDefenderRibbonExplorerGroup.ImageTransparentColor = System.Drawing.Color.Transparent
        AdxDefenderRibbonExplorerGroup.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        AdxRibbonReportDeleteExplorerButton.Caption = "Report && Delete"
        AdxRibbonReportDeleteExplorerButton.Glyph = My.Resources.Resources.zenbetra
        AdxRibbonReportDeleteExplorerButton.Id = "adxRibbonButton_43b43df1ef554f2f8b08834f56ebb72d"
        AdxRibbonReportDeleteExplorerButton.ImageTransparentColor = System.Drawing.Color.Transparent
        AdxRibbonReportDeleteExplorerButton.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        AdxRibbonReportDeleteExplorerButton.ScreenTip = "Report as Unusual and Delete"
        AdxRibbonReportDeleteExplorerButton.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        AdxRibbonReportDeleteExplorerButton.SuperTip = "Report email as unusual and delete"
        AdxDefenderRibbonMailReadTab.Controls.Add(AdxDefenderMailReadRibbonGroup)
        AdxDefenderRibbonMailReadTab.Id = "adxRibbonTab_76d8bd453ad2470890ab3932b6e27c8c"
        AdxDefenderRibbonMailReadTab.IdMso = "TabReadMessage"
        AdxDefenderRibbonMailReadTab.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookMailRead
        AdxDefenderMailReadRibbonGroup.AutoScale = True
        AdxDefenderMailReadRibbonGroup.Caption = "Zenbetra"
        AdxDefenderMailReadRibbonGroup.Controls.Add(AdxRibbonReportDeleteInspectorButton)
        AdxDefenderMailReadRibbonGroup.Id = "adxRibbonGroup_c0b63338244c4d5fad1ccbcefaed5519"
        AdxDefenderMailReadRibbonGroup.ImageTransparentColor = System.Drawing.Color.Transparent
        AdxDefenderMailReadRibbonGroup.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookMailRead
        AdxRibbonReportDeleteInspectorButton.Caption = "Report && Delete"
        AdxRibbonReportDeleteInspectorButton.Glyph = My.Resources.Resources.zenbetra
        AdxRibbonReportDeleteInspectorButton.Id = "adxRibbonButton_91d5bbeefb5843e4837c3c91629aa9bb"
        AdxRibbonReportDeleteInspectorButton.ImageTransparentColor = System.Drawing.Color.Transparent
        AdxRibbonReportDeleteInspectorButton.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookMailRead
        AdxRibbonReportDeleteInspectorButton.ScreenTip = "Report as Unusual and Delete"
        AdxRibbonReportDeleteInspectorButton.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        AdxRibbonReportDeleteInspectorButton.SuperTip = "Report email as unusual and delete"
        AdxBackstageViewInspectors.Id = "adxBackstageView_427834c5c0584a7ca6eb72ea270f0196"
        AdxBackstageViewInspectors.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookMailRead
        AddinName = "Zenbetra"
        Description = "Zenbetra is a machine intelligent email security platform to automatically prevent cybersecurity threats like spear phishing, misaddressed emails, unauthorized emails (data loss) and non-compliance."
        DisplayAlerts = False
        RegisterForAllUsers = True
        SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaOutlook
        UnmanagedHooks = True
    End Sub

    Public Overrides Function GetContainer() As IContainer
        If components Is Nothing Then
            components = New Container()
        End If
        GetContainer = components
    End Function

    <System.Runtime.InteropServices.ComRegisterFunction> _
    Public Shared Sub AddinRegister(ByVal t As Type)
        ADXAddinModule.ADXRegister(t)
    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunction> _
    Public Shared Sub AddinUnregister(ByVal t As Type)
        ADXAddinModule.ADXUnregister(t)
    End Sub

    Public Overrides Sub UninstallControls()
        MyBase.UninstallControls()
    End Sub

#Region "AddinExpress Constructor"

    Public Sub New()
        outlookItemEvents = Nothing
        outlookDeletedItemEvents = Nothing
        outlookSentItemEvents = Nothing
        _gatheringStatistics = Nothing
        _offlineSendRoutine = Nothing
        _complianceSendRoutine = Nothing
        _reportItemsRoutine = Nothing
        _emailUploadRoutine = Nothing
        _sendReceiveEmailUploadRoutine = Nothing
        _clickedEmailUploadRoutine = Nothing
        _emailSyncRoutine = Nothing

        _defenderSkippedFolders = New HashSet(Of String)
        _deletedItemTracking = ""

        outboxFolderEntryID = String.Empty
        sentItemsFolderEntryID = String.Empty

        primaryAccountStoreEntryID = String.Empty
        deletedItemsFolderEntryID = String.Empty

        _mreStatisticsDaemon = New System.Threading.ManualResetEvent(False)
        _connectionRoutineEvent = New System.Threading.ManualResetEvent(False)
        _offlineSendStartedRoutineEvent = New System.Threading.ManualResetEvent(False)
        _complianceSendRoutineEvent = New System.Threading.ManualResetEvent(False)
        _reportItemsRoutineEvent = New System.Threading.ManualResetEvent(False)
        _emailSyncAutoResetEvent = New System.Threading.AutoResetEvent(False)

        inlineResponsesDictionary = New Dictionary(Of Integer, Outlook.MailItem)

        _buttonClickProcessing = False

        _defenderUpdatesCQ = New System.Collections.Concurrent.ConcurrentQueue(Of DefenderNotificationContext)
        _deletedItemsCQ = New System.Collections.Concurrent.ConcurrentQueue(Of DeletedItemsMessageContext)

        _backstageOpen = New List(Of IntPtr)()

        System.Net.ServicePointManager.DefaultConnectionLimit = 40


        Application.EnableVisualStyles()
        InitializeComponent()

        AddHandler Application.ThreadException, AddressOf Application_ThreadException
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomain_UnhandledException
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf CurrentDomain_AssemblyResolve
        AddHandler TaskScheduler.UnobservedTaskException, AddressOf TaskScheduler_UnobservedTaskException
    End Sub

#End Region

#Region "Exception Handling"

    Private Sub Application_ThreadException(sender As Object, e As System.Threading.ThreadExceptionEventArgs)
        If e IsNot Nothing Then
            Try
                If (e.Exception IsNot Nothing) Then
                    createLogEntry(LogEntryType.Error, String.Empty, "", e.Exception, "", "")
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.Fatal, "", "", ex, "", "")
            End Try
        End If

    End Sub

    Private Sub CurrentDomain_UnhandledException(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
        If e IsNot Nothing Then
            Dim ex As System.Exception = CType(e.ExceptionObject, System.Exception)
            Try
                If ex IsNot Nothing Then
                    createLogEntry(LogEntryType.Error, "", "", ex, "", "")
                End If
            Catch ex2 As Exception
                createLogEntry(LogEntryType.Fatal, "", "", ex2, "", "")
            End Try
        End If
    End Sub

    Private Function CurrentDomain_AssemblyResolve(sender As Object, e As ResolveEventArgs) As System.Reflection.Assembly
        Dim requestedName As System.Reflection.AssemblyName = New System.Reflection.AssemblyName(e.Name)
        Select Case requestedName.Name
            Case "System.Numerics.Vectors"
                Return GetType(System.Numerics.Vector).Assembly
            Case "System.Runtime.CompilerServices.Unsafe"
                Return GetType(System.Runtime.CompilerServices.Unsafe).Assembly
            Case "System.Buffers"
                Return GetType(System.Buffers.ArrayPool(Of String)).Assembly
            Case "System.ValueTuple"
                Return GetType(ValueTuple).Assembly
            Case Else
                Return Nothing
        End Select
    End Function

    Private Sub TaskScheduler_UnobservedTaskException(sender As Object, e As System.Threading.Tasks.UnobservedTaskExceptionEventArgs)
        If e IsNot Nothing Then
            e.SetObserved()
            If (e.Exception IsNot Nothing And e.Exception.InnerException IsNot Nothing) Then
                createLogEntry(LogEntryType.Error, "", "", e.Exception.InnerException, "", "")
            End If
        End If
    End Sub

#End Region

#Region "Zenbetra Properties"

    Public Shared ReadOnly Property CurrentInstance() As AddinModule
        Get
            Return CType(ADXAddinModule.CurrentInstance, AddinModule)
        End Get
    End Property

    Public ReadOnly Property OutlookApp() As Outlook._Application
        Get
            Return CType(Me.HostApplication, Outlook._Application)
        End Get
    End Property

    Public Shared ReadOnly Property TEmailStatusPoller() As IEmailStatusPoller
        Get
            If emailStatusPoller Is Nothing Then
                emailStatusPoller = New Zenbetra.Outlook.Filters.EmailStatusPoller(ZenbetraWebClient, My.LogManager.Remote, My.LogManager.Local, New EmailStatusDelegate(AddressOf EmailStatusPollerCallback), New KeepAliveDelegate(AddressOf KeepAlivePollerCallback), Settings.StatusPollInterval, Settings.StatusPollerThresholdBaseSize, Settings.StatusPollerThresholdRatio, AppMetrics.Instance)
            End If

            Return emailStatusPoller
        End Get
    End Property

#End Region

#Region "Shutdown"

    Private Sub AddinModule_AddinBeginShutdown(sender As Object, e As EventArgs) Handles MyBase.AddinBeginShutdown
        Try
            createLogEntry(LogEntryType.PerformanceStats, "BeginShutdown Event started.", "", Nothing, "", "")
            HandleShutdown()
        Catch ex As Exception
            ' ignore shutdown errors
        End Try
    End Sub

#End Region

#Region "GUI Items"

    Private Sub AddinModule_OnRibbonBeforeLoad(sender As Object, e As ADXRibbonBeforeLoadEventArgs) Handles MyBase.OnRibbonBeforeLoad
        Try
            e.Xml = ReplaceGetVisibleWithVisible(e.Xml, True, New ADXRibbonTab() {ZenmeTroSandbox_tab, AdxDefenderRibbonMailReadTab, AdxDefenderRibbonTab})
            OlConfidenceBtn = ConfidenceBtn
            OlupdateRulesBtn = updateRulesBtn
            OlCR_AI_updateBtn = CR_AI_updateBtn
            OlTestEmailBtnBtn = TestEmailBtn

            OlAISandboxGroupGrp = AISandboxGroup
            OlAIControlsGroupGrp = AIControlsGroup
            OlTab = ZenmeTroAI_tab
        Catch e1 As Exception
            createLogEntry(LogEntryType.Error, "general error", "", e1, "", "")
        End Try
    End Sub


#End Region

End Class
