<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
    Me.TextBoxResults = New System.Windows.Forms.TextBox()
    Me.ListViewMembers = New System.Windows.Forms.ListView()
    Me.ColumnHeaderFunctionName = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
    Me.GroupBoxCmdParams = New System.Windows.Forms.GroupBox()
    Me.PanelParams = New System.Windows.Forms.Panel()
    Me.ButtonSend = New System.Windows.Forms.Button()
    Me.ComboBoxCOMPort = New System.Windows.Forms.ComboBox()
    Me.ComboBoxBaudRate = New System.Windows.Forms.ComboBox()
    Me.ComboBoxPrinterModel = New System.Windows.Forms.ComboBox()
    Me.GroupBoxCmdParams.SuspendLayout()
    Me.SuspendLayout()
    '
    'TextBoxResults
    '
    Me.TextBoxResults.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.TextBoxResults.BackColor = System.Drawing.SystemColors.Window
    Me.TextBoxResults.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.TextBoxResults.Location = New System.Drawing.Point(282, 305)
    Me.TextBoxResults.Multiline = True
    Me.TextBoxResults.Name = "TextBoxResults"
    Me.TextBoxResults.ReadOnly = True
    Me.TextBoxResults.ScrollBars = System.Windows.Forms.ScrollBars.Both
    Me.TextBoxResults.Size = New System.Drawing.Size(586, 274)
    Me.TextBoxResults.TabIndex = 6
    Me.TextBoxResults.WordWrap = False
    '
    'ListViewMembers
    '
    Me.ListViewMembers.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.ListViewMembers.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeaderFunctionName})
    Me.ListViewMembers.FullRowSelect = True
    Me.ListViewMembers.GridLines = True
    Me.ListViewMembers.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
    Me.ListViewMembers.HideSelection = False
    Me.ListViewMembers.Location = New System.Drawing.Point(12, 12)
    Me.ListViewMembers.MultiSelect = False
    Me.ListViewMembers.Name = "ListViewMembers"
    Me.ListViewMembers.Size = New System.Drawing.Size(264, 538)
    Me.ListViewMembers.TabIndex = 7
    Me.ListViewMembers.UseCompatibleStateImageBehavior = False
    Me.ListViewMembers.View = System.Windows.Forms.View.Details
    '
    'ColumnHeaderFunctionName
    '
    Me.ColumnHeaderFunctionName.Text = "Command Name"
    '
    'GroupBoxCmdParams
    '
    Me.GroupBoxCmdParams.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.GroupBoxCmdParams.Controls.Add(Me.PanelParams)
    Me.GroupBoxCmdParams.Controls.Add(Me.ButtonSend)
    Me.GroupBoxCmdParams.Location = New System.Drawing.Point(282, 12)
    Me.GroupBoxCmdParams.Name = "GroupBoxCmdParams"
    Me.GroupBoxCmdParams.Size = New System.Drawing.Size(586, 287)
    Me.GroupBoxCmdParams.TabIndex = 8
    Me.GroupBoxCmdParams.TabStop = False
    Me.GroupBoxCmdParams.Text = "Command Parameters"
    '
    'PanelParams
    '
    Me.PanelParams.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.PanelParams.AutoScroll = True
    Me.PanelParams.Location = New System.Drawing.Point(6, 22)
    Me.PanelParams.Name = "PanelParams"
    Me.PanelParams.Size = New System.Drawing.Size(493, 259)
    Me.PanelParams.TabIndex = 2
    '
    'ButtonSend
    '
    Me.ButtonSend.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.ButtonSend.Location = New System.Drawing.Point(505, 258)
    Me.ButtonSend.Name = "ButtonSend"
    Me.ButtonSend.Size = New System.Drawing.Size(75, 23)
    Me.ButtonSend.TabIndex = 1
    Me.ButtonSend.Text = "Send"
    Me.ButtonSend.UseVisualStyleBackColor = True
    '
    'ComboBoxCOMPort
    '
    Me.ComboBoxCOMPort.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.ComboBoxCOMPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.ComboBoxCOMPort.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.ComboBoxCOMPort.FormattingEnabled = True
    Me.ComboBoxCOMPort.Location = New System.Drawing.Point(102, 556)
    Me.ComboBoxCOMPort.Name = "ComboBoxCOMPort"
    Me.ComboBoxCOMPort.Size = New System.Drawing.Size(84, 23)
    Me.ComboBoxCOMPort.TabIndex = 9
    '
    'ComboBoxBaudRate
    '
    Me.ComboBoxBaudRate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.ComboBoxBaudRate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.ComboBoxBaudRate.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.ComboBoxBaudRate.FormattingEnabled = True
    Me.ComboBoxBaudRate.Location = New System.Drawing.Point(192, 556)
    Me.ComboBoxBaudRate.Name = "ComboBoxBaudRate"
    Me.ComboBoxBaudRate.Size = New System.Drawing.Size(84, 23)
    Me.ComboBoxBaudRate.TabIndex = 9
    '
    'ComboBoxPrinterModel
    '
    Me.ComboBoxPrinterModel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.ComboBoxPrinterModel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.ComboBoxPrinterModel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.ComboBoxPrinterModel.FormattingEnabled = True
    Me.ComboBoxPrinterModel.Location = New System.Drawing.Point(12, 556)
    Me.ComboBoxPrinterModel.Name = "ComboBoxPrinterModel"
    Me.ComboBoxPrinterModel.Size = New System.Drawing.Size(84, 23)
    Me.ComboBoxPrinterModel.TabIndex = 10
    '
    'FormMain
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(880, 591)
    Me.Controls.Add(Me.ComboBoxPrinterModel)
    Me.Controls.Add(Me.ComboBoxBaudRate)
    Me.Controls.Add(Me.ComboBoxCOMPort)
    Me.Controls.Add(Me.GroupBoxCmdParams)
    Me.Controls.Add(Me.ListViewMembers)
    Me.Controls.Add(Me.TextBoxResults)
    Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Name = "FormMain"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "Fiscal Printer Test"
    Me.GroupBoxCmdParams.ResumeLayout(False)
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents TextBoxResults As System.Windows.Forms.TextBox
  Friend WithEvents ListViewMembers As System.Windows.Forms.ListView
  Friend WithEvents ColumnHeaderFunctionName As System.Windows.Forms.ColumnHeader
  Friend WithEvents GroupBoxCmdParams As System.Windows.Forms.GroupBox
  Friend WithEvents ButtonSend As System.Windows.Forms.Button
  Friend WithEvents PanelParams As System.Windows.Forms.Panel
  Friend WithEvents ComboBoxCOMPort As System.Windows.Forms.ComboBox
  Friend WithEvents ComboBoxBaudRate As System.Windows.Forms.ComboBox
  Friend WithEvents ComboBoxPrinterModel As System.Windows.Forms.ComboBox

End Class
