''' <summary>
''' The start of the program: a meter from the meter list, a COM port (0 detects it), and a button
''' for each of DownLoadDataClass's jobs. The line at the bottom tells what each returned.
''' </summary>
Public Class MainForm
  Inherits Form

  ''' <summary>The program's messages and texts, Strings.resx.</summary>
  Public Shared rm As New Resources.ResourceManager("Teldalor.Strings", GetType(MainForm).Assembly)

  ''' <summary>
  ''' Nothing until the first Connect; every other job button stays disabled until a Connect opens
  ''' the port, so their handlers reach dl only after it is set.
  ''' </summary>
  Private dl As DownLoadDataClass
  Private cboMeter As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
  ''' <summary>
  ''' The default minimum of 0 is the port value that asks for detection; the maximum of 255 keeps
  ''' the CShort in Connect within range.
  ''' </summary>
  Private numPort As New NumericUpDown With {.Maximum = 255, .Width = 50}
  Private numRecords As New NumericUpDown With {.Minimum = 1, .Maximum = 1000, .Value = 100, .Width = 60}
  ''' <summary>
  ''' Index 0 picks the calls without a user number; indexes 1 and 2 are passed on as the user
  ''' number itself, so the order of the items matters.
  ''' </summary>
  Private cboUser As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 60}
  Private dtpClock As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy/MM/dd HH:mm", .Width = 130}
  Private grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False}
  Private lblStatus As New Label With {.Dock = DockStyle.Bottom}
  Private bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
  Private jobs As New List(Of Button)

  Public Sub New()
    Text = rm.GetString("FormTitle")
    ClientSize = New Size(820, 420)
    cboMeter.Items.AddRange(New GetData().getMeterNames())
    ' An empty meter list makes index 0 out of range here.
    cboMeter.SelectedIndex = 0
    cboUser.Items.AddRange(New Object() {rm.GetString("User_None"), "1", "2"})
    cboUser.SelectedIndex = 0
    AddField("Lbl_Meter", cboMeter)
    AddField("Lbl_Port", numPort)
    AddField("Lbl_Records", numRecords)
    AddField("Lbl_User", cboUser)
    AddField("Lbl_Clock", dtpClock)
    ' AddButton disables every button, so Connect alone is turned back on.
    AddButton("Btn_Connect", AddressOf Connect).Enabled = True
    AddButton("Btn_Download", AddressOf Download)
    AddButton("Btn_SetClock", AddressOf SetClock)
    AddButton("Btn_Clear", AddressOf Clear)
    AddButton("Btn_Close", AddressOf ClosePort)
    AddButton("Btn_Disconnect", AddressOf DisconnectHID)
    Controls.Add(grid)
    Controls.Add(bar)
    Controls.Add(lblStatus)
  End Sub

  Private Sub AddField(ByVal name As String, ByVal field As Control)
    bar.Controls.Add(New Label With {.Text = rm.GetString(name), .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)})
    bar.Controls.Add(field)
  End Sub

  ''' <summary>The job buttons wait for a connection; Connect is enabled by its caller.</summary>
  Private Function AddButton(ByVal name As String, ByVal job As EventHandler) As Button
    Dim b As New Button With {.Text = rm.GetString(name), .AutoSize = True, .Enabled = False}
    AddHandler b.Click, job
    bar.Controls.Add(b)
    ' Connect is in jobs too; its own loop leaves it alone by comparing each button with sender.
    jobs.Add(b)
    Return b
  End Function

  Private Sub Report(ByVal sender As Object, ByVal result As Object)
    ' The result goes in as an object, so a Boolean shows as True or False beside the button's
    ' text.
    lblStatus.Text = String.Format(rm.GetString("Msg_Result"), CType(sender, Button).Text, result)
  End Sub

  Private Sub Connect(ByVal sender As Object, ByVal e As EventArgs)
    ' The old connection's port is closed before its object is replaced.
    If dl IsNot Nothing Then dl.CloseCOMPort()
    dl = New DownLoadDataClass(cboMeter.Text, CShort(numPort.Value))
    Dim connected As Boolean = dl.OpenComPort()
    For Each b As Button In jobs
      ' A failed reconnect disables the jobs again, while Connect stays usable.
      If b IsNot sender Then b.Enabled = connected
    Next
    ' The literal keeps a failed connect worded like the Boolean results of the other jobs.
    Report(sender, If(connected, String.Format(rm.GetString("Msg_Version"), dl.GetVersion()), "False"))
  End Sub

  Private Sub Download(ByVal sender As Object, ByVal e As EventArgs)
    Dim N As Short = CShort(numRecords.Value)
    ' As in Clear, index 0 means the call without a user number.
    Dim table As DataTable = If(cboUser.SelectedIndex = 0, dl.getLastNRecord(N), dl.getLastNRecord(N, cboUser.SelectedIndex))
    grid.DataSource = table
    Report(sender, If(table Is Nothing, "Nothing", String.Format(rm.GetString("Msg_Rows"), table.Rows.Count)))
  End Sub

  Private Sub SetClock(ByVal sender As Object, ByVal e As EventArgs)
    Dim t As DateTime = dtpClock.Value
    ' Each DateTime part is narrowed to Short; a year such as 2026 fits easily.
    Report(sender, dl.setMeterDateTime(CShort(t.Year), CShort(t.Month), CShort(t.Day), CShort(t.Hour), CShort(t.Minute)))
  End Sub

  Private Sub Clear(ByVal sender As Object, ByVal e As EventArgs)
    Report(sender, If(cboUser.SelectedIndex = 0, dl.ClearMemory(), dl.ClearMemory(cboUser.SelectedIndex)))
  End Sub

  Private Sub ClosePort(ByVal sender As Object, ByVal e As EventArgs)
    Report(sender, dl.CloseCOMPort())
  End Sub

  Private Sub DisconnectHID(ByVal sender As Object, ByVal e As EventArgs)
    ' DisconnectWithHID gives back no value, so a fixed message is reported instead.
    dl.DisconnectWithHID()
    Report(sender, rm.GetString("Msg_Done"))
  End Sub

End Class
