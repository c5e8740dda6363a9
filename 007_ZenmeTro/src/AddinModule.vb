' Declares the shared and per-instance state of an Add-in Express Outlook add-in module: ribbon
' tabs, groups and buttons, backstage commands, Outlook event sinks, background threads with the
' reset events that pace them, concurrent queues, and the entry IDs of key mail folders.
' Class-level (Shared) members hold a single API client, its connection settings, a new-mail
' counter definition, a status poller and an upload worker, so every instance and thread reaches
' the same objects. The API client is built from TapiConfig on first access, so the token, domain,
' user name and version must be set before that first read.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Resources
Imports App.Metrics
Imports App.Metrics.Formatters.Ascii
Imports Zenbetra.API
Imports Zenbetra.Outlook.Filters
Imports ElveNix
Imports Zenbetra.Common
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports office = Microsoft.Office.Core
Imports AddinExpress.MSO
Imports AddinExpress.OL

''' <summary>
'''   Add-in Express Add-in Module
''' </summary>
<GuidAttribute("9F123C70-17D2-44AE-A27C-306DD22CDF15"), ProgIdAttribute("aaZenbetra.AddinModule")>
Partial Public Class AddinModule
    Inherits ADXAddinModule

    ''' <summary>
    ''' Because these fields are declared WithEvents, any handler bound to them with a Handles
    ''' clause is attached when the field is assigned and detached when it is replaced or set to
    ''' Nothing.
    ''' </summary>
    Friend WithEvents adxOutlookEvents As ADXOutlookAppEvents
    Friend WithEvents ZenmeTroAI_tab As ADXRibbonTab
    Friend WithEvents AIControlsGroup As ADXRibbonGroup
    Friend WithEvents ConfidenceBtn As ADXRibbonButton
    Friend WithEvents ImageList1 As ImageList
    Friend WithEvents updateRulesBtn As ADXRibbonButton
    Friend WithEvents CR_AI_updateBtn As ADXRibbonButton
    Private WithEvents ZenmeTroSandbox_tab As ADXRibbonTab
    Friend WithEvents AISandboxGroup As ADXRibbonGroup
    Friend WithEvents TestEmailBtn As ADXRibbonButton
    Friend WithEvents EnableSendingCbx As ADXRibbonCheckBox
    Friend WithEvents inspectorController As OutlookUtils.RichEditController
    Public outlookItemEvents As OutlookItemEventsClass
    Public outlookDeletedItemEvents As OutlookDeletedItemsEventsClass
    Public outlookSentItemEvents As OutlookSentItemsEventsClass
    Private _gatheringStatistics As System.Threading.Thread
    Private _offlineSendRoutine As System.Threading.Thread
    Private _complianceSendRoutine As System.Threading.Thread
    Private _reportItemsRoutine As System.Threading.Thread
    Private _emailUploadRoutine As System.Threading.Thread
    Private _sendReceiveEmailUploadRoutine As System.Threading.Thread
    Private _clickedEmailUploadRoutine As System.Threading.Thread
    Private _emailSyncRoutine As System.Threading.Thread
    Private WithEvents AdxBackstageView As ADXBackstageView
    ' Backstage Custom commands
    Friend WithEvents AdxBackstageFastCommandButtonExit As ADXBackstageFastCommandButton
    Friend WithEvents AdxBackstageFastCommandButtonCustomExit As ADXBackstageFastCommandButton
    Private WithEvents AdxOlFormsManager As ADXOlFormsManager
    Friend WithEvents AdxOlFormsCollectionItem As ADXOlFormsCollectionItem

    Private WithEvents AdxDefenderRibbonTab As ADXRibbonTab
    Friend WithEvents AdxDefenderRibbonExplorerGroup As ADXRibbonGroup

    Private Shared _zenbetraWebClient As Zenbetra.API.ApiClient
    Private Shared _tapiConfig As Zenbetra.API.ITapiConfig

    ''' <summary>
    ''' The client is created only on the first read, from TapiConfig and AppMetrics.Instance, and
    ''' is then cached in the Shared field, so later reads return that same instance.
    ''' </summary>
    Public Shared ReadOnly Property ZenbetraWebClient() As Zenbetra.API.ApiClient
        Get
            If _zenbetraWebClient Is Nothing Then
                _zenbetraWebClient = New Zenbetra.API.ApiClient(TapiConfig, AppMetrics.Instance)
            End If
            Return _zenbetraWebClient
        End Get
    End Property

    ''' <summary>
    ''' When _tapiConfig is set it is returned as is; otherwise each read builds a new TAPIConfig
    ''' from the current CR_Token, CR_Domain, UserName and versionID, with Client fixed to
    ''' "outlook". Nothing in this getter stores the result.
    ''' </summary>
    Public Shared ReadOnly Property TapiConfig As Zenbetra.API.ITapiConfig
        Get
            If _tapiConfig IsNot Nothing Then Return _tapiConfig
            Return New Zenbetra.API.TAPIConfig() With {
                .ApiToken = CR_Token,
                .BaseAddress = CR_Domain,
                .Username = UserName,
                .Client = "outlook",
                .ClientVersion = versionID
            }
        End Get
    End Property

    ''' <summary>
    ''' Holds only the options (name "New Email Count", unit Items). Because it is Shared, every use
    ''' refers to the same named counter.
    ''' </summary>
    Public Shared NewMailCounter As New App.Metrics.Counter.CounterOptions() With {.Name = "New Email Count", .MeasurementUnit = App.Metrics.Unit.Items}

    ''' <summary>
    ''' Starts as Nothing, so its handlers are not bound until a poller is assigned to this field.
    ''' </summary>
    Private Shared WithEvents emailStatusPoller As Zenbetra.Outlook.Filters.IEmailStatusPoller = Nothing

    Private WithEvents AdxDefenderRibbonMailReadTab As ADXRibbonTab
    Friend WithEvents AdxDefenderMailReadRibbonGroup As ADXRibbonGroup

    Private components As System.ComponentModel.IContainer

    Private _defenderSkippedFolders As HashSet(Of String)

    Private Shared _mapiLogonRan As Object
    Private Shared MapiLogonCompleteSemaphore As System.Threading.SemaphoreSlim
    Public _deletedItemTracking As String
    Public outboxFolderEntryID As String
    Public sentItemsFolderEntryID As String
    Public primaryAccountStoreEntryID As String
    Public deletedItemsFolderEntryID As String
    Private Shared _primaryStoreId As String = String.Empty

    ''' <summary>
    ''' A ManualResetEvent stays signaled until Reset is called and releases every waiting thread.
    ''' The AutoResetEvent below lets one waiter through and then resets itself.
    ''' </summary>
    Private _mreStatisticsDaemon As System.Threading.ManualResetEvent
    Private _connectionRoutineEvent As System.Threading.ManualResetEvent
    Private _offlineSendStartedRoutineEvent As System.Threading.ManualResetEvent
    Private _complianceSendRoutineEvent As System.Threading.ManualResetEvent
    Private _reportItemsRoutineEvent As System.Threading.ManualResetEvent
    Private _emailSyncAutoResetEvent As System.Threading.AutoResetEvent
    Public inlineResponsesDictionary As Dictionary(Of Integer, Outlook.MailItem)

    Private _buttonClickProcessing As Boolean
    ''' <summary>
    ''' ConcurrentQueue allows one thread to enqueue while another dequeues without an external
    ''' lock.
    ''' </summary>
    Private _defenderUpdatesCQ As ConcurrentQueue(Of DefenderNotificationContext)
    Private _deletedItemsCQ As ConcurrentQueue(Of DeletedItemsMessageContext)

    Private Shared sendReceiveEmailUploadCQ As SendReceiveEmailWorker = Nothing
    ''' <summary>
    ''' Lazy delays building the ClickedEmailWorker until .Value is first read. Its default
    ''' thread-safety mode creates only one instance, even when several threads read it at the same
    ''' moment.
    ''' </summary>
    Private Shared ReadOnly clickedEmailUploadCQ As New Lazy(Of ClickedEmailWorker)(
        Function()
            Return New ClickedEmailWorker(True)
        End Function)

#Region "Vars"
    Private _backstageOpen As List(Of IntPtr)

#End Region
End Class
