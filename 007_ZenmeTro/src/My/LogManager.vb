Imports NLog

Namespace My

    ''' <summary>
    ''' The add-in's NLog loggers: Local (the add-in's own log), Remote (entries meant for the
    ''' service), Startup and Statistics. Their targets come from NLog\NLog.config.
    ''' </summary>
    Public NotInheritable Class LogManager
        Public Shared ReadOnly Local As Logger = NLog.LogManager.GetLogger("Local")
        Public Shared ReadOnly Remote As Logger = NLog.LogManager.GetLogger("Remote")
        Public Shared ReadOnly Startup As Logger = NLog.LogManager.GetLogger("Startup")
        Public Shared ReadOnly Statistics As Logger = NLog.LogManager.GetLogger("Statistics")

        Private Sub New()
        End Sub
    End Class

End Namespace
