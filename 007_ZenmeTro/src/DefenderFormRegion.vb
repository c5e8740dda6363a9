' Shows or hides an Outlook form region that hosts a WPF warning control, depending on an email
' status, and sizes the region to fit the control. UpdateForItem passes a status on only when it
' belongs to the item the region is showing. ShowDefenderForm checks it against currentStatus
' through hasStatusChanged, binds a new view model, applies the region to the explorer or
' inspector and posts a message to itself. The message handler measures the control, scales it by
' DPI, caps it and resizes the region through SetHeight. Activation, deactivation and before-show
' events post the same message, and currentStatus is only written in ShowDefenderForm's Finally
' block.
Imports System.Windows.Forms.Integration
Imports App.Metrics
Imports System.Runtime.InteropServices
Imports Zenbetra.API.Model.Scribe.V1.Emails.Status
Imports Zenbetra.Common.Logging.LogEntryType
Imports System.Windows
Imports Zenbetra.Windows
Imports AddinExpress.OL
Imports Microsoft.Office.Interop

Public Class DefenderFormRegion
    Inherits ADXOlForm

    ''' <summary>
    ''' Incremented once for each warning status that gets past the backstage check in
    ''' ShowDefenderForm.
    ''' </summary>
    Private Shared ReadOnly ShowDefenderCounter = New Counter.CounterOptions() With {.Name = "The Defender UI Display Counter", .MeasurementUnit = Unit.Calls}

    ''' <summary>
    ''' Created on the first warning status and then kept, so later statuses only swap its
    ''' DataContext.
    ''' </summary>
    Private defenderControl As DefenderControl
    ''' <summary>
    ''' Replaced with a new instance for each warning status; cleared rather than replaced when the
    ''' status has no warning pane.
    ''' </summary>
    Private viewModel As DefenderViewModel
    Private _outlookApp As Outlook._Application
    ''' <summary>
    ''' Cached once the cast succeeds; if TryCast yields Nothing, the cast is tried again on the
    ''' next read.
    ''' </summary>
    Public ReadOnly Property OutlookApp() As Outlook._Application
        Get
            ' Note that va_explorer.Application could be an Outlook.Application or Outlook.Explorer
            ' so we feel more certain retrieving the Outlook.Application using OutlookAppObj 
            If _outlookApp Is Nothing Then
                _outlookApp = TryCast(OutlookAppObj, Outlook._Application)
            End If

            Return _outlookApp
        End Get
    End Property

    ''' <summary>
    ''' Last status applied by ShowDefenderForm. UpdateForItem, hasStatusChanged and the
    ''' folder-switch handler all compare against it.
    ''' </summary>
    Private currentStatus As EmailStatus

    ''' <summary>
    ''' Ignores statuses for other items: CompareEntryIDs lets the Outlook session decide whether
    ''' the two IDs name the same item, so the comparison does not depend on the ID strings matching
    ''' exactly.
    ''' </summary>
    Public Sub UpdateForItem(entryID As String, status As EmailStatus)
        Dim nms As Outlook.NameSpace = Nothing
        Try
            nms = OutlookApp.Session

            Dim currentEntryId As String = CurrentOutlookItemID

            ' A Return inside Try still runs the Finally block, so the namespace is released on
            ' this path as well.
            If String.IsNullOrWhiteSpace(currentEntryId) Then Return
            If nms.CompareEntryIDs(entryID, currentEntryId) Then
                ' Statuses that compare equal are only logged; unequal ones go to
                ' ShowDefenderForm, which runs the finer field-by-field check.
                If Not (status = currentStatus) Then
                    If status IsNot Nothing Then
                        createLogEntry(Information, $"Getting the Defender UI validated. The new status with ID {status.Id} doesn not equal to the current one", $"HasWarningPane = {status.HasWarningPane}")
                    Else
                        createLogEntry(Information, "Getting the Defender UI validated. The new status is absent.")
                    End If
                    ShowDefenderForm(status)

                ElseIf status IsNot Nothing Then
                    createLogEntry(Information, $"The new status with ID {status.Id} equals to the current one with ID {currentStatus.Id}", $"HasWarningPane = {currentStatus.HasWarningPane}")
                End If
            End If
        Catch ex As Exception
            createLogEntry(Error_, "Can't compare the current item's and passed/changed item's entry IDs.", ex:=ex)
        Finally
            If nms IsNot Nothing Then
                ' Releasing in Finally frees the session reference whether the comparison
                ' succeeds, returns early or throws.
                Marshal.ReleaseComObject(nms)
                nms = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' When both an inspector and an explorer are attached, the first selected explorer item
    ''' overwrites the inspector's item. The property returns an empty string when no item is found
    ''' or reading fails.
    ''' </summary>
    Public ReadOnly Property CurrentOutlookItemID() As String
        Get
            Dim currentEntryId As String = String.Empty
            Dim currentIns As Outlook.Inspector = Nothing, currentItem As Object = Nothing, currentExp As Outlook.Explorer = Nothing, explSel As Outlook.Selection = Nothing

            Try
                currentIns = TryCast(Me.InspectorObj, Outlook.Inspector)
                If currentIns IsNot Nothing Then
                    currentItem = currentIns.CurrentItem
                End If

                currentExp = TryCast(Me.ExplorerObj, Outlook.Explorer)
                If currentExp IsNot Nothing Then
                    explSel = currentExp.Selection
                    If explSel.Count > 0 Then
                        currentItem = explSel.Item(1)
                    End If
                End If

                If currentItem IsNot Nothing Then
                    ' EntryID is read by late-bound reflection, so the same call works for
                    ' whatever item type the selection or inspector holds.
                    currentEntryId = currentItem.[GetType]().InvokeMember("EntryID", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.[Public] Or Reflection.BindingFlags.GetProperty, Nothing, currentItem, Nothing)
                End If
            Catch ex As Exception
                createLogEntry(Error_, "Can't retrieve the current item's entry ID.", ex:=ex)
            Finally
                If explSel IsNot Nothing Then
                    Marshal.ReleaseComObject(explSel)
                    explSel = Nothing
                End If
                If currentItem IsNot Nothing Then
                    Marshal.ReleaseComObject(currentItem)
                    currentItem = Nothing
                End If
            End Try

            Return currentEntryId
        End Get
    End Property

    ''' <summary>
    ''' input Nothing means "no status"; that either hides the region or clears the control's
    ''' status, depending on whether a status was showing before.
    ''' </summary>
    Public Sub ShowDefenderForm(Optional input As EmailStatus = Nothing)
        Try
            ' An unchanged Nothing input still hides the region, while an unchanged real status
            ' leaves the region exactly as it is.
            If Not Me.hasStatusChanged(input) Then
                createLogEntry(Debug_, "Input status not changed")
                If input Is Nothing Then
                    createLogEntry(Information, "The email status has not been changed. Hiding the form region in case of any visible.")
                    Me.Hide()
                Else
                    createLogEntry(Information, $"The email status with ID {input.Id} has not been changed. Do not perform any action against the form region.", $"HasWarningPane = {input.HasWarningPane}")
                End If
                Exit Sub
            End If

            If input IsNot Nothing AndAlso input.HasWarningPane Then
                createLogEntry(Information, $"Apply the email status with ID {input.Id} to the Outlook window.", $"HasWarningPane = {input.HasWarningPane}")
                ' Only the first warning status adds the control to the task pane; adding it again
                ' would put a second child into the pane.
                If defenderControl Is Nothing Then
                    defenderControl = New DefenderControl
                    viewModel = New DefenderViewModel() With {.Status = input, .Item = Me.Item}
                    defenderControl.DataContext = viewModel
                    Matrioshka.TaskPane.Children.Add(defenderControl)
                Else
                    viewModel = New DefenderViewModel() With {.Status = input, .Item = Me.Item}
                    defenderControl.DataContext = viewModel
                End If

                ' ApplyTo and Activate run only while the region is hidden, so a visible region is
                ' not re-applied for each new status.
                If ExplorerObj IsNot Nothing AndAlso Not Visible Then
                    createLogEntry(Information, "Apply the form region to the explorer region.")
                    Item.ApplyTo(ExplorerObj)
                    Me.Activate()
                End If

                If InspectorObj IsNot Nothing Then
                    If CType(Me.AddinModule, AddinModule).IsBackstageOpened(Me.CurrentOutlookWindowHandle) Then
                        ' Returns before the counter and the sizing message; the previous status is
                        ' kept as the current one so this input is applied on a later call.
                        createLogEntry(Information, "The backstage UI is opened atm. Do not perform any action against the form region until it is closed.")
                        input = currentStatus
                        Exit Sub
                    End If

                    If Not Visible Then
                        createLogEntry(Information, "Apply the form region to the inspector region.")
                        Item.ApplyTo(InspectorObj)
                        Me.Activate()
                    End If
                End If
                ' Counts warnings actually applied; the backstage exit above returns before
                ' reaching this line.
                AppMetrics.Instance.Measure.Counter.Increment(ShowDefenderCounter)

                ' The resize work happens later in the ADXPostMessageReceived handler, which acts
                ' only when the message's WParam equals this form's handle.
                ADXPostMessage(Me.Handle, Nothing)
            Else
                ' The view model is kept and its Status set to Nothing, so the existing control
                ' has no status to show while the region is hidden.
                If defenderControl IsNot Nothing Then
                    If viewModel Is Nothing Then
                        viewModel = New DefenderViewModel(Item)
                        defenderControl.DataContext = viewModel
                    End If

                    viewModel.Status = Nothing
                End If
                createLogEntry(Information, "The status is empty or doesn't have a warning pane. Hiding the form region.")
                Me.Hide()
            End If

            createLogEntry(Verbose, "ShowDefenderForm Finished")

        Catch ex As Exception
            createLogEntry(Error_, "General error", ex:=ex)
            ' Restores the previous status so that the Finally block does not record an input that
            ' failed to apply.
            input = currentStatus
        Finally
            ' Runs on every path; the backstage and error exits put the previous status back into
            ' input first, so an input that was never shown is still judged changed next time.
            currentStatus = input
        End Try
    End Sub

    ''' <summary>
    ''' Returns True for a Nothing input only when a status is currently shown. Otherwise it
    ''' compares Id, trigger count, IsResolved, Status and DateModified, but not the trigger
    ''' contents. For example, the same Id with two triggers each and different DateModified values
    ''' gives True.
    ''' </summary>
    Private Function hasStatusChanged(Optional input As EmailStatus = Nothing) As Boolean
        If input Is Nothing Then
            createLogEntry(Information, "Validating the Defender UI without any status passed.")
            If currentStatus Is Nothing Then
                Return False
            End If
            Return True
        End If
        createLogEntry(Information, $"Validating the Defender UI with a status ID {input.Id}")

        If currentStatus Is Nothing Then
            Return True
        End If
        ' Changes both status objects so that a Nothing Id and an empty Id compare equal; for
        ' example, Nothing against "" becomes "" against "".
        If String.IsNullOrEmpty(input.Id) Then
            input.Id = String.Empty
        End If
        If String.IsNullOrEmpty(currentStatus.Id) Then
            currentStatus.Id = String.Empty
        End If

        If input.Id <> currentStatus.Id Then
            Return True
        End If
        ' Missing trigger lists are replaced with empty collections on both objects, so Nothing
        ' and an empty list both count as zero triggers.
        If input.FilterTriggers Is Nothing Then
            input.FilterTriggers = New ObjectModel.ObservableCollection(Of Zenbetra.API.Model.Scribe.V1.Emails.Status.FilterTrigger)
        End If
        If currentStatus.FilterTriggers Is Nothing Then
            currentStatus.FilterTriggers = New ObjectModel.ObservableCollection(Of Zenbetra.API.Model.Scribe.V1.Emails.Status.FilterTrigger)
        End If
        If input.FilterTriggers.Count <> currentStatus.FilterTriggers.Count Then
            Return True
        End If
        If input.IsResolved <> currentStatus.IsResolved Then
            Return True
        End If
        If input.Status <> currentStatus.Status Then
            Return True
        End If
        If input.DateModified <> currentStatus.DateModified Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Fits the region's height to the control: measure, scale by DPI, cap, add one pixel, then
    ''' resize only when the height is off by more than two pixels.
    ''' </summary>
    Private Sub DefenderFormRegion_ADXPostMessageReceived(sender As Object, e As ADXPostMessageReceivedEventArgs) Handles Me.ADXPostMessageReceived
        Try
            If Me.Handle = e.WParam Then
                ' 96 DPI is the unscaled baseline; at 144 DPI the factor is 1.5.
                Dim currentDpiFactor As Double = Me.DPI / 96.0

                createLogEntry(Information, "The ADXPostMessageReceived handler is run.")

                If defenderControl IsNot Nothing Then
                    ' A stale measure is rebuilt first, so the measure and arrange calls below use
                    ' the control's current content.
                    If Not defenderControl.IsMeasureValid Then
                        defenderControl.InvalidateMeasure()
                        defenderControl.UpdateLayout()
                    End If

                    Dim formSize = Me.Size
                    ' The value 1000 is the maximum height available for the control which is enough for the control
                    Dim sizeRequired = defenderControl.GetCalledMeasureOverride(New Size(formSize.Width, 1000))
                    sizeRequired = defenderControl.GetCalledArrangeOverride(sizeRequired)

                    heightRequiredFactored = CInt(Math.Round(sizeRequired.Height * currentDpiFactor))

                    ' Example: a measured height of 120 at factor 1.5 gives 180 pixels. If the
                    ' standard warning height scaled by 1.5 is smaller, that scaled value is used
                    ' instead.
                    Dim limitedByOutlookHeight As Boolean = heightRequiredFactored > CInt(Math.Round(Consts.DEFENDER_STANDARD_WARNING_HEIGHT * currentDpiFactor))
                    If limitedByOutlookHeight Then
                        heightRequiredFactored = CInt(Math.Round(Consts.DEFENDER_STANDARD_WARNING_HEIGHT * currentDpiFactor))
                    End If

                    ' A required height of zero or less means there is nothing to show, so the
                    ' region hides and skips the resize.
                    If heightRequiredFactored > 0 Then
                        heightRequiredFactored += 1
                    Else
                        Me.Hide()
                        Exit Sub
                    End If
                    If heightRequiredFactored <> formSize.Height Then
                        Dim heightDifference = System.Math.Abs(heightRequiredFactored - formSize.Height)
                        ' Differences of one or two pixels are only logged and SetHeight is not
                        ' called for them.
                        If heightDifference <= 2 Then
                            createLogEntry(Debug_, $"Defender control's height is within {heightDifference.ToString()} of the required height")
                        Else
                            createLogEntry(Debug_, "Me.Size", "Height: " & Me.Size.Height & " Width: " & Me.Size.Width & " RequiredRefactored: " & heightRequiredFactored)
                            SetHeight(heightRequiredFactored)
                            ' Pumps pending window messages so the new height is applied before
                            ' the size is logged below.
                            System.Windows.Forms.Application.DoEvents()
                        End If
                    Else
                        createLogEntry(Debug_, "Defender control's height is as required")
                    End If
                    createLogEntry(Debug_, "Me.Size", "Height: " & Me.Size.Height & " Width: " & Me.Size.Width)
                Else
                    createLogEntry(Debug_, "Defender control is Nothing")
                    createLogEntry(Information, "The Defender UI control is empty. Hiding the form region.")
                    Me.Hide()
                    createLogEntry(Debug_, "Reset size", "Height: " & Me.Size.Height & " Width: " & Me.Size.Width)
                End If
                ' Repaints only a visible region, and not while the backstage view is open.
                If Me.Visible AndAlso Not CType(Me.AddinModule, AddinModule).IsBackstageOpened(Me.CurrentOutlookWindowHandle) Then
                    Me.Invalidate()
                End If
            End If
        Catch ex As Exception
            createLogEntry(Error_, "General error", ex:=ex)
        End Try
    End Sub
    ''' <summary>
    ''' Turns the splitter off, sets private fields of the base form by reflection, then sets Height
    ''' and the same value into fDefaultHeight. Any failure, such as a field not being found, is
    ''' logged and the height change stops there.
    ''' </summary>
    Private Sub SetHeight(height As Integer)
        Try
            Me.Item.Splitter = ADXOlSplitterBehavior.None
            Me.[GetType]().InvokeMember("fSplitterStyle", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.SetField Or Reflection.BindingFlags.NonPublic, Nothing, Me, New Object() {0})
            Me.[GetType]().InvokeMember("FSplitButtonVisible", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.SetField Or Reflection.BindingFlags.NonPublic, Nothing, Me, New Object() {False})
            Me.Height = height
            Me.[GetType]().InvokeMember("fDefaultHeight", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.SetField Or Reflection.BindingFlags.NonPublic, Nothing, Me, New Object() {height})

        Catch ex As Exception
            createLogEntry(Error_, "General error", ex:=ex)
        End Try
    End Sub
    ''' <summary>
    ''' Last pixel height computed by the message handler; SizeChanged compares the client height
    ''' against it.
    ''' </summary>
    Dim heightRequiredFactored As Integer
    ''' <summary>
    ''' Posts the resize message unless the explorer is showing its root folder.
    ''' </summary>
    Private Sub DefenderFormRegion_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        Try
            createLogEntry(Debug_, "DefenderFormRegion_Deactivate")
            If Not COMHelper.IsRootFolderOpened(ExplorerObj) Then
                ADXPostMessage(Me.Handle, Nothing)
            End If
        Catch ex As Exception
            createLogEntry(Error_, "General error", ex:=ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same rule as Deactivate: posts the resize message unless the root folder is open.
    ''' </summary>
    Private Sub DefenderFormRegion_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Try
            createLogEntry(Debug_, "DefenderFormRegion_Activated")
            If Not COMHelper.IsRootFolderOpened(ExplorerObj) Then
                ADXPostMessage(Me.Handle, Nothing)
            End If
        Catch ex As Exception
            createLogEntry(Error_, "General error", ex:=ex)
        End Try
    End Sub

    ''' <summary>
    ''' When the visible region is taller than the last required height, it asks the add-in module
    ''' to invalidate the Defender UI through InvalidateDefenderUI.
    ''' </summary>
    Private Sub DefenderFormRegion_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        Try
            createLogEntry(Debug_, "DefenderFormRegion_SizeChanged")
            ' heightRequiredFactored stays at zero until the message handler first runs, so any
            ' positive client height before then counts as too tall.
            If defenderControl IsNot Nothing AndAlso Me.Visible Then
                createLogEntry(Debug_, $"ClientSize.Height = {Me.ClientSize.Height} | Required.Height = {heightRequiredFactored}")
                If Me.ClientSize.Height > heightRequiredFactored Then
                    createLogEntry(Debug_, "Defender form's height is greater than actual defender control height")
                    AddinExpress.MSO.ADXAddinModule.CurrentInstance.SendMessage(AddinModuleMessages.InvalidateDefenderUI)
                End If
            End If
        Catch ex As Exception
            createLogEntry(Error_, "General error", ex:=ex)
        End Try
    End Sub

    Private Sub DefenderFormRegion_ADXFolderSwitch(sender As Object, args As ADXFolderSwitchEventArgs) Handles Me.ADXFolderSwitch
        Try
            createLogEntry(Debug_, "DefenderFormRegion_ADXFolderSwitch")
            Dim currentModule As AddinModule = CType(Me.AddinModule, AddinModule)
            ' Or does not short-circuit, so IsPrimaryAccountExplorer is called even when no status
            ' is set; the region hides if either condition holds.
            If currentStatus Is Nothing Or Not COMHelper.IsPrimaryAccountExplorer(explorer, currentModule.primaryAccountStoreEntryID) Then
                createLogEntry(Information, "Hiding the Defender UI. The status is empty or a non-primary account is selected.")
                Me.Hide()
            End If
        Catch ex As Exception
            createLogEntry(Error_, "An exception was thrown in the Defender form region: the ADXFolderSwitch event ended with an error.", ex:=ex)
        End Try
    End Sub

    Private Sub DefenderFormRegion_ADXBeforeFormShow() Handles Me.ADXBeforeFormShow
        Try
            createLogEntry(Debug_, "DefenderFormRegion_ADXBeforeFormShow")
            ' Posts the resize message before the region is shown, so the height is worked out
            ' from the control's current content.
            ADXPostMessage(Me.Handle, Nothing)
        Catch ex As Exception
            createLogEntry(Error_, "An exception was thrown while evaluating the ", ex:=ex)
        End Try
    End Sub
End Class
