''' <summary>
''' Total = max(Timeout, 300 ms) + background extra + attachment timeout, all in milliseconds.
''' </summary>
Public Class CheckTimeoutCalculator
    Private ReadOnly Property MinimumTimeout As TimeSpan = TimeSpan.FromMilliseconds(300)
    Private Property AttachmentScanningEnabled As Boolean
    Private Property AttachmentCount As Integer
    Private Property Timeout As TimeSpan
    Private Property AttachmentScanningTimeout As TimeSpan
    Private Property CheckedOnMainThread As Boolean

    'As part of the AV V2 project, we are starting with the simplest implementation of AV V2, which is to run all attachment AV V2 Checks for background Checks as well as main thread checks.
    'This means that the user facing timeout would correspond to the full time it would take to fully check an email with attachment checks enabled. We use the attachment timeout in
    'the main thread call to know when to give up and send an email. The remaining time it takes to do the attachment scanning is spent in a loading dialog presented to the user while
    'the email is locked.

    'Because the LockCheck process can repeat itself over many seconds (IE currently waits around 6-8 seconds). We use a multiplier to increase the timeout for background checks.
    'This tells the background process to continue trying (presumabley with another timeout later) until it gives us a check result. This should mean that in the long term we shouldn't
    'lose any background checks unless the email is unreasonably large, or one of our systems is down or intentionally blocked.
    Private ReadOnly Property BackgroundCheckMultiplier As Integer = 7

#Region "Constructors"
    Public Sub New(timeout As Integer, attachmentScanningTimeout As Integer, attachmentContentScanningEnabled As Boolean, attachmentCount As Integer, checkedOnMainThread As Boolean)
        Me.Timeout = TimeSpan.FromMilliseconds(timeout)
        Me.AttachmentScanningTimeout = TimeSpan.FromMilliseconds(attachmentScanningTimeout)
        Me.AttachmentScanningEnabled = attachmentContentScanningEnabled
        Me.AttachmentCount = attachmentCount
        Me.CheckedOnMainThread = checkedOnMainThread
    End Sub

    Public Sub New(timeout As Integer, attachmentScanningTimeout As Integer, attachmentContentScanningEnabled As Boolean, attachmentCount As Integer)
        Me.New(timeout, attachmentScanningTimeout, attachmentContentScanningEnabled, attachmentCount, True)
    End Sub

    ''' <summary>
    ''' No attachment scanning, and checked on the main thread.
    ''' </summary>
    Public Sub New(timeout As Integer)
        Me.New(timeout, 0, False, 0)
    End Sub

#End Region

    Public Function CalculateTotalTimeout() As TimeSpan
        ' For example, timeout 1000, attachment timeout 5000, scanning on, 2 attachments,
        ' background: 1000 + 6000 + 5000 = 12000 ms. On the main thread it is 6000 ms.
        Return CalculateBaseTimeout() + CalculatedBackgroundCheckTimeout() + CalculateAttachmentScanningTimeout()
    End Function

    Private Function CalculateBaseTimeout() As TimeSpan
        Return If(Timeout < MinimumTimeout, MinimumTimeout, Timeout)
    End Function

    Private Function CalculatedBackgroundCheckTimeout() As TimeSpan
        If CheckedOnMainThread Then
            Return TimeSpan.Zero
        Else
            'If we are checking on the background thread then we give the process the multiplied timeout
            Return TimeSpan.FromMilliseconds(Me.Timeout.TotalMilliseconds * (Me.BackgroundCheckMultiplier - 1))
        End If
    End Function

    Private Function CalculateAttachmentScanningTimeout() As TimeSpan
        ' If we have attachments then we want to increase the timeout by the specified attachmentscanningtimeout
        If Me.AttachmentScanningEnabled AndAlso Me.AttachmentCount > 0 AndAlso AttachmentScanningTimeout > TimeSpan.Zero Then
            Return AttachmentScanningTimeout
        Else
            Return TimeSpan.Zero
        End If
    End Function
End Class
