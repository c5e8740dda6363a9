' Stands in for the package IFilterTextReader (not served here; it wraps the Windows IFilter COM
' components): a FilterReader that reads the file's own text.
Imports System.IO

Namespace IFilterTextReader

    Public Enum FilterReaderTimeout
        NoTimeout
        TimeoutOnly
        TimeoutWithException
    End Enum

    Public Class FilterReader
        Inherits StreamReader

        Public Sub New(fileName As String, extension As String, disableEmbeddedContent As Boolean, includeProperties As Boolean, readIntoMemory As Boolean, filterReaderTimeout As FilterReaderTimeout, timeout As Integer)
            MyBase.New(fileName, detectEncodingFromByteOrderMarks:=True)
        End Sub
    End Class

End Namespace
