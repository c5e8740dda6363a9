' Holds on/off switches that disable named parts of the add-in, and steps through numbered
' diagnostic stages that each turn on a different set of those switches. SetStage clears every
' switch through ResetFlags, sets the switches for one stage, and then calls
' AddinModule.CurrentInstance.ToggleOutlookEventSubscriptions. NextStage picks the next stage from
' CurrentStage, but only when OutlookSafeClosed is False, and clears that flag afterwards. It
' falls back to stage 0 once the UTC date reaches DiagnosticEndDate. StartAutomatedDiagnostics and
' ExtendDiagnosticPeriod set that date.
Imports Zenbetra.Common

Public Class DebuggingFlagsClass
    ''' <summary>
    ''' Default run length in days. StartAutomatedDiagnostics uses it when no day count is passed,
    ''' and ExtendDiagnosticPeriod always uses it.
    ''' </summary>
    Public Const DiagnosticPeriodInDays As Integer = 7
    Private _outlookSafeClosed As Boolean = False
    ''' <summary>
    ''' Until a start or extend call sets it, this holds Date's default minimum value, so
    ''' IsDiagnosticPeriodOver reports True.
    ''' </summary>
    Private _DiagnosticEndDate As Date
    Private _automatedDiagnosticMode As Boolean = False
    
    ''' <summary>
    ''' Stage 0 means no switch is set; SetStage and NextStage keep this in step with the public
    ''' switches below.
    ''' </summary>
    Private _currentStage As Integer = 0

    'Flags for Disabling Specific Parts of the Code
    'Sync
    Public NO_SYNCING As Boolean = False
    ''' <summary>
    ''' Stages 2 through 7 each set exactly one of the SYNC_NO_ switches. Stage 1 sets NO_SYNCING
    ''' instead, and stages 8 to 16 keep NO_SYNCING set while adding the other NO_ switches.
    ''' </summary>
    Public SYNC_NO_GET_STORE As Boolean = False
    Public SYNC_NO_MAPI_RUN As Boolean = False
    Public SYNC_NO_EXTRACT_DATA As Boolean = False
    Public SYNC_NO_RETRIEVE_ITEM As Boolean = False
    Public SYNC_NO_PROCESS_DATA As Boolean = False
    Public SYNC_NO_MARK_ITEMS As Boolean = False

    Public NO_STATS_MONITORING As Boolean = False

    Public NO_BACKGROUND_CHECK As Boolean = False

    Public NO_COMPLIANCE_ALERT As Boolean = False

    Public NO_ITEM_CONNECTION As Boolean = False

    Public NO_CONNECTION_MONITORING As Boolean = False

    Public NO_AUTOCOMPLETE As Boolean = False

    Public NO_REDIRECT_FOLDERS As Boolean = False

    Public NO_USER_ACCOUNT_DETAILS As Boolean = False
    Public NO_GET_ACCOUNT_FOLDERS As Boolean = False

    Public NO_DEFENDER_CHECK As Boolean = False
    Public NO_UPLOAD As Boolean = False
    Public NO_SKIPPED_FOLDERS As Boolean = False

    'Prevent Item Event Handlers and initializeation
    Public NO_ITEM_EVENTS_HANDLER_ADDED As Boolean = False
    Public NO_DELETED_ITEM_EVENTS_HANDLER_ADDED As Boolean = False
    Public NO_SENT_ITEM_EVENTS_HANDLER_ADDED As Boolean = False
    ''' <summary>
    ''' Stages 100 to 104 set these event switches. NextStage has no case for those numbers, so it
    ''' moves any of them straight to stage 0.
    ''' </summary>
    Public NO_ADX_OUTLOOK_EVENTS As Boolean = False


    Public Property DiagnosticEndDate As Date
        Get
            Return _DiagnosticEndDate
        End Get
        Set(value As Date)
            _DiagnosticEndDate = value
        End Set
    End Property

    ''' <summary>
    ''' NextStage reads this flag to keep the current stage in place, and clears it afterwards.
    ''' </summary>
    Public Property OutlookSafeClosed As Boolean
        Get
            Return _outlookSafeClosed
        End Get
        Set(value As Boolean)
            _outlookSafeClosed = value
        End Set
    End Property

    Public Property AutomatedDiagnosticMode As Boolean
        Get
            Return _automatedDiagnosticMode
        End Get
        Set(value As Boolean)
            _automatedDiagnosticMode = value
        End Set
    End Property

    Public Property CurrentStage As Integer
        Get
            Return _currentStage
        End Get
        Set(value As Integer)
            _currentStage = value
        End Set
    End Property

    ''' <summary>
    ''' Clears every switch, automated mode and the stage by writing the fields directly, without
    ''' calling ToggleOutlookEventSubscriptions. DiagnosticEndDate and OutlookSafeClosed keep their
    ''' values.
    ''' </summary>
    Public Sub resetCachedFlags()
        NO_REDIRECT_FOLDERS = False
        NO_STATS_MONITORING = False
        NO_BACKGROUND_CHECK = False
        NO_COMPLIANCE_ALERT = False
        NO_CONNECTION_MONITORING = False
        NO_ITEM_CONNECTION = False
        NO_AUTOCOMPLETE = False
        NO_USER_ACCOUNT_DETAILS = False
        NO_GET_ACCOUNT_FOLDERS = False

        NO_SYNCING = False
        SYNC_NO_GET_STORE = False
        SYNC_NO_MAPI_RUN = False
        SYNC_NO_EXTRACT_DATA = False
        SYNC_NO_RETRIEVE_ITEM = False
        SYNC_NO_PROCESS_DATA = False
        SYNC_NO_MARK_ITEMS = False

        NO_DEFENDER_CHECK = False
        NO_UPLOAD = False
        NO_SKIPPED_FOLDERS = False

        NO_ITEM_EVENTS_HANDLER_ADDED = False
        NO_DELETED_ITEM_EVENTS_HANDLER_ADDED = False
        NO_SENT_ITEM_EVENTS_HANDLER_ADDED = False
        NO_ADX_OUTLOOK_EVENTS = False

        _automatedDiagnosticMode = False
        _currentStage = 0
    End Sub

    ''' <summary>
    ''' Every call starts from all switches clear, so switches set by an earlier stage never carry
    ''' over into the new one.
    ''' </summary>
    Public Sub SetStage(stage As Integer)
        ResetFlags()

        CurrentStage = stage
        ' Stages 8 to 16 build on each other: each sets the previous stage's switches plus one
        ' more, so stage 8 sets two switches and stage 16 sets ten.
        Select Case stage
            Case 0
                ' Stage 0 sets no switch, but it also turns automated mode off.
                AutomatedDiagnosticMode = False
            Case 1
                NO_SYNCING = True
            Case 2
                SYNC_NO_MARK_ITEMS = True
            Case 3
                SYNC_NO_PROCESS_DATA = True
            Case 4
                SYNC_NO_EXTRACT_DATA = True
            Case 5
                SYNC_NO_RETRIEVE_ITEM = True
            Case 6
                SYNC_NO_MAPI_RUN = True
            Case 7
                SYNC_NO_GET_STORE = True
            Case 8
                NO_SYNCING = True
                NO_STATS_MONITORING = True
            Case 9
                NO_SYNCING = True
                NO_STATS_MONITORING = True
                NO_BACKGROUND_CHECK = True
            Case 10
                NO_SYNCING = True
                NO_STATS_MONITORING = True
                NO_BACKGROUND_CHECK = True
                NO_COMPLIANCE_ALERT = True
            Case 11
                NO_SYNCING = True
                NO_STATS_MONITORING = True
                NO_BACKGROUND_CHECK = True
                NO_COMPLIANCE_ALERT = True
                NO_CONNECTION_MONITORING = True
            Case 12
                NO_SYNCING = True
                NO_STATS_MONITORING = True
                NO_BACKGROUND_CHECK = True
                NO_COMPLIANCE_ALERT = True
                NO_CONNECTION_MONITORING = True
                NO_ITEM_CONNECTION = True
            Case 13
                NO_SYNCING = True
                NO_STATS_MONITORING = True
                NO_BACKGROUND_CHECK = True
                NO_COMPLIANCE_ALERT = True
                NO_CONNECTION_MONITORING = True
                NO_ITEM_CONNECTION = True
                NO_AUTOCOMPLETE = True
            Case 14
                NO_SYNCING = True
                NO_STATS_MONITORING = True
                NO_BACKGROUND_CHECK = True
                NO_COMPLIANCE_ALERT = True
                NO_CONNECTION_MONITORING = True
                NO_ITEM_CONNECTION = True
                NO_AUTOCOMPLETE = True
                NO_REDIRECT_FOLDERS = True
            Case 15
                NO_SYNCING = True
                NO_STATS_MONITORING = True
                NO_BACKGROUND_CHECK = True
                NO_COMPLIANCE_ALERT = True
                NO_CONNECTION_MONITORING = True
                NO_ITEM_CONNECTION = True
                NO_AUTOCOMPLETE = True
                NO_REDIRECT_FOLDERS = True
                NO_USER_ACCOUNT_DETAILS = True
            Case 16
                NO_SYNCING = True
                NO_STATS_MONITORING = True
                NO_BACKGROUND_CHECK = True
                NO_COMPLIANCE_ALERT = True
                NO_CONNECTION_MONITORING = True
                NO_ITEM_CONNECTION = True
                NO_AUTOCOMPLETE = True
                NO_USER_ACCOUNT_DETAILS = True
                NO_REDIRECT_FOLDERS = True
                NO_GET_ACCOUNT_FOLDERS = True
            Case 17
                NO_DEFENDER_CHECK = True
            Case 18
                NO_UPLOAD = True
            Case 19
                NO_SKIPPED_FOLDERS = True

            Case 100
                NO_ITEM_EVENTS_HANDLER_ADDED = True
                NO_DELETED_ITEM_EVENTS_HANDLER_ADDED = True
                NO_SENT_ITEM_EVENTS_HANDLER_ADDED = True
            Case 101
                NO_ITEM_EVENTS_HANDLER_ADDED = True
            Case 102
                NO_DELETED_ITEM_EVENTS_HANDLER_ADDED = True
            Case 103
                NO_SENT_ITEM_EVENTS_HANDLER_ADDED = True
            Case 104
                NO_ADX_OUTLOOK_EVENTS = True
            Case Else
                ' An unknown number such as 50 leaves every switch clear, as ResetFlags left them,
                ' and records stage 0.
                CurrentStage = 0
        End Select

        ' Runs once the switches are final. Together with the call inside ResetFlags,
        ' ToggleOutlookEventSubscriptions runs twice per SetStage: first with all switches clear,
        ' then with the stage's switches set.
        AddinModule.CurrentInstance.ToggleOutlookEventSubscriptions()
    End Sub

    ''' <summary>
    ''' Clears only the switches. CurrentStage, automated mode, the end date and OutlookSafeClosed
    ''' are left untouched.
    ''' </summary>
    Private Sub ResetFlags()
        NO_SYNCING = False
        SYNC_NO_GET_STORE = False
        SYNC_NO_MAPI_RUN = False
        SYNC_NO_EXTRACT_DATA = False
        SYNC_NO_RETRIEVE_ITEM = False
        SYNC_NO_PROCESS_DATA = False
        SYNC_NO_MARK_ITEMS = False

        NO_STATS_MONITORING = False

        NO_BACKGROUND_CHECK = False

        NO_COMPLIANCE_ALERT = False

        NO_ITEM_CONNECTION = False

        NO_CONNECTION_MONITORING = False

        NO_AUTOCOMPLETE = False

        NO_USER_ACCOUNT_DETAILS = False

        NO_REDIRECT_FOLDERS = False

        NO_GET_ACCOUNT_FOLDERS = False

        NO_DEFENDER_CHECK = False
        NO_UPLOAD = False
        NO_SKIPPED_FOLDERS = False

        NO_ITEM_EVENTS_HANDLER_ADDED = False
        NO_DELETED_ITEM_EVENTS_HANDLER_ADDED = False
        NO_SENT_ITEM_EVENTS_HANDLER_ADDED = False
        NO_ADX_OUTLOOK_EVENTS = False

        AddinModule.CurrentInstance.ToggleOutlookEventSubscriptions()
    End Sub

    Public Sub NextStage()
        ' There are two chains. Stages 2 through 7 run in order and then go to 0; stage 1 jumps to
        ' 8, then 8 through 19 run in order and then go to 0. If OutlookSafeClosed is True, the
        ' stage stays as it is.
        Select Case CurrentStage
            Case 1
                If Not OutlookSafeClosed Then
                    SetStage(8)
                End If
            Case 2
                If Not OutlookSafeClosed Then
                    SetStage(3)
                End If
            Case 3
                If Not OutlookSafeClosed Then
                    SetStage(4)
                End If
            Case 4
                If Not OutlookSafeClosed Then
                    SetStage(5)
                End If
            Case 5
                If Not OutlookSafeClosed Then
                    SetStage(6)
                End If
            Case 6
                If Not OutlookSafeClosed Then
                    SetStage(7)
                End If
            Case 7
                If Not OutlookSafeClosed Then
                    SetStage(0)
                End If
            Case 8
                If Not OutlookSafeClosed Then
                    SetStage(9)
                End If
            Case 9
                If Not OutlookSafeClosed Then
                    SetStage(10)
                End If
            Case 10
                If Not OutlookSafeClosed Then
                    SetStage(11)
                End If
            Case 11
                If Not OutlookSafeClosed Then
                    SetStage(12)
                End If
            Case 12
                If Not OutlookSafeClosed Then
                    SetStage(13)
                End If
            Case 13
                If Not OutlookSafeClosed Then
                    SetStage(14)
                End If
            Case 14
                If Not OutlookSafeClosed Then
                    SetStage(15)
                End If
            Case 15
                If Not OutlookSafeClosed Then
                    SetStage(16)
                End If
            Case 16
                If Not OutlookSafeClosed Then
                    SetStage(17)
                End If
            Case 17
                If Not OutlookSafeClosed Then
                    SetStage(18)
                End If
            Case 18
                If Not OutlookSafeClosed Then
                    SetStage(19)
                End If
            Case 19
                If Not OutlookSafeClosed Then
                    SetStage(0)
                End If
            Case Else
                ' Stage 0, stages 100 to 104 and any other number go to stage 0, whatever
                ' OutlookSafeClosed holds.
                SetStage(0)
        End Select

        ' Cleared on every call, so a True value holds the stage for one call only.
        ResetSafeCloseFlag()
        ' Checked after the move, so an expired period overrides it. For example, from stage 5 on
        ' the end date, SetStage(6) runs and then SetStage(0) runs.
        If (IsDiagnosticPeriodOver()) Then
            AutomatedDiagnosticMode = False
            SetStage(0)
        End If
    End Sub

    Public Function IsDiagnosticPeriodOver() As Boolean
        ' Compares dates without their time part. With an end date of the 10th at 23:00 UTC, any
        ' moment on the 10th already counts as over.
        Return Date.UtcNow.Date >= DiagnosticEndDate.Date
    End Function

    Public Sub ExtendDiagnosticPeriod()
        ' Counts seven days from now rather than from the old end date, and does not change
        ' AutomatedDiagnosticMode.
        DiagnosticEndDate = Date.UtcNow.AddDays(DiagnosticPeriodInDays)
    End Sub

    Public Sub ResetSafeCloseFlag()
        OutlookSafeClosed = False
    End Sub

    ''' <summary>
    ''' Turns automated mode on and sets the end date, but leaves the current stage and switches as
    ''' they are.
    ''' </summary>
    Public Sub StartAutomatedDiagnostics(Optional dayLimit As Integer = DiagnosticPeriodInDays)
        AutomatedDiagnosticMode = True

        ' Caps the run at 30 days: 45 gives 30 and the default gives 7. Zero or a negative limit
        ' gives an end date of today or earlier, so IsDiagnosticPeriodOver returns True at once.
        DiagnosticEndDate = Date.UtcNow.AddDays(Math.Min(dayLimit, 30))
    End Sub

End Class
