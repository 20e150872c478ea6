Imports System.IO
Imports System.Reflection
Imports pelviRen

Public Class FormMain
  Private ReadOnly fLib As New FiscalLib(Path.Combine(My.Application.Info.DirectoryPath, "settings.dat"))
  Private ReadOnly fLibType As Type = fLib.GetType
  Private tlp As TableLayoutPanel
  Private monitorConnectionThread As Threading.Thread

  Public Sub New()
    ' Make sure the period is used as decimal separator
    Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
    Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("en-US")

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub

  Private Sub FormMain_FormClosing(sender As Object, e As FormClosingEventArgs) _
                                  Handles Me.FormClosing

    ' The loop is stopped before settings are saved and the library is disposed, so TryConnect is
    ' not called while that happens.
    If monitorConnectionThread IsNot Nothing Then monitorConnectionThread.Abort()
    ' Pumps queued messages, including any Invoke the monitor thread is waiting on, before the
    ' library is disposed.
    Application.DoEvents()
    ' Abort only asks the loop to stop: wait until it has, even inside a port call.
    If monitorConnectionThread IsNot Nothing Then monitorConnectionThread.Join()
    '
    ' Save settings & exit.
    '
    fLib.SaveSettings()
    fLib.Dispose()
  End Sub

  Private Sub FormMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    ' Subscribe to the fiscal printer events.
    AddHandler fLib.[Error], AddressOf HandleError
    AddHandler fLib.CommandCompleted, AddressOf UpdateResponse
    AddHandler fLib.Timeout, AddressOf HandleTimeout

    AddHandler TextBoxResults.TextChanged, Sub() TextBoxResults.SelectionLength = 0

    '
    ' Load saved settings
    '
    fLib.LoadSettings()

    ' Init controls
    Call InitControls()

    Call GetFiscalLibMethods()

    ' Update form caption
    Me.Text = String.Format("Fiscal Printer Tester {0}.{1}.{2} {3}",
                            My.Application.Info.Version.Major, My.Application.Info.Version.Minor,
                            My.Application.Info.Version.Build, If(fLib.IsLicensed, "", "[DEMO]"))

    ' Start connecting to the fiscal printer
    monitorConnectionThread = New Threading.Thread(AddressOf MonitorConnectionLoop) With {
      .IsBackground = True
    }
    ' Started last, because the loop reaches ButtonSend and ListViewMembers through Invoke.
    monitorConnectionThread.Start()
  End Sub

  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  ' INITIALIZE CONTROLS
  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  ''' <summary>
  ''' Initialize controls.
  ''' </summary>
  Private Sub InitControls()

    ' Fill COM Port combo.
    For i As Integer = 0 To fLib.PortsNames.Count - 1
      ComboBoxCOMPort.Items.Add(fLib.PortsNames(i))
      If fLib.PortsNames(i) = fLib.PortName Then ComboBoxCOMPort.SelectedIndex = i
    Next

    ' Fill Baud Rate combo.
    Dim enumNames As String() = [Enum].GetNames(GetType(FiscalLib.BaudRates))
    Dim enumValues As Array = [Enum].GetValues(GetType(FiscalLib.BaudRates))
    For i As Integer = 0 To enumNames.Length - 1
      ComboBoxBaudRate.Items.Add(enumNames(i))
      ' enumValues holds Objects, so this comparison is late bound.
      If fLib.BaudRate = enumValues(i) Then ComboBoxBaudRate.SelectedIndex = i
    Next

    ' Fill Printer Model combo.
    enumNames = [Enum].GetNames(GetType(FiscalLib.FiscalPrinterModel))
    enumValues = [Enum].GetValues(GetType(FiscalLib.FiscalPrinterModel))
    For i As Integer = 0 To enumNames.Length - 1
      ComboBoxPrinterModel.Items.Add(enumNames(i))
      If fLib.PrinterModel = enumValues(i) Then ComboBoxPrinterModel.SelectedIndex = i
    Next

    ' Handlers are attached after the combos are filled, so the initial selection does not call
    ' ReconfigPort or change the model.
    AddHandler ComboBoxCOMPort.SelectedIndexChanged, Sub() ReconfigPort()
    AddHandler ComboBoxBaudRate.SelectedIndexChanged, Sub() ReconfigPort()
    ' The items are enum names, so Parse maps the selected text straight back to its value.
    AddHandler ComboBoxPrinterModel.SelectedIndexChanged,
      Sub() fLib.PrinterModel = [Enum].Parse(GetType(FiscalLib.FiscalPrinterModel), ComboBoxPrinterModel.SelectedItem.ToString())
  End Sub

  Private Sub ReconfigPort()
    Try
      ' If the saved port was not in the list, SelectedItem is Nothing and this throws. The error
      ' is shown instead, and the baud rate is still applied.
      fLib.PortName = ComboBoxCOMPort.SelectedItem.ToString()
    Catch ex As Exception
      HandleError(Me, New FiscalLib.ResponseEventArgs(-1, ex.Message))
    End Try

    Try
      fLib.BaudRate = [Enum].Parse(GetType(FiscalLib.BaudRates), ComboBoxBaudRate.SelectedItem.ToString())
    Catch ex As Exception
      HandleError(Me, New FiscalLib.ResponseEventArgs(-1, ex.Message))
    End Try
  End Sub

  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  ' CONNECT PORT SYNCHRONOUS
  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  Private Sub MonitorConnectionLoop()
    ' 3 matches neither 1 (connected) nor 2 (disconnected), so the first pass always paints the
    ' Send button.
    Dim previousState As Integer = 3
    Do
      If previousState <> (If(fLib.IsConnected, 1, 2)) Then
        ' Controls may only be touched on the UI thread, and this loop runs on a background
        ' thread.
        Invoke(Sub()
                 If fLib.IsConnected Then
                   ButtonSend.BackColor = Color.FromKnownColor(KnownColor.Control)
                   ButtonSend.ForeColor = Color.FromKnownColor(KnownColor.ControlText)
                 Else
                   ButtonSend.BackColor = Color.Red
                   ButtonSend.ForeColor = Color.White
                 End If
                 SetButtonSendEnabledState()
               End Sub
             )
        previousState = If(fLib.IsConnected, 1, 2)
      End If

      ' Abort raises ThreadAbortException here during Sleep, and the runtime raises it again after
      ' the Catch, so the loop still ends when the form closes.
      Try
        ' Sleep at least one second (can be aborted)
        Threading.Thread.Sleep(1000)
      Catch
        ' Do nothing.
      End Try

      ' Try to connect if we are not busy
      If Not fLib.IsBusy Then fLib.TryConnect()
    Loop
  End Sub

  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  ' SET BUTTON SEND STATE
  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  ''' <summary>
  ''' Enable or disable button Send.
  ''' </summary>
  Private Sub SetButtonSendEnabledState()
    ' Sending needs exactly one selected command and a live connection.
    ButtonSend.Enabled = (ListViewMembers.SelectedItems.Count = 1) AndAlso fLib.IsConnected
  End Sub

  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  ' GET LIB METHODS
  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  ''' <summary>
  ''' Create method list from library methods marked with <see cref="FiscalLib.FiscalMethod">FiscalMethod</see> attribute.
  ''' </summary>
  Private Sub GetFiscalLibMethods()
    Dim sections = New Dictionary(Of String, List(Of MemberInfo))

    ' Get methods marked with FiscalMethod attribute grouped by section
    For Each mi As MemberInfo In fLibType.GetMembers()
      If mi.MemberType = MemberTypes.Method Then
        ' A method with several FiscalMethod attributes is listed once under each of their
        ' sections.
        For Each fm As FiscalLib.FiscalMethod In
          mi.GetCustomAttributes(GetType(FiscalLib.FiscalMethod), False)

          If sections.ContainsKey(fm.Section) Then
            sections(fm.Section).Add(mi)
          Else
            sections.Add(fm.Section, New List(Of MemberInfo) From {mi})
          End If
        Next
      End If
    Next

    ' Add methods to the ListView
    Dim prevItemGroupName = ""
    Dim lvg As ListViewGroup = Nothing
    For Each kvp In sections.OrderBy(Function(k) k.Key)
      If prevItemGroupName <> kvp.Key Then
        lvg = ListViewMembers.Groups.Add(kvp.Key, kvp.Key)
        prevItemGroupName = kvp.Key
      End If

      For Each mi As MemberInfo In kvp.Value
        ' The item shows the prettified name, and Tag keeps the MemberInfo so later lookups use
        ' the real method name.
        Dim i As ListViewItem = ListViewMembers.Items.Add(Prettify(mi.Name))
        i.Group = lvg
        i.Tag = mi
        ' Selecting GetStatus fires SelectedIndexChanged, which builds its parameter fields at
        ' startup.
        If mi.Name = "GetStatus" Then
          i.Selected = True
          i.EnsureVisible()
        End If
        i = Nothing
      Next
    Next

    ' Resize columns to field size
    ListViewMembers.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)

    ' Resize first column to ListView control size
    ListViewMembers.Columns(0).Width = -2

    ' Reduce column width to take into account vertical scrollbar AND border padding
    ' NOTE: This will not work if there's a group header: it does not take this into account
    With ListViewMembers.Columns(0)
      .Width -= SystemInformation.VerticalScrollBarWidth + 3
    End With
  End Sub

  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  ' UPDATE RESPONSE
  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  ''' <summary>
  ''' Update response list, first removing all items, then adding a new one.
  ''' </summary>
  ''' <param name="sender">Object generating event.</param>
  ''' <param name="e">Object containing fiscal printer response.</param>
  ''' <remarks>This method is directly called by a FiscalLib event. Because of the thread monitoring
  ''' the fiscal printer state run in background, this method may be called from a distinct thread and we
  ''' have to use Invoke in order to force it to run in the context of the UI thread.</remarks>
  Private Sub UpdateResponse(sender As Object, e As FiscalLib.ResponseEventArgs)
    ' Must call Invoke() or BeginInvoke() to run in the UI thread
    Invoke(Sub()
             TextBoxResults.Clear()
             ' Resets the red or magenta left by an earlier error. HandleError and HandleTimeout
             ' set red again after this.
             TextBoxResults.ForeColor = ForeColor

             If fLib.CommandResponse.Count = 0 Then
               ' X4 gives at least four hex digits, so 26 shows as 001A.
               TextBoxResults.Text += "Code:      " & e.ErrorCode.ToString("X4") & vbCrLf
               TextBoxResults.Text += "Message:   " & e.Response & vbCrLf
               TextBoxResults.Text += "Timestamp: " & Now.ToShortDateString() & " " & Now.ToLongTimeString() & vbCrLf
             Else
               For Each de As KeyValuePair(Of String, Dictionary(Of String, String)) In fLib.CommandResponse
                 TextBoxResults.Text += Prettify(de.Key) & vbCrLf

                 ' Without this check, Max would throw on a section with no fields; such a section
                 ' prints only its header.
                 If de.Value.Any Then
                   ' Pads each key to the longest one so the values line up. With "Status" (6) and
                   ' "Paper Out" (9), "Status" gets 3 spaces.
                   Dim maxl = de.Value.Max(Function(k) Prettify(k.Key).Length)
                   For Each dl As KeyValuePair(Of String, String) In de.Value
                     Dim ckey As String = Prettify(dl.Key)
                     TextBoxResults.Text += String.Format("    {0}: {1}{2}", ckey, Space(maxl - ckey.Length), dl.Value) & vbCrLf
                   Next
                 End If
               Next
             End If
           End Sub)
  End Sub

  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  ' HANDLE ERROR
  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  ''' <summary>
  ''' Update response and change text color.
  ''' </summary>
  ''' <param name="sender">Object generating event.</param>
  ''' <param name="e">Object containing fiscal printer response.</param>
  Private Sub HandleError(sender As Object, e As FiscalLib.ResponseEventArgs)
    ' Invoke in UpdateResponse returns only after the delegate has run, so its colour reset
    ' happens first and the red set below wins. Both run on the UI thread, as the event may
    ' come from the library's reader thread.
    UpdateResponse(sender, e)
    Invoke(Sub() TextBoxResults.ForeColor = Color.Red)
  End Sub

  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  ' HANDLE TIMEOUT
  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  '------------------------------------------------------------------------------
  ''' <summary>
  ''' Update response and change text color.
  ''' </summary>
  ''' <param name="sender">Object generating event.</param>
  ''' <param name="e">Object containing fiscal printer response.</param>
  Private Sub HandleTimeout(sender As Object, e As EventArgs)
    ' The Timeout event must pass a ResponseEventArgs; any other EventArgs makes DirectCast throw.
    UpdateResponse(sender, DirectCast(e, FiscalLib.ResponseEventArgs))
    Invoke(Sub() TextBoxResults.ForeColor = Color.Red)
  End Sub


  Private Sub ListViewMembers_SelectedIndexChanged(sender As Object, e As EventArgs) _
                                                  Handles ListViewMembers.SelectedIndexChanged
    Call RemoveAllControls()
    SetButtonSendEnabledState()
    ' MultiSelect is off, and deselecting raises this event with no items, which leaves the panel
    ' empty.
    If ListViewMembers.SelectedItems.Count = 0 Then Return
    Call AddControls()
  End Sub

  Private Sub RemoveAllControls()
    While PanelParams.Controls.Count > 0
      PanelParams.Controls.RemoveAt(0)
    End While
  End Sub

  ''' <summary>
  ''' Capitalises the first letter and adds a space only where an upper-case letter follows a
  ''' lower-case one. "getZReport" becomes "Get ZReport", and an empty string stays empty.
  ''' </summary>
  Private Function Prettify(value As String) As String
    Dim result As String = ""
    For i = 0 To value.Length - 1
      If i = 0 Then
        result = Char.ToUpper(value(i))
      Else
        If Char.IsUpper(value(i)) AndAlso Char.IsLower(value(i - 1)) Then result &= " "
        result &= value(i)
      End If
    Next
    Return result
  End Function

  Private Sub AddControls()
    ' Looks the method up by name, so any overload of a listed command makes GetMethod throw
    ' AmbiguousMatchException.
    Dim m As MethodInfo = fLibType.GetMethod(DirectCast(ListViewMembers.SelectedItems(0).Tag, MemberInfo).Name)
    Dim params As ParameterInfo() = m.GetParameters()
    GroupBoxCmdParams.Text = Prettify(m.Name)

    ' Kept in a field so GetParamValue reads the fields of the command now selected. Labels and
    ' inputs fill the two columns row by row.
    tlp = New TableLayoutPanel With
          {
            .ColumnCount = 2,
            .RowCount = params.Length,
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .GrowStyle = TableLayoutPanelGrowStyle.AddRows
          }

    For i As Integer = 0 To tlp.ColumnCount - 1
      tlp.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
    Next

    For i As Integer = 0 To tlp.RowCount - 1
      tlp.RowStyles.Add(New RowStyle(SizeType.AutoSize))
    Next

    For index As Integer = 0 To params.Length - 1
      Dim p = params(index)
      Dim lbl As New Label() With
                     {
                       .Text = String.Format("{0} ({1})", Prettify(p.Name), p.ParameterType.ToString.Split(".")(1)),
                       .AutoSize = True,
                       .Anchor = AnchorStyles.Left
                     }

      ' Bold marks parameters that must be given.
      If Not p.IsOptional Then lbl.Font = New Font(lbl.Font.FontFamily, lbl.Font.Size, FontStyle.Bold)
      tlp.Controls.Add(lbl)

      ' All enums will be configured using combobox
      If p.ParameterType.BaseType Is GetType([Enum]) Then
        Dim combo As New ComboBox() With
                             {
                               .DropDownStyle = ComboBoxStyle.DropDownList,
                               .Tag = p,
                               .Anchor = AnchorStyles.Left Or AnchorStyles.Right,
                               .TabStop = True,
                               .TabIndex = index
                             }

        For Each s As String In [Enum].GetNames(p.ParameterType)
          combo.Items.Add(s)
        Next
        If p.HasDefaultValue Then
          combo.Text = [Enum].GetName(p.ParameterType, p.DefaultValue)
        ElseIf Not p.IsOptional Then
          ' A required enum without a default starts at its zero value.
          combo.Text = CTypeDynamic(Nothing, p.ParameterType).ToString()
        End If
        tlp.Controls.Add(combo)

      ElseIf p.ParameterType Is GetType(Boolean) Then
        Dim combo As New ComboBox() With
                             {
                               .DropDownStyle = ComboBoxStyle.DropDownList,
                               .Tag = p,
                               .Anchor = AnchorStyles.Left Or AnchorStyles.Right,
                               .TabStop = True,
                               .TabIndex = index
                             }

        combo.Items.Add(Boolean.FalseString)
        combo.Items.Add(Boolean.TrueString)

        If p.HasDefaultValue Then
          combo.Text = p.DefaultValue
        ElseIf Not p.IsOptional Then
          combo.Text = CTypeDynamic(Nothing, p.ParameterType)
        End If

        tlp.Controls.Add(combo)

      Else
        Dim tb As New TextBox() With
                           {
                             .Tag = p,
                             .Anchor = AnchorStyles.Left Or AnchorStyles.Right,
                             .TabStop = True,
                             .TabIndex = index
                           }

        If p.HasDefaultValue Then
          tb.Text = p.DefaultValue
        ElseIf Not p.IsOptional Then
          If p.ParameterType = GetType(Date) Then
            ' A required Date starts at the current time, not at the empty Date value.
            tb.Text = Now.ToShortDateString & " " & Now.ToShortTimeString
          Else
            ' Other required types start at their type's default, such as 0 for numbers. Optional
            ' parameters without a default stay blank.
            tb.Text = CTypeDynamic(Nothing, p.ParameterType)
          End If
        End If

        tlp.Controls.Add(tb)

      End If
    Next

    PanelParams.Controls.Add(tlp)
  End Sub

  Private Function GetParamValue(p As ParameterInfo) As Object
    For Each ctrl As Control In tlp.Controls
      If TypeOf ctrl Is TextBox Then
        Dim tb As TextBox = DirectCast(ctrl, TextBox)
        If tb.Tag.Equals(p) Then
          Try
            ' Converts with the thread culture set in the constructor. If conversion fails, the
            ' raw text is passed on, and Invoke then rejects it with an error shown by
            ' ButtonSend_Click.
            Return CTypeDynamic(tb.Text, p.ParameterType)
          Catch
            Return tb.Text
          End Try
        End If
      ElseIf TypeOf ctrl Is ComboBox Then
        Dim combo As ComboBox = DirectCast(ctrl, ComboBox)
        If combo.Tag.Equals(p) Then
          Try
            If p.ParameterType Is GetType(Boolean) Then
              Return [Boolean].Parse(combo.Text)
            Else
              Return [Enum].Parse(p.ParameterType, combo.Text)
            End If
          Catch
            Return combo.Text
          End Try
        End If
      End If
    Next
    ' Reached only when no input control is tagged with this parameter.
    Return Nothing
  End Function

  Private Sub ButtonSend_Click(sender As Object, e As EventArgs) Handles ButtonSend.Click
    If ListViewMembers.SelectedItems.Count = 0 Then Return

    TextBoxResults.Text = ""
    Dim m As MethodInfo = fLibType.GetMethod(DirectCast(ListViewMembers.SelectedItems(0).Tag, MemberInfo).Name)
    Dim params As ParameterInfo() = m.GetParameters()
    Dim paramValues As New List(Of Object)
    For Each p As ParameterInfo In params
      paramValues.Add(GetParamValue(p))
    Next
    Try
      ' The return value is ignored. The reply arrives through the CommandCompleted, Error or
      ' Timeout events.
      m.Invoke(fLib, paramValues.ToArray)
    Catch ex As Exception
      TextBoxResults.Text = ex.Message
      TextBoxResults.ForeColor = Color.Magenta
    End Try
  End Sub
End Class
