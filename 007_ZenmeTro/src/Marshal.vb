''' <summary>
''' Releases only COM objects: a managed object (such as a host stand-in) has nothing to release,
''' where the framework's ReleaseComObject would throw. The add-in's calls, Marshal.ReleaseComObject,
''' Runtime.InteropServices.Marshal.ReleaseComObject and the unqualified ReleaseComObject alike,
''' bind here inside ZenmeTro (the calls once written System.Runtime.InteropServices.Marshal now
''' read Marshal).
''' </summary>
Friend Module Marshal
    Public Function ReleaseComObject(o As Object) As Integer
        Return If(System.Runtime.InteropServices.Marshal.IsComObject(o), System.Runtime.InteropServices.Marshal.ReleaseComObject(o), 0)
    End Function
End Module

Namespace Runtime.InteropServices
    Friend Module Marshal
        Public Function ReleaseComObject(o As Object) As Integer
            Return Global.ZenmeTro.Marshal.ReleaseComObject(o)
        End Function
    End Module
End Namespace
