' Stands in for the package App.Metrics.Reporting.TextFile (not served here): a reporter that
' writes each flush, through the chosen formatter, to a text file.
Imports System.IO
Imports System.Threading
Imports App.Metrics
Imports App.Metrics.Builder
Imports App.Metrics.Filters
Imports App.Metrics.Formatters
Imports App.Metrics.Reporting

Namespace App.Metrics.Reporting.TextFile

    Public Class MetricsReportingTextFileOptions
        Public Property OutputPathAndFileName As String
        Public Property AppendMetricsToTextFile As Boolean = True
        Public Property FlushInterval As TimeSpan
        Public Property MetricsOutputFormatter As IMetricsOutputFormatter
        Public Property Filter As IFilterMetrics
    End Class

    Public Class TextFileMetricsReporter
        Implements IReportMetrics

        Private ReadOnly _options As MetricsReportingTextFileOptions

        Public Sub New(options As MetricsReportingTextFileOptions)
            _options = options
            Filter = options.Filter
            FlushInterval = options.FlushInterval
            Formatter = options.MetricsOutputFormatter
        End Sub

        Public Property Filter As IFilterMetrics Implements IReportMetrics.Filter
        Public Property FlushInterval As TimeSpan Implements IReportMetrics.FlushInterval
        Public Property Formatter As IMetricsOutputFormatter Implements IReportMetrics.Formatter

        Public Async Function FlushAsync(metricsData As MetricsDataValueSource, Optional cancellationToken As CancellationToken = Nothing) As Task(Of Boolean) Implements IReportMetrics.FlushAsync
            Dim folder = Path.GetDirectoryName(Path.GetFullPath(_options.OutputPathAndFileName))
            Directory.CreateDirectory(folder)
            Using file As New FileStream(_options.OutputPathAndFileName, If(_options.AppendMetricsToTextFile, FileMode.Append, FileMode.Create), FileAccess.Write, FileShare.ReadWrite)
                Await Formatter.WriteAsync(file, metricsData, cancellationToken)
            End Using
            Return True
        End Function
    End Class

    Public Module MetricsTextFileReporterBuilder
        <System.Runtime.CompilerServices.Extension>
        Public Function ToTextFile(builder As IMetricsReportingBuilder, setupAction As Action(Of MetricsReportingTextFileOptions)) As IMetricsBuilder
            Dim options As New MetricsReportingTextFileOptions()
            setupAction(options)
            Return builder.Using(New TextFileMetricsReporter(options))
        End Function
    End Module

End Namespace
