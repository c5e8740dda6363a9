' Shared helpers for an Outlook add-in: building dotted tracking IDs, routing outgoing mail and
' meeting items at send time, reading the machine GUID from the registry, showing modal WPF
' dialogs owned by the active Outlook window, decoding binary activity timings, and writing
' environment details to the log. Each send handler takes the item and the ByRef cancel flag. The
' first two handlers check for an open explorer. With one open, they tag the item with the machine
' GUID, move it to a hidden folder and cancel the send. Otherwise, and always in the two Live
' handlers, the item is wrapped as a Redemption RDO object and passed with the same cancel flag to
' MultithreadedChecker.CheckEmail. The machine GUID is cached in MAPIManager.Context, which all
' handlers share, and is read from the registry again only while that cache is blank. The message
' functions build a view model, show it through DisplayWpfWindow, which blocks until the dialog
' closes, and only then read the result.
Imports System.IO
Imports System.Net.Mail
Imports Microsoft.VisualBasic.Devices
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Interop
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports MAPI = Zenbetra.MAPI
Imports Zenbetra.Common.Logging
Imports Zenbetra.Common.Windows
Imports Zenbetra.Outlook.Filters
Imports Zenbetra.Outlook.WPF
Imports Zenbetra.Outlook.WPF.Enums
Imports Zenbetra.Outlook.WPF.ViewModels
Imports Zenbetra.Outlook.WPF.Views
Imports Zenbetra.Outlook.DB

Public Class Helper

    ''' <summary>
    ''' Replaces every occurrence of the CR_Token value with a fixed placeholder so text containing
    ''' it can be logged; value must not be Nothing because Replace is called on it directly.
    ''' </summary>
    Public Shared Function HideApiToken(value As String) As String
        Return value.Replace(CR_Token, "<token value not visible in logs>")
    End Function

    ''' <summary>
    ''' either generates a new TS-tracking-ID or increments the tracking ID.
    ''' </summary>
    ''' <param name="existingID">The tracking ID that is present already (maybe empty or null)</param>
    ''' <param name="increment">The boolean flag that indicates the increment of the ID</param>
    ''' <returns>Newly generated or incremnted tracking ID.</returns>
    Public Shared Function GetNewTrackingID(existingID As String, Optional increment As Boolean = True) As String
        Dim result As String = String.Empty

        Try
            'generate a new one
            If String.IsNullOrWhiteSpace(existingID) Then
                ' A blank, whitespace-only or Nothing ID starts a new series at iteration 0. GUID
                ' text has hyphens but no dots, so a later split on "." yields exactly the GUID
                ' and the counter.
                result = Guid.NewGuid().ToString() & ".0"
            Else
                'increment the flag
                result = existingID

                ' With increment False the existing ID comes back unchanged.
                If increment Then
                    Dim IdSplitOnDot() = existingID.Split({"."c})
                    Dim IterationNumber As Integer = 0

                    ' TryParse writes 0 into IterationNumber when it fails. So "abc.3" gives
                    ' "abc.4", "abc" with no dot gives "abc.0", and "abc.x" gives "abc.0".
                    ' "abc.3.7" gives "abc.4" because only the first two parts are used.
                    If IdSplitOnDot.Length > 1 AndAlso Integer.TryParse(IdSplitOnDot(1), IterationNumber) Then
                        IterationNumber += 1
                    End If

                    result = String.Format("{0}.{1}", IdSplitOnDot(0), IterationNumber)
                End If
            End If
        Catch ex As Exception
            ' On an exception the value reached so far is returned: the existing ID once it has
            ' been copied, otherwise an empty string.
            My.LogManager.Local.Error(ex, "Error when a new TS-tracking-ID is generated.")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the new TS-tracking-ID by incrementing the incoming tracking ID.
    ''' </summary>
    ''' <param name="existingID">The original ID that needed to be incremented</param>
    ''' <param name="increment">To indicate if the existing ID needs to be incremented or not.</param>
    Public Shared Function GetNewTrackingSearchKeyID(existingID As String, Optional increment As Boolean = True) As String
        Dim result As String = String.Empty

        Try
            ' Unlike GetNewTrackingID, a blank input does not start a new series: it logs at debug
            ' level and returns an empty string. Otherwise the increment rules are the same, for
            ' example "abc.3" becomes "abc.4".
            If String.IsNullOrWhiteSpace(existingID) Then
                My.LogManager.Local.Debug("The passed existing tracking ID is empty.")
                Return String.Empty
            Else
                'increment the flag
                result = existingID

                If increment Then
                    Dim IdSplitOnDot() = existingID.Split({"."c})
                    Dim IterationNumber As Integer = 0

                    If IdSplitOnDot.Length > 1 AndAlso Integer.TryParse(IdSplitOnDot(1), IterationNumber) Then
                        IterationNumber += 1
                    End If

                    result = String.Format("{0}.{1}", IdSplitOnDot(0), IterationNumber)
                End If
            End If
        Catch ex As Exception
            My.LogManager.Local.Error(ex, "Error when a new TS-tracking-ID is generated.")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' handles before item send event raised via OOM.
    ''' </summary>
    Public Shared Sub HandleItemSend_RDO_OOM(ByVal item As Object, ByRef cancel As Boolean)
        ' With an explorer open, mail and meeting items are diverted instead of sent. Without one,
        ' the item goes through the live check, which receives cancel by reference and may set it.
        If COMHelper.IsAnyExplorerOpened() Then
            Try
                Dim mi As Outlook.MailItem = TryCast(item, Outlook.MailItem)

                If Not mi Is Nothing Then
                    ' The registry is read only while the shared cache is blank. A blank registry
                    ' result leaves the cache blank, so the next send reads the registry again.
                    If String.IsNullOrWhiteSpace(MAPI.MAPIManager.Context.MachineGUID) Then
                        MAPI.MAPIManager.Context.MachineGUID = GetMachineGuid()
                    End If

                    ' The item is tagged with a MachineGuid user property before it is moved.
                    COMHelper.AddUserProperty(mi, "MachineGuid", MAPI.MAPIManager.Context.MachineGUID)

                    'If an insert response is open, closes it.
                    If COMHelper.IsInlineResponseOpenedForMail() Then
                        COMHelper.CloseInlineResponseAndMoveItemToHiddenFolder(mi)
                    Else
                        COMHelper.MoveItemToHiddenFolder(mi)
                    End If

                    ' cancel is set only after the move returns; if the move throws, the Catch
                    ' skips this line and the send proceeds.
                    cancel = True
                End If

                ' MailItem and MeetingItem are tested separately; an item of any other type falls
                ' through both blocks with cancel untouched.
                Dim meetingItem As Outlook.MeetingItem = TryCast(item, Outlook.MeetingItem)

                If Not meetingItem Is Nothing Then
                    If String.IsNullOrWhiteSpace(MAPI.MAPIManager.Context.MachineGUID) Then
                        MAPI.MAPIManager.Context.MachineGUID = GetMachineGuid()
                    End If

                    COMHelper.AddUserProperty(meetingItem, "MachineGuid", MAPI.MAPIManager.Context.MachineGUID)

                    'If an insert response is open, closes it.
                    If COMHelper.IsInlineResponseOpenedForMeeting() Then
                        COMHelper.CloseInlineResponseAndMoveItemToHiddenFolder(meetingItem)
                    Else
                        COMHelper.MoveItemToHiddenFolder(meetingItem)
                    End If

                    cancel = True
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "ItemSend: Moving an outgoing item to a hidden folder fails.",
                    "", ex, "", "")
            Finally
                ' To avoid memory leaks, ensure that all COM objects against the hidden items are released.
                ' Forces garbage collection to release all COM resources created in this routine.
                COMHelper.ForceReleaseAllCOMObjects()
            End Try

            Try
                ' This notification is posted after every pass through the explorer branch,
                ' whether or not an item was diverted or the move failed. Errors from it are
                ' swallowed so they cannot disturb the send.
                AddinModule.CurrentInstance.SendMessage(SendMessages.Calendar_Item_Sending, 0)
            Catch ex As Exception
            End Try
        Else
            Try
                createLogEntry(LogEntryType.Debug, "ItemSend: Using OOM item for checking live.",
                "", Nothing, "", "")
                ' The Outlook item is wrapped as an RDO object without being saved first, unlike
                ' the no-explorer branch of HandleItemSend_RDO_RDO.
                MultithreadedChecker.CheckEmail(Zenbetra.MAPI.MAPIManager.RdoSession.GetRDOObjectFromOutlookObject(item), cancel, False, Zenbetra.Common.Windows.WindowsAPIManager.UIContext.CancellationTokenSource.Token)
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "ItemSend: The live check fails.", "", ex,
                           "", "")
            End Try
        End If
    End Sub


    ''' <summary>
    ''' The explorer branch matches HandleItemSend_RDO_OOM, plus a debug log when the machine GUID
    ''' is freshly read. The no-explorer branch saves the item and checks meeting and mail items in
    ''' separate blocks.
    ''' </summary>
    Public Shared Sub HandleItemSend_RDO_RDO(ByVal item As Object, ByRef cancel As Boolean)
        If COMHelper.IsAnyExplorerOpened() Then
            Try
                Dim mi As Outlook.MailItem = TryCast(item, Outlook.MailItem)

                If Not mi Is Nothing Then
                    If String.IsNullOrWhiteSpace(MAPI.MAPIManager.Context.MachineGUID) Then
                        MAPI.MAPIManager.Context.MachineGUID = GetMachineGuid()
                        createLogEntry(LogEntryType.Debug, "ItemSend: the machine GUID is ", MAPI.MAPIManager.Context.MachineGUID,
                                       Nothing, "", "")
                    End If

                    COMHelper.AddUserProperty(mi, "MachineGuid", MAPI.MAPIManager.Context.MachineGUID)

                    'If an insert response is open, closes it.
                    If COMHelper.IsInlineResponseOpenedForMail() Then
                        COMHelper.CloseInlineResponseAndMoveItemToHiddenFolder(mi)
                    Else
                        COMHelper.MoveItemToHiddenFolder(mi)
                    End If

                    cancel = True
                End If

                Dim meetingItem As Outlook.MeetingItem = TryCast(item, Outlook.MeetingItem)

                If Not meetingItem Is Nothing Then
                    If String.IsNullOrWhiteSpace(MAPI.MAPIManager.Context.MachineGUID) Then
                        MAPI.MAPIManager.Context.MachineGUID = GetMachineGuid()
                    End If

                    COMHelper.AddUserProperty(meetingItem, "MachineGuid", MAPI.MAPIManager.Context.MachineGUID)

                    'If an insert response is open, closes it.
                    If COMHelper.IsInlineResponseOpenedForMeeting() Then
                        COMHelper.CloseInlineResponseAndMoveItemToHiddenFolder(meetingItem)
                    Else
                        COMHelper.MoveItemToHiddenFolder(meetingItem)
                    End If

                    cancel = True
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "ItemSend: Moving an outgoing item to a hidden folder fails.",
                    "", ex, "", "")
            Finally
                ' To avoid memory leaks, ensure that all COM objects against the hidden items are released.
                ' Forces garbage collection to release all COM resources created in this routine.
                COMHelper.ForceReleaseAllCOMObjects()
            End Try

            Try
                AddinModule.CurrentInstance.SendMessage(SendMessages.Calendar_Item_Sending, 0)
            Catch ex As Exception
            End Try
        Else
            Try
                Dim meetingItem As Outlook.MeetingItem = TryCast(item, Outlook.MeetingItem)

                If Not meetingItem Is Nothing Then
                    Try
                        ' Saving first writes pending Outlook changes to the store, so the RDO
                        ' object fetched next for the same item reflects them.
                        meetingItem.Save()
                        Dim rdoItem As Redemption.RDOMail = Nothing
                        rdoItem = MAPI.MAPIManager.RdoSession.GetRDOObjectFromOutlookObject(meetingItem)

                        If Not rdoItem Is Nothing Then
                            createLogEntry(LogEntryType.Debug, "ItemSend: Got RDO item to for checking live.",
                                           "", Nothing, "", "")
                        End If

                        ' CheckEmail runs even when rdoItem is Nothing; only the debug log above
                        ' depends on it. A failure here is logged inside this block and does not
                        ' stop the mail-item test below.
                        MultithreadedChecker.CheckEmail(rdoItem, cancel, False, WindowsAPIManager.UIContext.CancellationTokenSource.Token)
                    Catch ex As Exception
                        createLogEntry(LogEntryType.Error, "ItemSend: Getting an RDO item from OOM item fails.",
                               "", ex, "", "")
                    End Try
                End If

                Dim mailItem As Outlook.MailItem = TryCast(item, Outlook.MailItem)

                If Not mailItem Is Nothing Then
                    Try
                        mailItem.Save()
                        Dim rdoItem As Redemption.RDOMail = Nothing
                        rdoItem = MAPI.MAPIManager.RdoSession.GetRDOObjectFromOutlookObject(mailItem)

                        If Not rdoItem Is Nothing Then
                            createLogEntry(LogEntryType.Debug, "ItemSend: Got RDO item to for checking live.",
                                           "", Nothing, "", "")
                        End If

                        MultithreadedChecker.CheckEmail(rdoItem, cancel, False, WindowsAPIManager.UIContext.CancellationTokenSource.Token)
                    Catch ex As Exception
                        createLogEntry(LogEntryType.Error, "ItemSend: Getting an RDO item from OOM item fails.",
                               "", ex, "", "")
                    End Try
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "ItemSend: The live check fails.", "", ex, "", "")
            End Try

        End If
    End Sub


    ''' <summary>
    ''' Responds to ItemSend Events
    ''' This procedure is only executed when all weighted results are confirmed via DB (Live)
    ''' </summary>
    Public Shared Sub HandleItemSend_LiveRDO(ByVal item As Object, ByRef cancel As Boolean)
        ' There is no explorer test here: every mail or meeting item is saved, wrapped and
        ' checked.
        Try
            Dim meetingItem As Outlook.MeetingItem = TryCast(item, Outlook.MeetingItem)
            If Not meetingItem Is Nothing Then
                Try
                    meetingItem.Save()
                    Dim rdoItem As Redemption.RDOMail = Nothing
                    rdoItem = MAPI.MAPIManager.RdoSession.GetRDOObjectFromOutlookObject(meetingItem)
                    If Not rdoItem Is Nothing Then
                        createLogEntry(LogEntryType.Debug, "ItemSend: Got RDO item to for checking live.",
                                       "", Nothing, "", "")
                    End If
                    MultithreadedChecker.CheckEmail(rdoItem, cancel, False, WindowsAPIManager.UIContext.CancellationTokenSource.Token)
                    ' The options-updated notification is sent only when the save, wrap and check
                    ' all return without throwing; an exception skips it.
                    AddinModule.CurrentInstance.SendMessage(SendMessages.Calendar_Item_Options_Updated, 0)
                Catch ex As Exception
                    createLogEntry(LogEntryType.Error, "ItemSend: Getting an RDO item from OOM item fails.",
                                   "", ex, "", "")
                End Try
            End If

            Dim mailItem As Outlook.MailItem = TryCast(item, Outlook.MailItem)
            If Not mailItem Is Nothing Then
                Try
                    mailItem.Save()
                    Dim rdoItem As Redemption.RDOMail = Nothing
                    rdoItem = MAPI.MAPIManager.RdoSession.GetRDOObjectFromOutlookObject(mailItem)
                    If Not rdoItem Is Nothing Then
                        createLogEntry(LogEntryType.Debug, "ItemSend: Got RDO item to for checking live.",
                                       "", Nothing, "", "")
                    End If

                    MultithreadedChecker.CheckEmail(rdoItem, cancel, False, WindowsAPIManager.UIContext.CancellationTokenSource.Token)
                    AddinModule.CurrentInstance.SendMessage(SendMessages.Calendar_Item_Options_Updated, 0)
                Catch ex As Exception
                    createLogEntry(LogEntryType.Error, "ItemSend: Getting an RDO item from OOM item fails.",
                                   "", ex, "", "")
                End Try
            End If


        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "ItemSend: The live check based on RDO fails.", "", ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Runs the live check on the unsaved Outlook item wrapped as an RDO object. cancel is passed
    ''' straight through by reference.
    ''' </summary>
    Public Shared Sub HandleItem_LiveOOM(ByVal item As Object, ByRef cancel As Boolean)
        Try
            createLogEntry(LogEntryType.Debug, "ItemSend: Using OOM item for checking live.",
            "", Nothing, "", "")

            MultithreadedChecker.CheckEmail(Zenbetra.MAPI.MAPIManager.RdoSession.GetRDOObjectFromOutlookObject(item), cancel, False, Zenbetra.Common.Windows.WindowsAPIManager.UIContext.CancellationTokenSource.Token)
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "ItemSend: The live check fails.", "", ex,
                           "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the MachineGuid value under HKLM SOFTWARE\Microsoft\Cryptography. The 64-bit registry
    ''' view is tried first, and the 32-bit view only when that yields nothing.
    ''' </summary>
    Public Shared Function GetMachineGuid() As String
        Dim sResult As String = String.Empty
        Dim localKey As RegistryKey = Nothing

        'reading the machine guid off registry
        Try
            ' The 64-bit view is opened explicitly so that a 32-bit host process is not redirected
            ' to the 32-bit view by WOW64.
            Dim hive64 As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
            If Not hive64 Is Nothing Then
                localKey = hive64.OpenSubKey("SOFTWARE\\Microsoft\\Cryptography")
                If Not localKey Is Nothing Then
                    ' CStr of a missing value gives Nothing, which the blank test below treats
                    ' like an empty string.
                    sResult = CStr(localKey.GetValue("MachineGuid"))
                    localKey.Dispose()
                End If
                hive64.Dispose()
            End If

            If String.IsNullOrWhiteSpace(sResult) Then
                Dim hive32 As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32)
                If Not hive32 Is Nothing Then
                    localKey = hive32.OpenSubKey("SOFTWARE\\Microsoft\\Cryptography")
                    If Not localKey Is Nothing Then
                        sResult = CStr(localKey.GetValue("MachineGuid"))
                        localKey.Dispose()
                    End If
                    hive32.Dispose()
                End If
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "Retrieving the machine GUID from the windows registry.", "", ex, "", "")
        End Try
        ' Returns an empty string or Nothing when neither view holds the value or the read fails;
        ' callers test it with IsNullOrWhiteSpace.
        Return sResult
    End Function

    ''' <summary>
    ''' Creates and displays the Warning Message Box.
    ''' Below function is added due to the existing workflow to avoid refactoring.
    ''' </summary>
    ''' <param name="context">WarningMessageBoxContext which to its view model</param>
    ''' <param name="Item">The item object involved in the email alert.</param>
    Public Shared Sub DisplayWarningMessage(ByRef context As WarningMessageBoxContext, ByRef Item As Object)

        Dim wpfWindow As Window = New WarningMessageBox()
        ' Item is late-bound, and only its EntryId is read, for log messages. The call blocks
        ' until the dialog closes.
        DisplayWpfWindow(wpfWindow, context, Item.EntryId)
        Dim warningMessageBoxView As WarningMessageBox = wpfWindow

    End Sub

    ''' <summary>
    ''' Display a dialog box with a message and user required choice. If the user applies and closes the dialog without doing either action, No will be returned
    ''' </summary>
    ''' <returns>The user choice</returns>
    Public Shared Function DisplayConfirmationMessage(rtfMessage As String,
                                               Optional buttons As System.Windows.MessageBoxButton = System.Windows.MessageBoxButton.YesNo,
                                               Optional yesButtonText As String = "",
                                               Optional yesButtonStyle As ButtonStyleEnum = ButtonStyleEnum.Primary,
                                               Optional noButtonText As String = "",
                                               Optional noButtonStyle As ButtonStyleEnum = ButtonStyleEnum.Secondary) As Object
        ' Buttons default to Yes/No. The returned object is whatever the view model's Result holds
        ' after the dialog closes.
        Return DisplayMessage(rtfMessage, "Zenbetra Confirmation", buttons, yesButtonText, yesButtonStyle, noButtonText, noButtonStyle)
    End Function

    ''' <summary>
    ''' Display a dialog box with a notification message. 
    ''' </summary>
    Public Shared Function DisplayNotificationMessage(rtfMessage As String,
                                               Optional okButtonText As String = "",
                                               Optional okButtonStyle As ButtonStyleEnum = ButtonStyleEnum.Primary) As Object
        ' A single OK button: the no-button text is empty and the OK style is passed for both
        ' style slots.
        Return DisplayMessage(rtfMessage, "Zenbetra Notification", MessageBoxButton.OK, okButtonText, okButtonStyle, String.Empty, okButtonStyle)
    End Function

    Public Shared Function DisplayMessage(rtfMessage As String,
                                               title As String,
                                               buttons As System.Windows.MessageBoxButton,
                                               yesButtonText As String,
                                               yesButtonStyle As ButtonStyleEnum,
                                               noButtonText As String,
                                               noButtonStyle As ButtonStyleEnum) As Object
        Dim viewModel As New ConfirmationMessageBoxViewModel With {
            .Title = title,
            .RtfMessage = rtfMessage,
            .Buttons = buttons,
            .YesCommandText = yesButtonText,
            .YesCommandButtonStyle = yesButtonStyle,
            .NoCommandText = noButtonText,
            .NoCommandButtonStyle = noButtonStyle
        }
        ' Initialize runs after every property is set and before the window is shown.
        viewModel.Initialize()

        Dim wpfWindow As Window = New ConfirmationMessageBox()
        DisplayWpfWindow(wpfWindow, viewModel, String.Empty)
        Dim confirmationMessageBox As ConfirmationMessageBox = wpfWindow

        ' Result is read only after ShowDialog inside DisplayWpfWindow has returned, so it
        ' reflects the user's choice. If displaying fails, the error is logged there and whatever
        ' Result already holds is returned.
        Return viewModel.Result
    End Function

    ''' <summary>
    ''' Creates and displays the Warning Message Box.
    ''' </summary>
    ''' <param name="wpfWindow">The Wpf Window</param>
    ''' <param name="context">Any object that is acts as a context</param>
    ''' <param name="itemEntryId">The item entry id</param>
    Public Shared Sub DisplayModalWindow(wpfWindow As Window, context As Object, itemEntryId As String)

        ' Unlike DisplayWpfWindow, parameters are ByVal and no CloseAction is attached, so the
        ' caller's window variable is left as it is.
        Dim outlookWindowHandle As IntPtr = IntPtr.Zero
        Dim outlookApp As Microsoft.Office.Interop.Outlook.Application = Nothing
        Dim outlookWindow = Nothing

        Try
            outlookApp = AddinModule.CurrentInstance.OutlookApp

            'ActiveWindow isn't necessarily the window that contains the item we wish to display the warning
            'but it's our best guess at the point we are running
            Try
                outlookWindow = outlookApp.ActiveWindow
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, $"Unable to get the active Outlook window for an item with entry ID: {itemEntryId}", "", ex, "", "")
            End Try

            If Not outlookWindow Is Nothing Then
                outlookWindowHandle = AddinModule.CurrentInstance.GetOutlookWindowHandle(outlookWindow)
                Dim interopHelper As WindowInteropHelper = New WindowInteropHelper(wpfWindow)
                ' Setting Owner to the Outlook window handle makes that window the dialog's owner;
                ' when no active window is found, the dialog is shown without an owner.
                interopHelper.Owner = outlookWindowHandle
            Else
                createLogEntry(LogEntryType.Debug, $"Unable to find an inspector window for an item with entry ID: {itemEntryId}", "", Nothing, "", "")
            End If

            wpfWindow.DataContext = context
            wpfWindow.ShowDialog()
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, $"Unable to display a warning dialog window for the Outlook item {itemEntryId}", "", ex, "", "")
        Finally
            wpfWindow = Nothing

            If Not outlookWindow Is Nothing Then
                ' The active window is a COM object obtained in this method, so it is released
                ' explicitly once the dialog has closed or failed.
                Runtime.InteropServices.Marshal.ReleaseComObject(outlookWindow)
                outlookWindow = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Because wpfWindow and context are ByRef, clearing wpfWindow in Finally also clears the
    ''' caller's variable once the dialog has closed.
    ''' </summary>
    Private Shared Sub DisplayWpfWindow(ByRef wpfWindow As Window, ByRef context As Object, itemEntryId As String)
        Dim outlookWindowHandle As IntPtr = IntPtr.Zero
        Dim outlookApp As Microsoft.Office.Interop.Outlook.Application = Nothing
        Dim outlookWindow = Nothing

        Try
            outlookApp = AddinModule.CurrentInstance.OutlookApp

            'ActiveWindow isn't necessarily the window that contains the item we wish to display the warning
            'but it's our best guess at the point we are running
            Try
                outlookWindow = outlookApp.ActiveWindow
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, $"Unable to get the active Outlook window for an item with entry ID: {itemEntryId}", "", ex, "", "")
            End Try

            If Not outlookWindow Is Nothing Then
                outlookWindowHandle = AddinModule.CurrentInstance.GetOutlookWindowHandle(outlookWindow)
                Dim interopHelper As WindowInteropHelper = New WindowInteropHelper(wpfWindow)
                interopHelper.Owner = outlookWindowHandle
            Else
                createLogEntry(LogEntryType.Debug, $"Unable to find an inspector window for an item with entry ID: {itemEntryId}", "", Nothing, "", "")
            End If

            ' dialogWindow is a local copy. The close lambda captures it, so the action still
            ' targets the window after the ByRef parameter is cleared in Finally.
            Dim dialogWindow As Window = wpfWindow

            ' The test is on the exact type, so a subclass of WarningMessageBoxContext gets no
            ' CloseAction. CloseAction is assigned late-bound through the Object-typed context.
            If context.GetType() Is GetType(WarningMessageBoxContext) Then
                context.CloseAction = New Action(Sub() dialogWindow.Close())
            End If

            dialogWindow.DataContext = context
            ' ShowDialog blocks until the window closes, which is why callers can read results
            ' straight after this method returns.
            dialogWindow.ShowDialog()
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, $"Unable to display a warning dialog window for the Outlook item {itemEntryId}", "", ex, "", "")
        Finally

            wpfWindow = Nothing

            If Not outlookWindow Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(outlookWindow)
                outlookWindow = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Each byte array holds a 4-byte count followed by that many 4-byte values. Entries whose
    ''' length is 4 or less, or does not equal count * 4 + 4, are left out of the result entirely,
    ''' so callers must not assume every input key is present.
    ''' </summary>
    Public Shared Function DecodeOutlookRegistryTimings(timingsDict As Dictionary(Of OutlookActivityTimings, Byte())) As Dictionary(Of OutlookActivityTimings, IEnumerable(Of Integer))
        Const SIZE_OF_INT As Integer = 4
        Dim timingsDictDecoded As Dictionary(Of OutlookActivityTimings, IEnumerable(Of Integer)) = New Dictionary(Of OutlookActivityTimings, IEnumerable(Of Integer))

        For Each kvp As KeyValuePair(Of OutlookActivityTimings, Byte()) In timingsDict
            'To be valid, it needs to contain a count at the start and be divisible evenly by 4
            If (kvp.Value.Length > SIZE_OF_INT) Then
                ' Example: a count of 2 expects 2 * 4 + 4 = 12 bytes. If the conversion fails it
                ' returns -1, giving -1 * 4 + 4 = 0, which can never match a value longer than 4
                ' bytes, so that entry is skipped.
                Dim expectedArrayLength As Long = ConvertBinaryTimingToInt(kvp.Value, SIZE_OF_INT, startOffset:=0) * SIZE_OF_INT + SIZE_OF_INT
                If (kvp.Value.Length = expectedArrayLength AndAlso kvp.Value.Length Mod SIZE_OF_INT = 0) Then
                    Dim milliseconds As New List(Of Integer)
                    ' Offsets run 4, 8, and so on up to length - 4, skipping the count. With 12
                    ' bytes they are 4 and 8, yielding two values in stored order.
                    For startOffset As Integer = SIZE_OF_INT To kvp.Value.Length - 1 Step SIZE_OF_INT
                        Dim value As Long = ConvertBinaryTimingToInt(kvp.Value, SIZE_OF_INT, startOffset)
                        milliseconds.Add(value)
                    Next

                    timingsDictDecoded.Add(kvp.Key, milliseconds)
                End If
            End If
        Next
        Return timingsDictDecoded
    End Function

    ''' <summary>
    ''' Take stops at the end of the array, so a short tail yields a value built from fewer bytes.
    ''' An empty range gives 0, and -1 comes back only if reading throws.
    ''' </summary>
    Public Shared Function ConvertBinaryTimingToInt(bytes As Byte(), arrayLength As Integer, startOffset As Integer) As Long
        Dim result As Long = -1
        Try
            Dim range As Byte() = bytes.Skip(startOffset).Take(arrayLength).ToArray()
            Dim value As Long = 0
            Dim i As Byte = 0

            For Each b In range
                ' The shift advances 8 bits after every byte, so the bytes are read little-endian.
                ' For example {&H10, &H01} gives 16 Or (1 << 8) = 272, and {&H05, &H01} gives 5 Or
                ' (1 << 8) = 261.
                value = value Or (CLng(b) << i)
                ' i is a Byte; with the 4-byte reads used above it reaches at most 32.
                i += 8
            Next
            result = value
        Catch ex As Exception
            createLogEntry(LogEntryType.Exception, "Failed to convert Outlook Activity Timing bytes to integer", "", ex, "", "")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Any failure stops the remaining lines and logs one warning. The Exchange details are read
    ''' from the shared RDO session, and the start time is logged as time of day only.
    ''' </summary>
    Public Shared Sub LogOutlookInformation(olProcess As Process)
        Try
            Dim olFileVersion As FileVersionInfo = olProcess.MainModule.FileVersionInfo
            createLogEntry(LogEntryType.Debug, $"Outlook Process Name: {olProcess.ProcessName}", "", Nothing, "", "")
            createLogEntry(LogEntryType.Debug, $"Process Start Time: {olProcess.StartTime.ToShortTimeString()}", "", Nothing, "", "")
            createLogEntry(LogEntryType.Debug, $"Outlook File Version: {olFileVersion.FileVersion}", "", Nothing, "", "")
            createLogEntry(LogEntryType.Debug, $"UI Culture: {olFileVersion.Language}", "", Nothing, "", "")
            createLogEntry(LogEntryType.Debug, $"Exchange Connection Mode: {MAPI.MAPIManager.RdoSession.ExchangeConnectionMode.ToString()}", "", Nothing,
                           "", "")
            createLogEntry(LogEntryType.Debug, $"Exchange Server Name: {MAPI.MAPIManager.RdoSession.ExchangeMailboxServerName}", "", Nothing,
                           "", "")
            createLogEntry(LogEntryType.Debug, $"Exchange Server Version: {MAPI.MAPIManager.RdoSession.ExchangeMailboxServerVersion}", "", Nothing, "", "")
        Catch ex As Exception
            createLogEntry(LogEntryType.Warning, "An error occured trying to log start up information pertaining to Exchange, Outlook and MAPI", "", Nothing, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Reads machine and OS details through My.Computer; any failure logs a single warning.
    ''' </summary>
    Public Shared Sub LogComputerInformation()
        Try
            createLogEntry(LogEntryType.Debug, $"Computer Name: {My.Computer.Name}", "", Nothing, "", "")
            createLogEntry(LogEntryType.Debug, $"OS Name: {My.Computer.Info.OSFullName}, Version: {My.Computer.Info.OSVersion}, Platform: {My.Computer.Info.OSPlatform}", "", Nothing, "", "")
            createLogEntry(LogEntryType.Debug, $"OS UI Culture: {My.Computer.Info.InstalledUICulture}", "", Nothing, "", "")
        Catch ex As Exception
            createLogEntry(LogEntryType.Warning, "Error on logging computer information")
        End Try
    End Sub

    Public Shared Function GetOutlookVersionString() As String
        Dim result As String = Nothing
        Try
            Dim olFileVersion As FileVersionInfo = Process.GetCurrentProcess().MainModule.FileVersionInfo
            result = $"{AddinModule.CurrentInstance.OutlookApp.Version}  ( {olFileVersion.FileVersion} )"
        Catch ex As Exception
            createLogEntry(LogEntryType.Warning, "Error on extracting Outlook version information")
        End Try
        Return result
    End Function

End Class
