' Gathers diagnostic data for a support form and also provides two progress panes for attachment
' scanning. Run works on the caller's thread and computes, in order, the default store's size,
' folder and item counts, Exchange online state, two reachability checks, proxy use and add-in
' resiliency registry keys. It sends each result to the form's view model through the UI
' synchronization context as soon as that result is known. GetStorageSize serves both Run and
' LogStorageInfo. Each progress indicator keeps one lazily created instance that wraps a WPF
' window and marshals its Close and Report calls to that window's dispatcher.
Imports AddinExpress.MSO
Imports System.Runtime.InteropServices
Imports Redemption

''' <summary>
''' The counters are shared fields, so two overlapping Run calls would add into the same totals; Run
''' resets them only when it finishes.
''' </summary>
Public Class SupportFormInfoExtractor

    ''' <summary>
    ''' Starts at -1 because the recursion increments it for the IPM root too, so only folders below
    ''' the root are counted; for example, a root with two visible subfolders gives -1+1+1+1 = 2.
    ''' </summary>
    Private Shared _foldersCount As Long = -1
    ''' <summary>
    ''' Unsigned sum of item counts over every visited folder, the root included; hidden and search
    ''' subtrees add nothing.
    ''' </summary>
    Private Shared _itemsCount As ULong = 0
    ''' <summary>
    ''' The parameter must be a SupportFormVM; otherwise DirectCast throws before the Try, so the
    ''' exception reaches the caller and the counters are not reset.
    ''' </summary>
    Public Shared Sub Run(ByVal parameter As Object)
        Dim supportVm = DirectCast(parameter, Zenbetra.Outlook.WPF.ViewModels.SupportFormVM)
        ' Used only when the internet watcher still needs initializing further down.
        Dim cancelToken = Zenbetra.Common.Windows.WindowsAPIManager.UIContext.CancellationTokenSource.Token
        Dim mapiSession = Zenbetra.MAPI.MAPIManager.RdoSession()
        ' GetStorageSize catches its own errors and returns "-" for them, so the size is settled
        ' before the first UI update.
        Dim profileSize = SupportFormInfoExtractor.GetStorageSize()
        Try
            ' Every UI update follows this pattern: take the shared lock, then call Send, which is
            ' synchronous, so the worker waits until the UI thread has set the property; setter
            ' errors are logged inside the lambda on the UI thread.
            SyncLock Zenbetra.Common.Windows.WindowsAPIManager.UIContext.SyncObject
                Try
                    Zenbetra.Common.Windows.WindowsAPIManager.UIContext.Context.Send(Sub()
                                                                                        Try
                                                                                            supportVm.SupportData.ProfileSize = profileSize
                                                                                        Catch ex As Exception
                                                                                            ZenmeTro.My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
                                                                                        End Try
                                                                                    End Sub, Nothing)
                Catch ex As ComponentModel.InvalidAsynchronousStateException
                    ' If Send fails this way, the error is logged and Run goes on to the next
                    ' step, so one missed update does not stop later ones.
                    ZenmeTro.My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
                End Try
            End SyncLock
            ' Must run before the next block reads the counters; if the default store cannot be
            ' opened, they stay at -1 and 0 and the form shows "-1" and "0".
            ExtractNumbers()

            SyncLock Zenbetra.Common.Windows.WindowsAPIManager.UIContext.SyncObject
                Try
                    Zenbetra.Common.Windows.WindowsAPIManager.UIContext.Context.Send(Sub()
                                                                                        Try
                                                                                            supportVm.SupportData.FoldersCount = CStr(_foldersCount)
                                                                                            supportVm.SupportData.EmailsCount = CStr(_itemsCount)
                                                                                        Catch ex As Exception
                                                                                            ZenmeTro.My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
                                                                                        End Try
                                                                                    End Sub, Nothing)
                Catch ex As ComponentModel.InvalidAsynchronousStateException
                    ZenmeTro.My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
                End Try
            End SyncLock
            ' used connection to Exchange
            Dim exchangeConnectionStatus As Boolean = Not mapiSession.Offline
            SyncLock Zenbetra.Common.Windows.WindowsAPIManager.UIContext.SyncObject
                Try
                    Zenbetra.Common.Windows.WindowsAPIManager.UIContext.Context.Send(Sub()
                                                                                        Try
                                                                                            supportVm.SupportData.ExchangeConnectionStatus = exchangeConnectionStatus
                                                                                        Catch ex As Exception
                                                                                            ZenmeTro.My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
                                                                                        End Try
                                                                                    End Sub, Nothing)
                Catch ex As ComponentModel.InvalidAsynchronousStateException
                    ZenmeTro.My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
                End Try
            End SyncLock
            ' A Nothing IsInternetAvailable is taken as a sign that the watcher has not been set
            ' up yet, and Instance is used only after this check.
            If InternetConnectionWatcher.IsInternetAvailable Is Nothing Then
                InternetConnectionWatcher.Initialize(cancelToken)
            End If
            ' Two checks run one after the other, first with Everything and then with WebZenbetra,
            ' and each result is sent on its own; the worker waits for each check to return.
            Dim allTargetsConnectionStatus As Boolean = InternetConnectionWatcher.Instance.CheckForInternetConnection(InternetConnectionCheckOptions.Everything)

            SyncLock Zenbetra.Common.Windows.WindowsAPIManager.UIContext.SyncObject
                Try
                    Zenbetra.Common.Windows.WindowsAPIManager.UIContext.Context.Send(Sub()
                                                                                        Try
                                                                                            supportVm.SupportData.InternetConnectionStatus = allTargetsConnectionStatus
                                                                                        Catch ex As Exception
                                                                                            ZenmeTro.My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
                                                                                        End Try
                                                                                    End Sub, Nothing)
                Catch ex As ComponentModel.InvalidAsynchronousStateException
                    ZenmeTro.My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
                End Try
            End SyncLock

            'Check the connection to Zenbetra API
            Dim zenbetraConnectionStatus As Boolean = InternetConnectionWatcher.Instance.CheckForInternetConnection(InternetConnectionCheckOptions.WebZenbetra)
            SyncLock Zenbetra.Common.Windows.WindowsAPIManager.UIContext.SyncObject
                Try
                    Zenbetra.Common.Windows.WindowsAPIManager.UIContext.Context.Send(Sub()
                                                                                        Try
                                                                                            supportVm.SupportData.ZenbetraConnectionStatus = zenbetraConnectionStatus
                                                                                        Catch ex As Exception
                                                                                            ZenmeTro.My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
                                                                                        End Try
                                                                                    End Sub, Nothing)
                Catch ex As ComponentModel.InvalidAsynchronousStateException
                    ZenmeTro.My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
                End Try
            End SyncLock
            ' used proxy?
            Dim isProxyActive As Boolean = False
            ' GetProxy returns the destination itself when a request would go direct, so a proxy
            ' counts as active only when the returned URI differs; for example, a bypassed domain
            ' gives the same URI and False.
            Dim defaultProxy As Net.IWebProxy = Net.WebRequest.DefaultWebProxy
            If defaultProxy IsNot Nothing Then
                ' CR_Domain must parse as an absolute URI; if it does not, New Uri throws into the
                ' outer Catch, the registry step is skipped, and the counters are still reset.
                Dim domainUri As New Uri(Module1.CR_Domain)
                Dim proxyUri As Uri = defaultProxy.GetProxy(domainUri)
                If Not String.IsNullOrWhiteSpace(proxyUri.AbsoluteUri) AndAlso proxyUri.AbsoluteUri <> domainUri.AbsoluteUri Then
                    isProxyActive = True
                End If
            End If
            SyncLock Zenbetra.Common.Windows.WindowsAPIManager.UIContext.SyncObject
                Try
                    Zenbetra.Common.Windows.WindowsAPIManager.UIContext.Context.Send(Sub()
                                                                                        Try
                                                                                            supportVm.SupportData.ProxyDetected = isProxyActive
                                                                                        Catch ex As Exception
                                                                                            ZenmeTro.My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
                                                                                        End Try
                                                                                    End Sub, Nothing)
                Catch ex As ComponentModel.InvalidAsynchronousStateException
                    ZenmeTro.My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
                End Try
            End SyncLock
            ' Gets one line for each key, from that key's ToString.
            Dim sb As New Text.StringBuilder
            Dim objectKeys As List(Of Zenbetra.Outlook.Filters.RegistryKeyWrapper) = New List(Of Zenbetra.Outlook.Filters.RegistryKeyWrapper)

            Try
                ' Keys are looked up for the host's major version; on failure the error text is
                ' appended instead, so the form still gets a non-empty entry.
                objectKeys = Zenbetra.Outlook.Filters.RegistryHelper.GetAddinResiliencyKeys(AddinModule.CurrentInstance.HostMajorVersion).ToList
                For Each objectKey In objectKeys
                    sb.AppendLine(objectKey.ToString())
                Next
            Catch ex As Exception
                Dim errorMessage As String = "Error on extracting registry keys"
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.Error, errorMessage, "", ex, "", "")
                sb.AppendLine(errorMessage)
            End Try
            SyncLock Zenbetra.Common.Windows.WindowsAPIManager.UIContext.SyncObject
                Try
                    Zenbetra.Common.Windows.WindowsAPIManager.UIContext.Context.Send(Sub()
                                                                                        ' Setter errors are ignored here without a log
                                                                                        ' entry, and the outer Catch takes any exception
                                                                                        ' from Send and logs it through createLogEntry
                                                                                        ' instead of LogManager.
                                                                                        Try
                                                                                            supportVm.SupportData.RegistryData = sb.ToString()
                                                                                        Catch ex As Exception
                                                                                        End Try
                                                                                    End Sub, Nothing)
                Catch ex As Exception
                    createLogEntry(Zenbetra.Common.Logging.LogEntryType.Error, "Error on updating UI thread with registry data", "", ex, "", "")
                End Try
            End SyncLock
        Catch ex As Exception
            ' Any exception that escapes a step ends Run here and skips every step after it; it is
            ' logged with an empty caller name.
            ZenmeTro.My.LogManager.Local.[Error](ex, String.Empty)
        Finally
            ' The counters are reset even after an error, so the next Run starts from the initial values.
            _foldersCount = -1
            _itemsCount = 0
        End Try
    End Sub

    ''' <summary>
    ''' To have a possibility to extract values for nested local variables is to move the code into a nested method.
    ''' The other solution would be to change a type of _foldersCount and _itemsCount variables inside the enclosing method to System.Nullable.
    ''' </summary>
    Private Shared Sub ExtractNumbers()
        ' Declared before the Try so the Finally can release whatever was acquired before a
        ' failure.
        Dim rdoStores As Redemption.RDOStores = Nothing
        Dim rdoStore As Redemption.RDOStore = Nothing
        Dim rdoRootFolder As Redemption.RDOFolder = Nothing

        Try
            Dim storePath = String.Empty

            ' Only the profile's default store is walked, so folders in other stores do not enter
            ' the counts.
            rdoStores = Zenbetra.MAPI.MAPIManager.RdoSession.Stores
            rdoStore = rdoStores.DefaultStore
            rdoRootFolder = rdoStore.IPMRootFolder

            ZenmeTro.My.LogManager.Local.Debug($"Getting the folders and items count. The root folder name is {rdoRootFolder.Name}")
            ' The recursive overload starts from the IPM root and updates the shared counters
            ' directly.
            SupportFormInfoExtractor.ExtractNumbers(rdoRootFolder)
        Catch ex As Exception
            ZenmeTro.My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
        Finally
            ' References are released in the reverse order they were taken, and only those that
            ' are not Nothing.
            If rdoRootFolder IsNot Nothing Then
                Marshal.ReleaseComObject(rdoRootFolder)
                rdoRootFolder = Nothing
            End If

            If rdoStore IsNot Nothing Then
                Marshal.ReleaseComObject(rdoStore)
                rdoStore = Nothing
            End If

            If rdoStores IsNot Nothing Then
                Marshal.ReleaseComObject(rdoStores)
                rdoStores = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' To have a possibility to extract values for nested local variables is to move the code into a nested method.
    ''' The other solution would be to change a type of _foldersCount and _itemsCount variables inside the enclosing method to System.Nullable.
    ''' </summary>
    Private Shared Sub ExtractNumbers(ByVal rdoFolder As Redemption.RDOFolder)
        ' Visits one folder, adds its items and itself to the counters, then recurses into each
        ' subfolder that is neither hidden nor a search folder.
        Dim rdoSubFolders As Redemption.RDOFolders = Nothing
        Dim rdoItems As Redemption.RDOItems = Nothing
        ' Passed as the key to Fields so each subfolder's hidden flag can be read.
        Dim pidTagAttrHidden As Object = &H10F4000B

        Try
            ' This folder's items are counted before its subfolders, and this includes the root.
            rdoItems = rdoFolder.Items
            ZenmeTro.My.LogManager.Local.Debug($"Folder name {rdoFolder.Name} with {rdoItems.Count} items is processed.")
            _itemsCount += CULng(rdoItems.Count)
            ' If Items or Count throws, this folder is not counted and its subfolders are not
            ' visited; the error is only logged.
            _foldersCount += 1

            rdoSubFolders = rdoFolder.Folders

            ' The collection is indexed from 1 to Count, and an empty collection skips the loop.
            For index As Integer = 1 To rdoSubFolders.Count
                Dim rdoSubFolder As Redemption.RDOFolder = Nothing

                Try
                    rdoSubFolder = rdoSubFolders.Item(index)

                    ' A hidden subfolder is skipped along with its whole subtree.
                    If CBool(rdoSubFolder.Fields(pidTagAttrHidden)) Then
                        ZenmeTro.My.LogManager.Local.Debug($"The {rdoSubFolder.Name} hidden folder with {rdoItems.Count} items is skipped.")

                        ' Continue For still runs the Finally, so the skipped subfolder is
                        ' released.
                        Continue For
                    End If

                    ' Search folders show items that are stored in other folders, so counting them
                    ' would count those items twice.
                    If rdoSubFolder.FolderKind = rdoFolderKind.fkSearch Then
                        ZenmeTro.My.LogManager.Local.Debug($"The {rdoSubFolder.Name} search folder with {rdoItems.Count} items is skipped.")

                        Continue For
                    End If

                    SupportFormInfoExtractor.ExtractNumbers(rdoSubFolder)
                Catch ex As Exception
                    ' An error in one subfolder is logged, and the loop moves on to the next
                    ' sibling.
                    ZenmeTro.My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
                Finally
                    If rdoSubFolder IsNot Nothing Then
                        Marshal.ReleaseComObject(rdoSubFolder)
                        rdoSubFolder = Nothing
                    End If
                End Try
            Next
        Catch ex As Exception
            ZenmeTro.My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
        Finally
            ' The Items and Folders collections are released here, while each subfolder object was
            ' already released inside the loop.
            If rdoItems IsNot Nothing Then
                Marshal.ReleaseComObject(rdoItems)
                rdoItems = Nothing
            End If

            If rdoSubFolders IsNot Nothing Then
                Marshal.ReleaseComObject(rdoSubFolders)
                rdoSubFolders = Nothing
            End If
        End Try
    End Sub

#Region "Calculate total storage size."
    ''' <summary>
    ''' Returns a formatted size for a primary Exchange or PST store with an existing file, an empty
    ''' string when the path is blank or the file is missing, the trimmed enum name for other store
    ''' kinds, and "-" on any exception.
    ''' </summary>
    Private Shared Function GetStorageSize() As String
        Dim profileSize As String = String.Empty
        Dim rdoStores As Redemption.RDOStores = Nothing
        Dim rdoStore As Redemption.RDOStore = Nothing
        Try
            Dim sizeBytes As Double = 0
            Dim storePath = String.Empty

            rdoStores = Zenbetra.MAPI.MAPIManager.RdoSession.Stores
            rdoStore = rdoStores.DefaultStore
            ZenmeTro.My.LogManager.Local.Debug(String.Concat("Getting the storage size. The store kind is ", CStr(rdoStore.StoreKind)))

            ' A primary Exchange mailbox is measured by its OST file and PST stores by their PST
            ' file; Or evaluates both comparisons, which makes no difference here.
            If rdoStore.StoreKind = TxStoreKind.skPrimaryExchangeMailbox Then
                Dim exchangeMailboxStore As RDOExchangeMailboxStore = DirectCast(rdoStore, RDOExchangeMailboxStore)
                storePath = exchangeMailboxStore.OstPath
            ElseIf rdoStore.StoreKind = TxStoreKind.skPstUnicode Or rdoStore.StoreKind = TxStoreKind.skPstAnsi Then
                Dim pstStore As RDOPstStore = DirectCast(rdoStore, RDOPstStore)
                storePath = pstStore.PstPath
            Else
                'Do not collect any info for secondary Exchange accounts
                profileSize = [Enum].GetName(GetType(TxStoreKind), rdoStore.StoreKind).Substring(2)
            End If
            ' For other store kinds storePath stays empty, so the enum-derived text set above is
            ' returned unchanged.
            If Not String.IsNullOrWhiteSpace(storePath) Then
                Dim mailStoreFileInfo As New IO.FileInfo(storePath)
                If mailStoreFileInfo.Exists Then
                    ' File length in bytes, converted to Double so the divisions below keep their
                    ' fractions.
                    sizeBytes = mailStoreFileInfo.Length

                    Dim sizeCaptions As String() = New String() {"B", "KB", "MB", "GB", "TB"}
                    Dim captionIndex As Integer = 0
                    ' The loop stops at TB, so larger sizes stay in TB. sizeBytes is a Double, so
                    ' the "0.##" format shows up to two decimals.
                    While sizeBytes >= 1024 And captionIndex < sizeCaptions.Length - 1
                        captionIndex += 1
                        ' No rounding at each step. For example, 1,610,612,736 bytes becomes
                        ' 1,572,864, then 1,536, then 1.5, giving "1.5 GB".
                        sizeBytes = sizeBytes / 1024
                    End While

                    ' A file under 1024 bytes skips the loop, so 512 bytes gives "512 B".
                    profileSize = String.Format("{0:0.##} {1}", sizeBytes, sizeCaptions(captionIndex))
                End If

            End If
            Return profileSize
        Catch ex As Exception
            ' "-" marks a failure, which keeps it apart from the empty result for a missing file.
            profileSize = "-"
            ZenmeTro.My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
            Return profileSize
        Finally
            ' The store is released before the collection it came from.
            If rdoStore IsNot Nothing Then
                Marshal.ReleaseComObject(rdoStore)
                rdoStore = Nothing
            End If

            If rdoStores IsNot Nothing Then
                Marshal.ReleaseComObject(rdoStores)
                rdoStores = Nothing
            End If
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Writes a single Info log entry about the default store; the size comes from a separate
    ''' GetStorageSize call that opens its own store references.
    ''' </summary>
    Public Shared Sub LogStorageInfo()
        Dim storePath As String = String.Empty
        Dim rdoStores As Redemption.RDOStores = Nothing
        Dim rdoStore As Redemption.RDOStore = Nothing
        Try
            rdoStores = Zenbetra.MAPI.MAPIManager.RdoSession.Stores
            rdoStore = rdoStores.DefaultStore
            ' Removes the first two characters of the enum name, so skPstUnicode is logged as
            ' "PstUnicode".
            Dim storeKind As String = [Enum].GetName(GetType(TxStoreKind), rdoStore.StoreKind).Substring(2)
            If rdoStore.StoreKind = TxStoreKind.skPrimaryExchangeMailbox Then
                Dim exchangeMailboxStore As RDOExchangeMailboxStore = DirectCast(rdoStore, RDOExchangeMailboxStore)
                storePath = exchangeMailboxStore.OstPath
            ElseIf rdoStore.StoreKind = TxStoreKind.skPstUnicode Or rdoStore.StoreKind = TxStoreKind.skPstAnsi Then
                Dim pstStore As RDOPstStore = DirectCast(rdoStore, RDOPstStore)
                storePath = pstStore.PstPath
            End If
            Dim storageSize As String = String.Empty
            Dim creationDate As String = String.Empty
            ' Size and creation date are filled only when a path was found, but the log line is
            ' written even when both are empty.
            If Not String.IsNullOrWhiteSpace(storePath) Then
                storageSize = SupportFormInfoExtractor.GetStorageSize()

                Dim mailStoreFileInfo As New IO.FileInfo(storePath)
                If mailStoreFileInfo.Exists Then
                    ' ToString uses the current culture's date format, so the logged text differs
                    ' by locale.
                    creationDate = mailStoreFileInfo.CreationTimeUtc.ToString()
                End If
            End If


            ' The entry goes through createLogEntry, while failures go through LogManager in the
            ' Catch.
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.Info, $"Mail Store Information, Type: {storeKind}, Size: {storageSize}, Filepath: {storePath}, Created at: {creationDate} (UTC)", "", Nothing, "", "")
        Catch ex As Exception
            ZenmeTro.My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
        Finally
            If rdoStore IsNot Nothing Then
                Marshal.ReleaseComObject(rdoStore)
                rdoStore = Nothing
            End If

            If rdoStores IsNot Nothing Then
                Marshal.ReleaseComObject(rdoStores)
                rdoStores = Nothing
            End If
        End Try
    End Sub
End Class

''' <summary>
''' Progress pane for attachment scanning that uses AnimatedProgressWindow; Pane gives the one
''' shared instance, and each Display replaces the window that Close and Report act on.
''' </summary>
Public Class AnimatedAttachmentScanningProgressIndicator
    Implements IProgressPane

#Region " Module property row "
    Private _module As AddinModule = Nothing
#End Region

    ''' <summary>
    ''' Stays Nothing until the first Display, so Close or Report before then throw inside their Try
    ''' and only log.
    ''' </summary>
    Private _report As Zenbetra.Outlook.WPF.AnimatedProgressWindow = Nothing

    ''' <summary>
    ''' Private, so Pane is the only way to get an instance.
    ''' </summary>
    Private Sub New()
        Me._module = AddinModule.CurrentInstance
    End Sub
    Private Shared _pane As AnimatedAttachmentScanningProgressIndicator = Nothing
    ''' <summary>
    ''' Creates the instance on first access and returns the same object afterwards.
    ''' </summary>
    Public Shared ReadOnly Property Pane As AnimatedAttachmentScanningProgressIndicator
        Get
            If _pane Is Nothing Then
                _pane = New AnimatedAttachmentScanningProgressIndicator
            End If
            Return _pane
        End Get
    End Property

    Public Sub Display(ByVal context As Object) Implements IProgressPane.Display
        Try
            ' A new window is created on each call, and the field then points at the latest one.
            _report = New Zenbetra.Outlook.WPF.AnimatedProgressWindow()
            Helper.DisplayModalWindow(_report, context, String.Empty)
        Catch ex As Exception
            ZenmeTro.My.LogManager.Local.[Error](ex, "An error while trying to display a progress bar indicator for attachment scanning.")
        End Try

    End Sub


    Public Sub Close() Implements IProgressPane.Close
        Try
            ' Invoke runs the close on the window's dispatcher thread at Background priority and
            ' blocks the caller until it runs, so this can be called from a worker thread.
            _report.Dispatcher.Invoke(new Action(Sub()
                                                     _report.Close()
                                                 End Sub), Windows.Threading.DispatcherPriority.Background)
        Catch ex As Exception
            ZenmeTro.My.LogManager.Local.[Error](ex, "An error while trying to close a progress bar indicator for attachment scanning.")
        End Try
    End Sub


    Public Sub Report() Implements IProgressPane.Report
        Try
            _report.Dispatcher.Invoke(new Action(Sub()
                                                     ' Invoke waits only until this call returns, not for
                                                     ' any progress work it starts.
                                                     _report.UpdateProgressAutomaticallyAsync()
                                                 End Sub), Windows.Threading.DispatcherPriority.Background)
        Catch ex As Exception
            ZenmeTro.My.LogManager.Local.[Error](ex, "An error while trying to report a progress on a pane for attachment scanning.")
        End Try
    End Sub


    ''' <summary>
    ''' Returns False before the first Display; reading the window's IsVisible must happen on the
    ''' window's thread, because WPF objects reject access from other threads.
    ''' </summary>
    Public Function IsVisible() As Boolean Implements IProgressPane.IsVisible
        If _report IsNot Nothing Then
            Return _report.IsVisible
        End If
        Return False
    End Function


End Class


''' <summary>
''' Same structure as the animated indicator but wraps SimpleProgressWindow; it has its own separate
''' singleton, so both instances can exist together.
''' </summary>
Public Class SimpleAttachmentScanningProgressIndicator
    Implements IProgressPane

#Region " Module property row "
    Private _module As AddinModule = Nothing
#End Region


    Private _report As Zenbetra.Outlook.WPF.SimpleProgressWindow = Nothing

    Private Sub New()
        Me._module = AddinModule.CurrentInstance
    End Sub

    ''' <summary>
    ''' Created lazily by Pane and reused afterwards, since the constructor is private.
    ''' </summary>
    Private Shared _pane As SimpleAttachmentScanningProgressIndicator = Nothing
    Public Shared ReadOnly Property Pane As SimpleAttachmentScanningProgressIndicator
        Get
            If _pane Is Nothing Then
                _pane = New SimpleAttachmentScanningProgressIndicator
            End If
            Return _pane
        End Get
    End Property

    Public Sub Display(ByVal context As Object) Implements IProgressPane.Display
        Try
            ' Each Display creates a fresh window, so Close and Report always act on the most
            ' recent one.
            _report = new Zenbetra.Outlook.WPF.SimpleProgressWindow()
            Helper.DisplayModalWindow(_report, context, String.Empty)
        Catch ex As Exception
            ZenmeTro.My.LogManager.Local.[Error](ex, "An error while trying to display a progress bar indicator for attachment scanning.")
        End Try
    End Sub


    Public Sub Close() Implements IProgressPane.Close
        Try
            ' The close is marshalled to the window's dispatcher at Background priority, and the
            ' caller waits for it.
            _report.Dispatcher.Invoke(new Action(Sub()
                                                     _report.Close()
                                                 End Sub), Windows.Threading.DispatcherPriority.Background)
        Catch ex As Exception
            ZenmeTro.My.LogManager.Local.[Error](ex, "An error while trying to close a progress bar indicator for attachment scanning.")
        End Try
    End Sub


    Public Sub Report() Implements IProgressPane.Report
        Try
            ' The update runs on the window's thread, so a worker thread can report progress
            ' through this method.
            _report.Dispatcher.Invoke(new Action(Sub()
                                                     _report.UpdateProgressAutomaticallyAsync()
                                                 End Sub), Windows.Threading.DispatcherPriority.Background)
        Catch ex As Exception
            ZenmeTro.My.LogManager.Local.[Error](ex, "An error while trying to report a progress on a pane for attachment scanning.")
        End Try
    End Sub


    Public Function IsVisible() As Boolean Implements IProgressPane.IsVisible
        ' False until Display has created a window; after that it reflects the window's own
        ' IsVisible.
        If _report IsNot Nothing Then
            Return _report.IsVisible
        End If
        Return False
    End Function


End Class
