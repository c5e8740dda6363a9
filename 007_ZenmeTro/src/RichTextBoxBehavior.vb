' Adds an attached "Rtf" string property to RichTextBox so that bound RTF text can be shown in the
' box. Each new value starts the property-changed callback, which encodes the string as UTF-8 and
' loads it over the box's whole content. Data flows in one direction only, because nothing here
' writes user edits back to the property. Errors are logged and do not propagate.
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls


Public Class RichTextBoxBehavior

    ''' <summary>
    ''' The metadata registers OnRtfChanged as the change callback. Setting the same value again
    ''' does not trigger a reload.
    ''' </summary>
    Public Shared ReadOnly RtfProperty As DependencyProperty = _
          DependencyProperty.RegisterAttached("Rtf", GetType(String), GetType(RichTextBoxBehavior), _
          New FrameworkPropertyMetadata(AddressOf OnRtfChanged))

    <System.Windows.AttachedPropertyBrowsableForType(GetType(RichTextBox))> _
    Public Shared Function GetRtf(ByVal d As RichTextBox) As String

        Module1.createLogEntry(Zenbetra.Common.Logging.LogEntryType.Trace, "GetRtf Finished", "", Nothing, "", "")
        Return d.GetValue(RtfProperty)

    End Function

    Public Shared Sub SetRtf(ByVal d As RichTextBox, ByVal value As String)

        Try

            d.SetValue(RtfProperty, value)
            Module1.createLogEntry(Zenbetra.Common.Logging.LogEntryType.Trace, "SetRtf Finished", "", Nothing, "", "")

        Catch ex As Exception

            Module1.createLogEntry(Zenbetra.Common.Logging.LogEntryType.Error, "General error", "", Nothing, "", "")

        End Try

    End Sub

    ''' <summary>
    ''' An object that is not a RichTextBox makes the DirectCast throw. The Catch then handles it,
    ''' so the null check only guards against Nothing.
    ''' </summary>
    Public Shared Sub OnRtfChanged(ByVal d As DependencyObject _
         , ByVal e As DependencyPropertyChangedEventArgs)

        Try

            Dim richTextBox As RichTextBox = DirectCast(d, RichTextBox)
            If richTextBox IsNot Nothing Then
                SetValue(richTextBox, e.NewValue)
            End If

            Module1.createLogEntry(Zenbetra.Common.Logging.LogEntryType.Trace, "OnRtfChanged Finished", "", Nothing, "", "")

        Catch ex As Exception

            Module1.createLogEntry(Zenbetra.Common.Logging.LogEntryType.Error, "General error", "", Nothing, "", "")

        End Try

    End Sub

    Public Shared Sub SetValue(ByVal rtb As RichTextBox, ByVal document As String)

        Try

            ' A Nothing document makes GetBytes throw ArgumentNullException. That is caught below,
            ' and the box keeps its previous content.
            Dim documentBytes As Byte() = Encoding.UTF8.GetBytes(document)
            Using stream As New MemoryStream(documentBytes)

                stream.Position = 0
                ' Selecting everything first makes Selection.Load replace the whole document.
                ' Without it, the RTF would be inserted at the caret and added to the old text.
                rtb.SelectAll()
                rtb.Selection.Load(stream, DataFormats.Rtf)

            End Using
            Module1.createLogEntry(Zenbetra.Common.Logging.LogEntryType.Trace, "SetValue Finished", "", Nothing, "", "")

        Catch ex As Exception

            Module1.createLogEntry(Zenbetra.Common.Logging.LogEntryType.Error, "General error", "", Nothing, "", "")

        End Try

    End Sub

End Class
