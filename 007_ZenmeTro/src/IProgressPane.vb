''' <summary>
''' Contract for a progress pane that is displayed with a context, reported to, closed and queried.
''' </summary>
Public Interface IProgressPane
    Sub Display(ByVal context As Object)
    Sub Close()
    Sub Report()
    Function IsVisible() As Boolean
End Interface
