''' <summary>
''' Kinds of alert, numbered from zero in declaration order.
''' </summary>
Public Enum AlertType

    Compliance = 0

    MaliciousMailbox

    ApplicationLogs

End Enum
