''' <summary>
''' Wraps a raw window handle in IWin32Window so it can be passed wherever Windows Forms expects an
''' owner window.
''' </summary>
Public Class WindowHandle
  Implements System.Windows.Forms.IWin32Window
  Private _hwnd As IntPtr

  Public Sub New(ByVal handle As IntPtr)
    _hwnd = handle
  End Sub

  Public ReadOnly Property Handle() As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
    Get
      Return _hwnd
    End Get
  End Property

End Class
