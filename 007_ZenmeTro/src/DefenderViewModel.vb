' View model for a panel that is bound to one Outlook item and its email status. It raises
' PropertyChanged when either value is set, and it exposes three relay commands that are created
' lazily. The response command hands a clicked panel button and the item to the add-in module's
' trigger handler. The expand command reports an expand event to the web service, keyed by the
' status id. The collapse command only logs. Status must be set before the expand command runs.
' Nearly every member also writes an Info log entry.
Imports System.Net.Http
Imports AddinExpress.MSO
Imports NLog
Imports OutlookUtils
Imports Zenbetra.API
Imports Zenbetra.API.Model.Scribe.V1.Emails
Imports Zenbetra.API.Model.Scribe.V1.Emails.Feedback
Imports Zenbetra.API.Model.Scribe.V1.Emails.Status
Imports Logger = Zenbetra.Common.Logging.Logger
Imports LogEntryType = Zenbetra.Common.Logging.LogEntryType
Imports Zenbetra.Common.Logging

Public Class DefenderViewModel : Inherits BaseViewModel

    ''' <summary>
    ''' The item is held untyped and is passed on unchanged to the add-in module's button trigger
    ''' handler.
    ''' </summary>
    Private _item As Object = Nothing
    ''' <summary>
    ''' Its Id identifies the email whenever feedback is submitted from this panel.
    ''' </summary>
    Private _status As EmailStatus = Nothing


    Public Sub New()
        createLogEntry(LogEntryType.Info, "DefenderViewModel Created", "", Nothing, "", "")
    End Sub

    Public Sub New(ByVal item As Object)
        ' Assigning through the property rather than the field also raises PropertyChanged for
        ' Item.
        Me.Item = item
        createLogEntry(LogEntryType.Info, "DefenderViewModel Created", "", Nothing, "", "")
    End Sub

    Public Property Item As Object
        Get
            createLogEntry(LogEntryType.Info, "Item Getter", "", Nothing, "", "")
            Return _item
        End Get
        Set(ByVal value As Object)
            _item = value
            RaisePropertyChanged("Item")
            createLogEntry(LogEntryType.Info, "Item Setter", "", Nothing, "", "")
        End Set
    End Property

    Public Property Status As EmailStatus
        Get
            createLogEntry(LogEntryType.Info, "Status Getter", "", Nothing, "", "")
            Return _status
        End Get
        Set(ByVal value As EmailStatus)
            _status = value
            RaisePropertyChanged("Status")
            createLogEntry(LogEntryType.Info, "Status Setter", "", Nothing, "", "")
        End Set
    End Property

    Private _userResponse As System.Windows.Input.ICommand
    Public Property UserResponseCommand As System.Windows.Input.ICommand
        Get
            ' The command is created on first read. If it is set to Nothing, the next read builds
            ' a fresh RelayCommand wired to the same methods.
            If _userResponse Is Nothing Then
                _userResponse = New RelayCommand(AddressOf CanResponse, AddressOf DoResponse)
            End If
            createLogEntry(LogEntryType.Info, "UserResponseCommand Getter", "", Nothing, "", "")
            Return _userResponse
        End Get
        Set(ByVal value As System.Windows.Input.ICommand)
            _userResponse = value
            createLogEntry(LogEntryType.Info, "UserResponseCommand Setter", "", Nothing, "", "")
        End Set
    End Property

    Private Function CanResponse(ByVal parameter As Object) As Boolean

        createLogEntry(LogEntryType.Info, "CanResponse Finished", "", Nothing, "", "")
        ' The command is always enabled, and the parameter is ignored.
        Return True

    End Function

    Private Sub DoResponse(ByVal parameter As Object)
        ' CType passes Nothing through as Nothing, which the check below skips. A non-Nothing
        ' parameter of another type throws InvalidCastException.
        Dim button = CType(parameter, PanelButton)
        If (button IsNot Nothing) Then
            Dim instance = CType(ADXAddinModule.CurrentInstance, AddinModule)
            ' This call is made without Await, so the method goes on to its log entry once the
            ' call returns control.
            instance.HandleButtonTriggerActionsAsync(button, Me.Item)
        End If
        createLogEntry(LogEntryType.Info, "DoResponse  Finished", "", Nothing, "", "")
    End Sub


    Private _expanded As System.Windows.Input.ICommand
    Public Property ExpandedCommand As System.Windows.Input.ICommand
        Get
            If _expanded Is Nothing Then
                _expanded = New RelayCommand(AddressOf CanExpandResponse, AddressOf DoExpandResponse)
            End If
            createLogEntry(LogEntryType.Info, "UserResponseCommand Getter", "", Nothing, "", "")
            Return _expanded
        End Get
        Set(ByVal value As System.Windows.Input.ICommand)
            _expanded = value
            createLogEntry(LogEntryType.Info, "UserResponseCommand Setter", "", Nothing, "", "")
        End Set
    End Property

    Private Function CanExpandResponse(ByVal parameter As Object) As Boolean

        createLogEntry(LogEntryType.Info, "CanResponse Finished", "", Nothing, "", "")
        Return True

    End Function

    Private _collapsed As System.Windows.Input.ICommand
    Public Property CollapsedCommand As System.Windows.Input.ICommand
        Get
            If _collapsed Is Nothing Then
                _collapsed = New RelayCommand(AddressOf CanCollapseResponse, AddressOf DoCollapseResponse)
            End If
            createLogEntry(LogEntryType.Info, "UserResponseCommand Getter", "", Nothing, "", "")
            Return _collapsed
        End Get
        Set(ByVal value As System.Windows.Input.ICommand)
            _collapsed = value
            createLogEntry(LogEntryType.Info, "UserResponseCommand Setter", "", Nothing, "", "")
        End Set
    End Property

    Private Function CanCollapseResponse(ByVal parameter As Object) As Boolean

        createLogEntry(LogEntryType.Info, "CanResponse Finished", "", Nothing, "", "")
        Return True

    End Function

    ''' <summary>
    ''' Collapsing sends no feedback to the web service; it only records a log entry.
    ''' </summary>
    Private Sub DoCollapseResponse(ByVal parameter As Object)
        createLogEntry(LogEntryType.Info, "DoResponse  Finished", "", Nothing, "", "")
    End Sub


    ''' <summary>
    ''' This is an Async Sub, so nothing can await it or observe its exceptions. The Try block is
    ''' what keeps failures from escaping.
    ''' </summary>
    Private Async Sub DoExpandResponse(ByVal parameter As Object)
        createLogEntry(LogEntryType.Info, "DoResponse  Finished", "", Nothing, "", "")
        Try
            ' UserName comes from the base view model. If Status is Nothing, reading Status.Id
            ' throws, and the Catch logs the exception.
            Dim response = Await AddinModule.ZenbetraWebClient.SubmitUserEmailFeedbackAsync(UserName, Me.Status.Id, EmailUpdateType.ExpandPanel, AddressOf AddinModule.FeedbackValidator)
            ' An unsuccessful response is logged as an error with the status id. No retry is
            ' attempted.
            If response.IsSuccessful Then
                createLogEntry(LogEntryType.Success, "Reported email as expanded", Me.Status.Id, Nothing, "", "")
            Else
                createLogEntry(LogEntryType.Error, "Failed to report email as expanded", Me.Status.Id, Nothing, "", "")
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "", "", ex, "", "")
        End Try
    End Sub

End Class
