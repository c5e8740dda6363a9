' Adds an NLog layout renderer named ThreadIdLayout that writes the current managed thread ID.
Imports System
Imports System.Threading
Imports NLog
Imports NLog.LayoutRenderers


<LayoutRenderer("ThreadIdLayout")>
Public Class ThreadIdLayoutRenderer
  Inherits LayoutRenderer
  Protected Overrides Sub Append(builder As System.Text.StringBuilder, logEvent As LogEventInfo)
    ' Right-aligned to width 3, so thread 7 renders as "  7"; longer IDs are not cut.
    builder.AppendFormat("{0,3}", Thread.CurrentThread.ManagedThreadId)
  End Sub
End Class
