' Chooses which DataTemplate WPF uses for a TriggerAction item by reading the template name stored
' on its panel and checking that the panel carries the content that template needs. SelectTemplate
' decides on a resource key, and ApplyTemplate looks that key up from the container element. Some
' data produce a more specific key: a full panel whose message box has both a title and a body
' gets "zenbetraFullButtonsUp". Every case that fails a check, and every exception, yields
' Nothing, which leaves WPF with no template from this selector.
Imports Zenbetra.API.Model.Scribe.V1.Emails.Status

Public Class PanelTemplateSelector
    Inherits System.Windows.Controls.DataTemplateSelector
    Public Overrides Function SelectTemplate(item As Object, _
                                             container As System.Windows.DependencyObject) As System.Windows.DataTemplate
        ' The initial value is never compared, because the inner Try or its Catch replaces it
        ' before any branch test.
        Dim templateName As String = CStr(2)

        Dim returnTemplate As System.Windows.DataTemplate = Nothing

        Try

            ' A non-TriggerAction item throws here and goes to the outer Catch, which logs it and
            ' returns Nothing. A Nothing item passes this cast and then fails in the inner Try.
            Dim triggerAction As TriggerAction = DirectCast(item, TriggerAction)

            Try
                ' Any failure reading the name maps to "zenbetraEmpty", which matches no branch
                ' below, so the result is Nothing.
                templateName = triggerAction.Panel.TemplateName
            Catch ex As Exception
                templateName = "zenbetraEmpty"
            End Try

            ' Each known name also needs a non-Nothing panel. A name that matches none of the
            ' three branches falls through to Nothing.
            If templateName = "zenbetraFull" Then

                Module1.createLogEntry(Zenbetra.Common.Logging.LogEntryType.Trace, String.Format("The {0} template should be used.", "zenbetraFull"), "", Nothing, "", "")

                Dim panel As Panel = triggerAction.Panel

                If panel IsNot Nothing Then

                    Module1.createLogEntry(Zenbetra.Common.Logging.LogEntryType.Trace, "The Panel is not empty.", "", Nothing, "", "")

                    Dim panelMessageBox As PanelMessageBox = panel.PanelMessageBox

                    If panelMessageBox IsNot Nothing Then

                        Module1.createLogEntry(Zenbetra.Common.Logging.LogEntryType.Trace, "The panel message box is not empty.", "", Nothing, "", "")

                        ' Both fields must contain non-whitespace text. For example, a title
                        ' "Update" with a blank body skips this branch and gets the plain
                        ' "zenbetraFull" template.
                        If Not String.IsNullOrWhiteSpace(panelMessageBox.Title) AndAlso Not String.IsNullOrWhiteSpace(panelMessageBox.Body) Then

                            Module1.createLogEntry(Zenbetra.Common.Logging.LogEntryType.Trace, "The body and title fields are supplied. Setting a newer template.", "", Nothing, "", "")
                            Return ApplyTemplate(container, "zenbetraFullButtonsUp")

                        End If

                        ' This line is reached only when the message box exists but its title or
                        ' body is blank. A missing message box skips it and gives Nothing.
                        Return ApplyTemplate(container, "zenbetraFull")

                    End If

                End If

            ElseIf templateName = "zenbetraExpandable" Then

                Module1.createLogEntry(Zenbetra.Common.Logging.LogEntryType.Trace, String.Format("The {0} template should be used.", "zenbetraExpandable"), "", Nothing, "", "")

                Dim panel As Panel = triggerAction.Panel

                If panel IsNot Nothing Then

                    Module1.createLogEntry(Zenbetra.Common.Logging.LogEntryType.Trace, "The Panel is not empty.", "", Nothing, "", "")

                    ' Both the expandable content and its caption must be non-blank. If either is
                    ' missing there is no fallback template, so the method returns Nothing.
                    If Not String.IsNullOrWhiteSpace(panel.Expandable) AndAlso Not String.IsNullOrWhiteSpace(panel.ExpandableCaption) Then

                        Module1.createLogEntry(Zenbetra.Common.Logging.LogEntryType.Trace, "The panel has an expandable content.", "", Nothing, "", "")
                        Return ApplyTemplate(container, "zenbetraExpandable")

                    Else

                        Module1.createLogEntry(Zenbetra.Common.Logging.LogEntryType.Trace, "The panel doesn't have an expandable content.", "", Nothing, "", "")

                    End If

                End If

            ElseIf templateName = "zenbetraSimple" Then

                Module1.createLogEntry(Zenbetra.Common.Logging.LogEntryType.Trace, String.Format("The {0} template should be used.", "zenbetraSimple"), "", Nothing, "", "")

                Dim panel As Panel = triggerAction.Panel

                If panel IsNot Nothing Then

                    Module1.createLogEntry(Zenbetra.Common.Logging.LogEntryType.Trace, "The Panel is not empty.", "", Nothing, "", "")
                    Return ApplyTemplate(container, "zenbetraSimple")

                End If

            End If

        Catch ex As Exception

            Module1.createLogEntry(Zenbetra.Common.Logging.LogEntryType.Error, "Error getting panel template", "", ex, "", "")

        End Try

        ' The method reaches this line only when no branch returned a template. That happens for
        ' an unknown name, a missing panel or message box, missing expandable fields, or a caught
        ' exception.
        Return returnTemplate

    End Function

    ''' <summary>
    ''' Turns a resource key into a template. A lookup failure is logged and Nothing is returned, so
    ''' SelectTemplate never sees an exception from here.
    ''' </summary>
    Private Function ApplyTemplate(container As System.Windows.DependencyObject, templateName As String)

        Dim dataTemplate As System.Windows.DataTemplate = Nothing

        Try

            ' FindResource searches the element's resources, its ancestors and the application
            ' resources. It throws when the key is not found, and the cast throws when the
            ' container is not a FrameworkElement. Both cases end in the Catch below.
            dataTemplate = DirectCast(DirectCast(container, System.Windows.FrameworkElement).FindResource(templateName), System.Windows.DataTemplate)
            Module1.createLogEntry(Zenbetra.Common.Logging.LogEntryType.Trace, $"The {templateName} template was loaded", "", Nothing, "", "")

        Catch ex As Exception

            Module1.createLogEntry(Zenbetra.Common.Logging.LogEntryType.Error, $"Error setting the panel template - {templateName}", "", ex, "", "")

        End Try

        Return dataTemplate

    End Function
End Class
