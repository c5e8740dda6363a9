' Exposes the base class's default measure and arrange passes as public methods, so other code can
' invoke the standard layout sizing directly.
Imports System.Windows

Public Class DefenderControl
    Public Function GetCalledMeasureOverride(ByVal constraint As Size) As Size
        Return MyBase.MeasureOverride(constraint)
    End Function

    Public Function GetCalledArrangeOverride(ByVal constraint As Size) As Size
        Return MyBase.ArrangeOverride(constraint)
    End Function
End Class
