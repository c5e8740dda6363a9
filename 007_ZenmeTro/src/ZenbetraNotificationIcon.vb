' Keeps a single tray icon for the add-in, with Support and About menu entries, behind a lazily
' created singleton. Instance and InitialiseIcon create the NotifyIcon on demand, but only when an
' explorer object exists with at least one window and the disable flag is not "true". A shared
' lock guards creation, balloon notifications and removal. Removing or disposing drops only the
' icon, so a later Instance call builds a fresh icon on the same singleton.
Imports Zenbetra.Common.Logging

Public NotInheritable Class ZenbetraNotificationIcon
  Implements IDisposable

  Private Shared WithEvents _icon As NotifyIcon
  ''' <summary>
  ''' ExecutionAndPublication ensures that concurrent first calls construct exactly one instance.
  ''' </summary>
  Private Shared ReadOnly _instance As Lazy(Of ZenbetraNotificationIcon) = New Lazy(Of ZenbetraNotificationIcon)(AddressOf Initialise, System.Threading.LazyThreadSafetyMode.ExecutionAndPublication)
  Private Shared ReadOnly _iconLock As Object = New Object()

  Public Shared ReadOnly Property Instance As ZenbetraNotificationIcon
    Get
      ' The icon is attempted before the singleton is returned, but the singleton comes back even
      ' when creation is refused or fails; Notify then does nothing.
      If _icon Is Nothing Then InitialiseIcon()
      Return _instance.Value
    End Get
  End Property

  Public Shared Function InitialiseIcon() As Boolean
    Try
      ' Double-checked: the unlocked test skips the lock once an icon exists, and the locked test
      ' stops two threads from both creating one.
      If _icon Is Nothing Then
        SyncLock _iconLock
          If _icon Is Nothing AndAlso IsAllowedToCreateIcon() Then CreateNotificationIconUnsafe()
        End SyncLock
      End If
    Catch ex As Exception
      createLogEntry(LogEntryType.Information, "Error on initialising the tray icon", "", ex, "", "")
    End Try
    ' Returns whether an icon now exists; exceptions are logged at information level and
    ' swallowed.
    Return _icon IsNot Nothing
  End Function

  Private Shared Function IsAllowedToCreateIcon() As Boolean
    Dim explorerNotNothing = explorer IsNot Nothing    ' If user logged out (or something) the explorer object is nothing
    Dim windowCount = COMHelper.GetExplorersCount()
    createLogEntry(LogEntryType.Information, $"Is there an explorer window: {explorerNotNothing}, count: {windowCount}", "", Nothing, "", "")
    createLogEntry(LogEntryType.Information, $"Value of disable icon in registry: {CR_DisableIcon}", "", Nothing, "", "")
    If explorerNotNothing AndAlso windowCount > 0 Then
      ' AndAlso binds tighter than Or, so the icon is allowed unless the flag equals "true"
      ' ignoring case. Nothing, blank or "false" allow it, "TRUE" blocks it, and " true " with
      ' spaces still allows it.
      Return String.IsNullOrWhiteSpace(CR_DisableIcon) Or CR_DisableIcon IsNot Nothing AndAlso Not CR_DisableIcon.ToLower().Equals("true", StringComparison.InvariantCulture)
    End If
    Return False
  End Function

  ''' <summary>
  ''' Does no locking itself; its only caller, InitialiseIcon, holds _iconLock.
  ''' </summary>
  Private Shared Sub CreateNotificationIconUnsafe()
    _icon = New NotifyIcon()
    _icon.Icon = My.Resources.transparent
    _icon.Visible = True
    _icon.Text = "Zenbetra"
    _icon.ContextMenu = CreateContextMenu()
  End Sub

  Private Shared Function CreateContextMenu() As ContextMenu
    Dim contextMenu = New ContextMenu()
    Dim menuItemSupport As MenuItem = New MenuItem("Support")
    Dim menuItemAbout As MenuItem = New MenuItem("About")
    AddHandler menuItemSupport.Click, New EventHandler(AddressOf menuItemSupport_Click)
    AddHandler menuItemAbout.Click, New EventHandler(AddressOf menuItemAbout_Click)
    contextMenu.MenuItems.Add(menuItemSupport)
    contextMenu.MenuItems.Add(menuItemAbout)
    Return contextMenu
  End Function

  Private Shared Sub menuItemSupport_Click(sender As Object, e As EventArgs)
    Try
      ' Exceptions are logged here rather than left to escape the menu's Click event.
      ShowSupportForm()
    Catch ex As Exception
      createLogEntry(LogEntryType.Error, "Error on opening the support form", "", ex, "", "")
    End Try
  End Sub

  Private Shared Sub menuItemAbout_Click(sender As Object, e As EventArgs)
    ZenbetraMessageBox($"Zenbetra for Outlook{vbCrLf}Version {versionID}", MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "About Zenbetra")
  End Sub

  Public Sub Notify(title As String, contents As String, upTimeMS As Integer)
    ' The lock keeps RemoveIcon from disposing the icon mid-call. With no icon, the balloon is
    ' skipped but the debug entry is still written.
    SyncLock _iconLock
      _icon?.ShowBalloonTip(upTimeMS, title, contents, ToolTipIcon.Info)
      createLogEntry(LogEntryType.Debug, $"Showing tooltip for {upTimeMS}ms with content of {contents}, _icon not null: {_icon IsNot Nothing}", "", Nothing, "", "")
    End SyncLock
  End Sub

  Private Shared Function Initialise() As ZenbetraNotificationIcon
    Return New ZenbetraNotificationIcon()
  End Function

  Public Function RemoveIcon() As Boolean
    SyncLock _iconLock
      ' After the icon is cleared, InitialiseIcon or Instance may create a new one; the result is
      ' always True.
      _icon?.Dispose()
      _icon = Nothing
      Return True
    End SyncLock
  End Function

  Private Sub New()
    ' Prevents construction outside of Instance, as this is a singleton
  End Sub

  Private Sub Dispose(disposing As Boolean)
    createLogEntry(LogEntryType.Warning, "Dispose called. Disposing", disposing, Nothing, "", "")
    ' Only the icon is removed; _instance keeps this object, so Instance afterwards returns it
    ' again with a new icon.
    If disposing Then RemoveIcon()
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Me.Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
End Class
