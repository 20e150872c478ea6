Imports System.IO

''' <summary>
''' Runs stubs/fiscal-printer.sh behind a pseudo-terminal linked at a port path.
''' </summary>
Friend NotInheritable Class PrinterStandIn
  Implements IDisposable

  Private ReadOnly socat As Process

  Public Sub New(port As String, paper As String)
    Dim root As String = AppDomain.CurrentDomain.BaseDirectory
    Do Until Directory.Exists(Path.Combine(root, "stubs"))
      root = Path.GetDirectoryName(root.TrimEnd("/"c))
    Loop
    File.Delete(port)
    socat = Process.Start(New ProcessStartInfo("bash", String.Format("{0}/stubs/fiscal-printer.sh {1} {2}", root, port, paper)) With {
      .UseShellExecute = False
    })
    For i As Integer = 1 To 300
      If File.Exists(port) Then Exit For
      Threading.Thread.Sleep(100)
    Next
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    ' SIGTERM, so that socat removes its link and ends the stand-in.
    Process.Start(New ProcessStartInfo("kill", socat.Id.ToString()) With {.UseShellExecute = False}).WaitForExit()
    socat.WaitForExit()
  End Sub
End Class
