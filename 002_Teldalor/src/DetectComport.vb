''' <summary>
''' The notice shown while the meter's COM port is searched for.
''' </summary>
Public Class DetectComport
  Inherits Form

  Friend TextBox1 As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill}

  Public Sub New()
    Text = MainForm.rm.GetString("FormTitle")
    ClientSize = New Size(300, 60)
    FormBorderStyle = FormBorderStyle.FixedDialog
    StartPosition = FormStartPosition.CenterParent
    ControlBox = False
    Controls.Add(TextBox1)
  End Sub

End Class
