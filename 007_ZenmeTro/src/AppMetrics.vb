' Provides one shared App.Metrics root that is built lazily and thread-safely the first time
' Instance is read. That root writes its metrics to a local text file. Building it also starts a
' scheduler that periodically runs every report runner. The report runs use the UI context's
' cancellation token. The private constructor leaves Instance as the only way to reach the
' metrics.
Imports App.Metrics
Imports App.Metrics.Formatters.Ascii
Imports App.Metrics.Reporting.TextFile
Imports App.Metrics.Scheduling
Imports System.Threading

Public NotInheritable Class AppMetrics
    Private Shared ReadOnly _instance As New Lazy(Of IMetricsRoot)(AddressOf ValueFactory, LazyThreadSafetyMode.ExecutionAndPublication)
    Private Shared _scheduler As AppMetricsTaskScheduler

    Public Shared ReadOnly Property Instance As IMetricsRoot
        Get
            Return _instance.Value
        End Get
    End Property

    Private Shared Function ValueFactory() As IMetricsRoot
        Dim metrics = New MetricsBuilder().Configuration.Configure(
            Sub(options)
                options.DefaultContextLabel = "outlookcomaddin"
            End Sub).Report.ToTextFile(
            Sub(options)
                options.OutputPathAndFileName = Consts.MetricsLocalTextFile
                options.AppendMetricsToTextFile = False
                ' When the nullable default interval is Nothing, zero is used here and for the
                ' scheduler below, so both read the same setting.
                options.FlushInterval = If(Consts.MetricsReportingDefaultInterval, TimeSpan.Zero)
                options.MetricsOutputFormatter = New MetricsTextOutputFormatter()
            End Sub).Build()

        _scheduler = New AppMetricsTaskScheduler(
            If(Consts.MetricsReportingDefaultInterval, TimeSpan.Zero),
            Async Function()
                Await Task.WhenAll(metrics.ReportRunner.RunAllAsync(Zenbetra.Common.Windows.WindowsAPIManager.UIContext.CancellationTokenSource.Token))
            End Function)

        ' The scheduler is created and started inside the factory, so reporting begins exactly
        ' once, on the first access to Instance.
        _scheduler.Start()

        Return metrics
    End Function

    Private Sub New()
    End Sub
End Class
