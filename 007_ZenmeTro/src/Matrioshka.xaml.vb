' Code-behind for a XAML element that exposes its task pane panel to callers.
Option Explicit On

Imports System.Windows.Controls

Partial Public Class Matrioshka

    Public Sub New()
        InitializeComponent()
    End Sub

    Public ReadOnly Property TaskPane As StackPanel
        Get
            Return Me.TaskPaneContent
        End Get
    End Property

End Class
