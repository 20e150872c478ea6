Imports System.IO
Imports Xunit

Public Class FormMainTests
  Implements IDisposable

  Private Const Port As String = "/dev/ttyS93"
  Private ReadOnly printer As New PrinterStandIn(Port, Path.GetTempFileName())
  Private ReadOnly settingsFile As String =
    Path.Combine(Path.GetDirectoryName(GetType(FormMain).Assembly.Location), "settings.dat")

  Public Sub Dispose() Implements IDisposable.Dispose
    printer.Dispose()
    Control.CheckForIllegalCrossThreadCalls = False
  End Sub

  ''' <summary>
  ''' Pumps the form's messages until the condition holds or ten seconds pass.
  ''' </summary>
  Private Shared Sub WaitFor(condition As Func(Of Boolean))
    Dim deadline As Date = Now.AddSeconds(10)
    Do Until condition() OrElse Now > deadline
      Application.DoEvents()
      Threading.Thread.Sleep(10)
    Loop
  End Sub

  Private Shared Function Find(Of T As Control)(form As Form, name As String) As T
    Return DirectCast(form.Controls.Find(name, True)(0), T)
  End Function

  ''' <summary>
  ''' Opens the tester against the stand-in, with the settings beside its assembly, and waits for the port.
  ''' </summary>
  Private Function OpenForm() As FormMain
    File.WriteAllText(settingsFile, "PortName=" & Port)
    Dim form As New FormMain()
    form.Show()
    WaitFor(Function() Find(Of Button)(form, "ButtonSend").Enabled)
    Return form
  End Function

  <Fact>
  Public Sub OpensAndSendsGetStatus()
    Dim form As FormMain = OpenForm()
    Dim results = Find(Of TextBox)(form, "TextBoxResults")

    Assert.Matches("^Fiscal Printer Tester \d+\.\d+\.\d+ \[DEMO\]$", form.Text)
    Assert.Equal("Get Status", Find(Of ListView)(form, "ListViewMembers").SelectedItems(0).Text)
    Find(Of Button)(form, "ButtonSend").PerformClick()
    WaitFor(Function() results.Text.Contains("Document Open"))

    Assert.StartsWith("Printer Status" & vbCrLf & "    Status:        0000" & vbCrLf, results.Text)
    Assert.Contains("Fiscal Status" & vbCrLf, results.Text)
    form.Close()
  End Sub

  ''' <summary>
  ''' Selects a command by its shown name, fills its one text field and sends it.
  ''' </summary>
  Private Shared Sub Send(form As FormMain, command As String, value As String)
    Find(Of ListView)(form, "ListViewMembers").Items.Cast(Of ListViewItem)().First(Function(i) i.Text = command).Selected = True
    Find(Of Panel)(form, "PanelParams").Controls(0).Controls.OfType(Of TextBox)().Single().Text = value
    Find(Of Button)(form, "ButtonSend").PerformClick()
  End Sub

  ''' <summary>
  ''' A printer error comes back through the Error event in red; a value that does not convert fails the
  ''' call itself and shows its message in magenta.
  ''' </summary>
  <Theory>
  <InlineData("Non Fiscal Doc Add Line", "12345678901234567890123456789012345678901", "Red", "Status: +8010")>
  <InlineData("Line Feed", "abc", "Magenta", "cannot be converted")>
  Public Sub FailureShowsInColour(command As String, value As String, colour As String, expected As String)
    Dim form As FormMain = OpenForm()
    Dim results = Find(Of TextBox)(form, "TextBoxResults")
    ' As on Windows under a debugger, a control touched off the UI thread throws. The colour is then stored,
    ' but the repaint and ForeColorChanged that follow it are lost.
    Control.CheckForIllegalCrossThreadCalls = True
    Dim shown As Color
    AddHandler results.ForeColorChanged, Sub() shown = results.ForeColor

    Send(form, command, value)
    WaitFor(Function() shown = Color.FromName(colour))

    Assert.Equal(Color.FromName(colour), shown)
    Assert.Matches(expected, results.Text)
    form.Close()
  End Sub

  <Fact>
  Public Sub ClosingSavesTheCombosSettings()
    Dim form As FormMain = OpenForm()

    Find(Of ComboBox)(form, "ComboBoxBaudRate").SelectedItem = "B19200"
    Find(Of ComboBox)(form, "ComboBoxPrinterModel").SelectedItem = "ARGENTINE"
    form.Close()

    Dim saved = File.ReadAllText(settingsFile)
    Assert.Contains("PortName=" & Port, saved)
    Assert.Contains("BaudRate=B19200", saved)
    Assert.Contains("PrinterModel=ARGENTINE", saved)
  End Sub
End Class
