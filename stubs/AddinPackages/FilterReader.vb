' Stands in for the package IFilterTextReader (not served here; it wraps the Windows IFilter COM
' components): a FilterReader that gives the text of an Office Open XML package (.docx, .xlsx, .pptx):
' the paragraphs of a Word document's body, of each slide and each sheet's cells, each on a line, and,
' with includeProperties, the title, subject, author and keywords. Any other file is read as its own text.
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Namespace IFilterTextReader

    Public Enum FilterReaderTimeout
        NoTimeout
        TimeoutOnly
        TimeoutWithException
    End Enum

    Public Class FilterReader
        Inherits StreamReader

        Public Sub New(fileName As String, extension As String, disableEmbeddedContent As Boolean, includeProperties As Boolean, readIntoMemory As Boolean, filterReaderTimeout As FilterReaderTimeout, timeout As Integer)
            MyBase.New(Open(fileName, includeProperties), detectEncodingFromByteOrderMarks:=True)
        End Sub

        ' A zip package ("PK\x03\x04") gives its text as UTF-8; a damaged one throws.
        Private Shared Function Open(fileName As String, includeProperties As Boolean) As Stream
            Dim file As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim signature(3) As Byte
            Dim count = file.Read(signature, 0, 4)
            file.Position = 0
            If count < 4 OrElse BitConverter.ToInt32(signature, 0) <> &H4034B50 Then Return file
            Dim lines As New List(Of String)
            Using package As New ZipArchive(file, ZipArchiveMode.Read)
                If includeProperties Then
                    Dim core = Part(package, "docProps/core.xml")
                    If core IsNot Nothing Then
                        lines.AddRange(From e In core.Root.Elements()
                                       Where {"title", "subject", "creator", "keywords"}.Contains(e.Name.LocalName) AndAlso e.Value <> ""
                                       Select e.Value)
                    End If
                End If
                Dim document = Part(package, "word/document.xml")
                If document IsNot Nothing Then lines.AddRange(Paragraphs(document))
                For Each slide In Parts(package, "ppt/slides/slide")
                    lines.AddRange(Paragraphs(slide))
                Next
                Dim sharedXml = Part(package, "xl/sharedStrings.xml")
                Dim sharedStrings = If(sharedXml Is Nothing, New List(Of String),
                    (From si In sharedXml.Root.Elements() Select String.Concat(Texts(si))).ToList())
                For Each sheet In Parts(package, "xl/worksheets/sheet")
                    For Each cell In sheet.Descendants().Where(Function(e) e.Name.LocalName = "c")
                        Dim value = cell.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "v")
                        Select Case CStr(cell.Attribute("t"))
                            Case "s"
                                lines.Add(sharedStrings(Integer.Parse(value.Value)))
                            Case "inlineStr"
                                lines.Add(String.Concat(Texts(cell)))
                            Case Else
                                If value IsNot Nothing Then lines.Add(value.Value)
                        End Select
                    Next
                Next
            End Using
            Return New MemoryStream(Encoding.UTF8.GetBytes(String.Join(Environment.NewLine, lines)))
        End Function

        Private Shared Function Part(package As ZipArchive, name As String) As XDocument
            Dim entry = package.GetEntry(name)
            If entry Is Nothing Then Return Nothing
            Using stream = entry.Open()
                Return XDocument.Load(stream)
            End Using
        End Function

        ' The numbered parts (slide1.xml, slide2.xml, ...) in their numbers' order.
        Private Shared Function Parts(package As ZipArchive, prefix As String) As IEnumerable(Of XDocument)
            Return From entry In package.Entries
                   Let m = Regex.Match(entry.FullName, "^" & Regex.Escape(prefix) & "(\d+)\.xml$")
                   Where m.Success
                   Order By Integer.Parse(m.Groups(1).Value)
                   Select Part(package, entry.FullName)
        End Function

        ' The text runs (w:t, a:t, t) under an element.
        Private Shared Function Texts(element As XElement) As IEnumerable(Of String)
            Return From t In element.Descendants() Where t.Name.LocalName = "t" Select t.Value
        End Function

        ' Each paragraph (w:p, a:p) with the runs that stand in it, not in a paragraph nested inside it.
        Private Shared Function Paragraphs(document As XDocument) As IEnumerable(Of String)
            Return From p In document.Descendants() Where p.Name.LocalName = "p"
                   Select String.Concat(From t In p.Descendants()
                                        Where t.Name.LocalName = "t" AndAlso t.Ancestors().First(Function(a) a.Name.LocalName = "p") Is p
                                        Select t.Value)
        End Function
    End Class

End Namespace
