' Runs a long-lived sampling loop that logs machine, process and MAPI session details for the
' current (Outlook) process. Run first writes a one-off snapshot to the Startup logger: machine
' memory and OS, process and main-module version data, Exchange connection settings and an SSD
' check. It then repeatedly writes CPU, memory, account and store details to the Statistics
' logger. The shared GatherStatistics and RefreshInterval properties steer the loop from other
' threads. Leaving the loop, or cancellation during the pause between passes, releases the MAPI
' session.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports AddinExpress.MSO
Imports NLog
Imports Redemption
Imports Zenbetra

''' <summary>
''' Class using to monitor Outlook's processor time and memory usage
''' </summary>
Public Class StatisticsGathering

  ''' <summary>
  ''' Taken only by the two setters, so concurrent writes are serialised; the getters read the
  ''' fields without it.
  ''' </summary>
  Private Shared _syncObject As New Object()
  ''' <summary>
  ''' Starts True, so Run keeps sampling until a caller sets GatherStatistics to False; the loop
  ''' checks it only at the top of each pass.
  ''' </summary>
  Private Shared _gatherStatistics As Boolean = True

  ''' <summary>
  ''' The default of 0 means no timed pause: after each pass Run waits on the add-in's
  ''' StatisticsDaemonResetEvent instead of a timer.
  ''' </summary>
  Private Shared _refreshInterval As Integer = 0

  ''' <summary>
  ''' Gets or sets the refresh interval in milliseconds.
  ''' </summary>
  Public Shared Property RefreshInterval As Integer
    Get
      Return _refreshInterval
    End Get
    Set(value As Integer)
      SyncLock _syncObject
        ' Negative values are dropped and the previous interval is kept; for example, setting 1000
        ' and then -5 leaves 1000.
        If value >= 0 Then
          _refreshInterval = value
        End If
      End SyncLock
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets a value indicating whether the gathering statistics should be
  ''' executed.
  ''' </summary>
  Public Shared Property GatherStatistics As Boolean
    Get
      Return _gatherStatistics
    End Get
    Set(value As Boolean)
      SyncLock _syncObject
        _gatherStatistics = value
      End SyncLock
    End Set
  End Property

  ''' <summary>
  ''' As an Async Sub it cannot be awaited and its exceptions never reach a caller, so every failure
  ''' is caught and logged inside. The token arrives as Object and is unboxed below, so any other
  ''' argument type ends the run through the general handler at the bottom.
  ''' </summary>
  Public Shared Async Sub Run(cancelToken As Object)

    Try

      Dim token As CancellationToken = CType(cancelToken, CancellationToken)

      ' Writes a blank-line-padded start marker that separates each run's samples in the
      ' Statistics log.
      My.LogManager.Statistics.Info(Environment.NewLine & Environment.NewLine & "----------------------- Start ---------------------" & Environment.NewLine)

      Dim performanceCounterCpu As PerformanceCounter
      Dim performanceCounterRam As PerformanceCounter

      Dim performanceCounterOutlookCpu As PerformanceCounter

      Dim fileVersionInfo As FileVersionInfo = Nothing

      Dim currentProccess As Process = Nothing

      Dim mainModule As ProcessModule = Nothing

      ' A failure anywhere in the one-off snapshot is logged and skipped. Run still enters the
      ' sampling loop with whatever counters and process objects were created before the failure.
      Try

        'Create counters to get CPU and RAM status
        performanceCounterCpu = New PerformanceCounter("Processor", "% Processor Time", "_Total")
        ' Available MBytes is free physical memory in megabytes, and that is the value the loop's
        ' RAM line prints.
        performanceCounterRam = New PerformanceCounter("Memory", "Available MBytes")

        With My.LogManager.Startup
          .Info("The total amount of physical memory for the computer: {0}", My.Computer.Info.TotalPhysicalMemory)
          .Info("The total amount of virtual address space available for the computer: {0}", My.Computer.Info.TotalVirtualMemory)
          .Info("The current UI culture installed with the operating system: {0}", My.Computer.Info.InstalledUICulture)
          .Info("The full operating system name: {0}", My.Computer.Info.OSFullName)
          .Info("The platform identifier for the operating system of the computer: {0}", My.Computer.Info.OSPlatform)
          .Info("The version of the computer's operating system: {0}", My.Computer.Info.OSVersion)

          'and Outlook system counter (by its name)
          currentProccess = Process.GetCurrentProcess()
          ' The Process category sums over all processors, so this value can exceed 100 on
          ' multi-core machines.
          performanceCounterOutlookCpu = New PerformanceCounter("Process", "% Processor Time", currentProccess.ProcessName)

          .Info("MAPIVersion - {0}", MAPI.MAPIManager.RdoSession.MAPIVersion)

          .Info("The Outlook process name: " & currentProccess.ProcessName)
          .Info("The Outlook process start time: " & currentProccess.StartTime)

          mainModule = currentProccess.MainModule
          .Info("The Outlook main module path: " & mainModule.FileName)

          fileVersionInfo = mainModule.FileVersionInfo
          .Info("The Outlook main module file version: " & fileVersionInfo.FileVersion)
          .Info("The Outlook main module is patched: " & fileVersionInfo.IsPatched.ToString())
          .Info("The Outlook main module is pre-release: " & fileVersionInfo.IsPreRelease.ToString())
          .Info("The Outlook main module is private build: " & fileVersionInfo.IsPrivateBuild.ToString())
          .Info("The Outlook main module is special build: " & fileVersionInfo.IsSpecialBuild.ToString())
          .Info("The Outlook main module language: " & fileVersionInfo.Language)
          .Info("The Outlook main module product version: " & fileVersionInfo.ProductVersion)

          Dim startInfo As ProcessStartInfo = currentProccess.StartInfo
          .Info("The Outlook arguments: " & startInfo.Arguments)
          .Info("The Outlook process is run with a user name: " & startInfo.UserName)
          .Info("The Outlook process verb: " & startInfo.Verb)
          .Info("The Outlook process window style: " & startInfo.WindowStyle.ToString())
          .Info("The Outlook process working directory: " & startInfo.WorkingDirectory)

          ' Exchange server and RPC-over-HTTP settings are logged only when the session has an
          ' Exchange connection.
          If MAPI.MAPIManager.RdoSession.ExchangeConnectionMode <> rdoExchangeConnectionMode.olNoExchange Then
            .Info("ExchangeConnectionMode - {0}", MAPI.MAPIManager.RdoSession.ExchangeConnectionMode)
            .Info("ExchangeMailboxServerName - {0}", MAPI.MAPIManager.RdoSession.ExchangeMailboxServerName)
            .Info("ExchangeMailboxServerVersion - {0}", MAPI.MAPIManager.RdoSession.ExchangeMailboxServerVersion)

            .Info("ROH_AuthScheme - {0}", MAPI.MAPIManager.RdoSession.ExchangeConnectionProperties.ROH_AuthScheme)
            .Info("ROH_HttpFirstOnFast - {0}", MAPI.MAPIManager.RdoSession.ExchangeConnectionProperties.ROH_HttpFirstOnFast)
            .Info("ROH_HttpFirstOnSlow - {0}", MAPI.MAPIManager.RdoSession.ExchangeConnectionProperties.ROH_HttpFirstOnSlow)
            .Info("ROH_MutualAuthentication - {0}", MAPI.MAPIManager.RdoSession.ExchangeConnectionProperties.ROH_MutualAuthentication)
            .Info("ROH_OnlySSL - {0}", MAPI.MAPIManager.RdoSession.ExchangeConnectionProperties.ROH_OnlySSL)
            .Info("ROH_ProxyPrincipalName - {0}", MAPI.MAPIManager.RdoSession.ExchangeConnectionProperties.ROH_ProxyPrincipalName)
            .Info("ROH_ProxyServer - {0}", MAPI.MAPIManager.RdoSession.ExchangeConnectionProperties.ROH_ProxyServer)

          End If

          .Info("-------------------------------------------------------------------------------------")

          'Is a solid state drive check
          .Info("Getting the required information for detecting SSD vs. HDD installed...")
          ' Passes the first character of the main module's path, which is the drive letter for a
          ' path such as C:\..., so the check covers the drive the executable runs from.
          .Info("Is a solid state drive - {0}", Zenbetra.Common.Windows.WindowsAPIManager.WinAPI.IsSolidStateDrive(mainModule.FileName.ToCharArray()(0), My.LogManager.Startup))
          .Info("-------------------------------------------------------------------------------------")

        End With
      Catch ex As Exception
        My.LogManager.Local.Error(ex, "Startup logger.")
      End Try

      ' Re-evaluated only before each pass, so clearing GatherStatistics takes effect once the
      ' current pause ends; the session is then released below.
      Do While GatherStatistics

        ' Declared outside the Try so the Finally can release any COM object still held when an
        ' exception skips the per-item cleanup.
        Dim rdoAccounts As RDOAccounts = Nothing
        Dim rdoAccount As RDOAccount = Nothing
        Dim rdoStores As RDOStores = Nothing
        Dim rdoStore As IRDOStore = Nothing

        Try

          ' Checked at the start of each pass and again between accounts and stores; either exit
          ' still runs the Finally and then the session release after the loop.
          If token.IsCancellationRequested Then Exit Do

          With My.LogManager.Statistics

            'CPU usage (in percent)
            .Info("-------------------------------- dynamic ----------------------------------")
            Try
              ' Rate counters need two samples, so the first NextValue after creation returns 0;
              ' real CPU figures appear from the second pass on.
              .Info("Current CPU usage: " & performanceCounterCpu.NextValue.ToString() & " %")
              .Info("Current RAM usage: " & performanceCounterRam.NextValue.ToString() & " MB")
              .Info("Current Outlook's CPU usage: " & performanceCounterOutlookCpu.NextValue.ToString() & " %")
            Catch ex As Exception
              .Error(ex, "Can't retrieve RAM and CPU information.")
            End Try

            ' Process caches property values after the first read, so without Refresh every pass
            ' would repeat the first pass's memory and time figures.
            currentProccess.Refresh()
            .Info("Physical memory usage: {0}", currentProccess.WorkingSet64)
            .Info("Base priority: {0}", currentProccess.BasePriority)
            .Info("Priority class: {0}", currentProccess.PriorityClass)
            .Info("User processor time: {0}", currentProccess.UserProcessorTime)
            .Info("Privileged processor time: {0}", currentProccess.PrivilegedProcessorTime)
            .Info("Total processor time: {0}", currentProccess.TotalProcessorTime)
            .Info("PagedSystemMemorySize64: {0}", currentProccess.PagedSystemMemorySize64)
            .Info("PagedMemorySize64: {0}", currentProccess.PagedMemorySize64)
            .Info("Peak physical memory usage of the process: {0}", currentProccess.PeakWorkingSet64)
            .Info("Peak paged memory usage of the process: {0}", currentProccess.PeakPagedMemorySize64)
            .Info("Peak virtual memory usage of the process: {0}", currentProccess.PeakVirtualMemorySize64)
            .Info("The total amount of free physical memory for the computer: {0}", My.Computer.Info.AvailablePhysicalMemory)
            .Info("The total amount of the computer's free virtual address space: {0}", My.Computer.Info.AvailableVirtualMemory)

            Dim processes() As Process = Process.GetProcesses()
            .Info("Number of processes run on the " & Environment.MachineName() & " machine: " & processes.Length.ToString())
            rdoAccounts = MAPI.MAPIManager.RdoSession.Accounts


            If Not rdoAccounts Is Nothing Then
              Dim rdoAccountsCount = rdoAccounts.Count
              ' RDO collections are 1-based, so indexing runs from 1 to Count; a Count of 0 skips
              ' the loop.
              For index = 1 To rdoAccountsCount
                Try
                  rdoAccount = rdoAccounts(index)
                  .Info("Account Name: {0}", rdoAccount.Name)
                  .Info("Account Type : {0}", rdoAccount.AccountTypeStr)
                Catch e As Exception
                  My.LogManager.Local.Error(e, "Statistics logger. Accounts.")
                Finally
                  ' Each account is released as soon as it is logged and its variable cleared, so
                  ' the outer Finally never releases the same object twice.
                  If Not rdoAccount Is Nothing Then
                    Marshal.ReleaseComObject(rdoAccount)
                    rdoAccount = Nothing
                  End If
                End Try
              Next
              ' Cleared after release so that the outer Finally finds Nothing and skips it.
              Marshal.ReleaseComObject(rdoAccounts)
              rdoAccounts = Nothing
            End If

            If token.IsCancellationRequested Then Exit Do

            rdoStores = MAPI.MAPIManager.RdoSession.Stores

            If Not rdoStores Is Nothing Then
              Dim rdoStoresCount = rdoStores.Count
              For index = 1 To rdoStoresCount
                Try
                  rdoStore = rdoStores(index)
                  .Info("store kind: {0}", rdoStore.StoreKind)
                  .Info("is default: {0}", rdoStore.Default)
                  ' The store is cast to the RDO type that matches its StoreKind; any other kind
                  ' logs only its kind and default flag.
                  If rdoStore.StoreKind = TxStoreKind.skPstAnsi Or rdoStore.StoreKind = TxStoreKind.skPstUnicode Then
                    Dim pstStore As RDOPstStore = CType(rdoStore, RDOPstStore)
                    ' FileInfo.Length throws if the PST file is missing or unreadable; the Catch
                    ' below logs that, and the store is still released.
                    Dim f As New IO.FileInfo(pstStore.PstPath)
                    Dim filesize = f.Length
                    .Info("pst file path: {0}", pstStore.PstPath)
                    .Info("pst file size: {0} bytes", filesize)
                  ElseIf rdoStore.StoreKind = TxStoreKind.skPublicFolders Then
                    Dim exchangeStore As IRDOExchangeStore = CType(rdoStore, IRDOExchangeStore)
                    .Info("exchange store: {0}", exchangeStore.Name)

                  ElseIf rdoStore.StoreKind = TxStoreKind.skPrimaryExchangeMailbox Or rdoStore.StoreKind = TxStoreKind.skDelegateExchangeMailbox Then
                    Dim mailboxStore As RDOExchangeMailboxStore = CType(rdoStore, RDOExchangeMailboxStore)
                    .Info("exchange store: {0}", mailboxStore.Name)
                    .Info("store - daystokeepoffline: {0}", mailboxStore.DaysToKeepOffline)
                    .Info("store - monthstokeepoffline: {0}", mailboxStore.MonthsToKeepOffline)
                  End If
                Catch e As Exception
                  My.LogManager.Local.Error(e, "statistics logger. stores.")
                Finally
                  If Not rdoStore Is Nothing Then
                    Marshal.ReleaseComObject(rdoStore)
                    rdoStore = Nothing
                  End If
                End Try
              Next
              Marshal.ReleaseComObject(rdoStores)
              rdoStores = Nothing
            End If

          End With

        Catch ex As Exception
          ' Catches failures outside the per-item handlers, such as reading the Accounts or Stores
          ' collections; the pass ends and the loop continues after the pause.
          My.LogManager.Local.Error(ex, "Statistics logger. The dynamic part.")
        Finally

          ' These release only objects left set by an interrupted pass; the normal path has
          ' already cleared all four.
          If Not rdoStore Is Nothing Then
            Marshal.ReleaseComObject(rdoStore)
            rdoStore = Nothing
          End If

          If Not rdoAccount Is Nothing Then
            Marshal.ReleaseComObject(rdoAccount)
            rdoAccount = Nothing
          End If

          If Not rdoStores Is Nothing Then
            Marshal.ReleaseComObject(rdoStores)
            rdoStores = Nothing
          End If

          If Not rdoAccounts Is Nothing Then
            Marshal.ReleaseComObject(rdoAccounts)
            rdoAccounts = Nothing
          End If

        End Try

        ' Zero completes at once, and the setter rejects negatives, so the delay never gets an
        ' out-of-range value. Cancellation here raises TaskCanceledException, whose handler
        ' releases the session below.
        Await Task.Delay(TimeSpan.FromMilliseconds(RefreshInterval), token)

        ' With an interval of 0, this waits in 5-second slices. A signal starts the next pass at
        ' once. A timeout re-checks the interval and the token, so a non-zero interval or a
        ' cancellation ends the wait within about 5 seconds.
        Do While RefreshInterval = 0 And Not token.IsCancellationRequested
          ' sleep 5 sec
          If AddinModule.CurrentInstance.StatisticsDaemonResetEvent.WaitOne(TimeSpan.FromSeconds(5)) Then
            Exit Do
          End If
        Loop

      Loop

      ' Reached when GatherStatistics is cleared or the token is seen between passes; cancellation
      ' during Task.Delay goes to the TaskCanceledException handler instead.
      MAPI.MAPIManager.ReleaseSession()


    Catch ex As TaskCanceledException
      Try
        ' Releases the session only when the task really was cancelled; errors while logging or
        ' releasing are swallowed so that nothing escapes the Async Sub.
        If ex.Task.IsCanceled Then
          My.LogManager.Local.Error("The statistics logger has just finished its work.")
          MAPI.MAPIManager.ReleaseSession()
          My.LogManager.Local.Error("A statistics logger's session is released.")
        End If
      Catch e As Exception
      End Try

    Catch ex As Exception
      ' Logging is wrapped as well, because an exception leaving an Async Sub cannot be caught by
      ' any caller.
      Try
        My.LogManager.Local.Error(ex, "A statistics logger error.")
      Catch exOnError As Exception
      End Try
    End Try

  End Sub

End Class
