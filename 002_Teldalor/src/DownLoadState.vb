''' <summary>
''' The progress window of a download.
''' </summary>
Public Class DownLoadState
  Inherits Form

  Friend Label1 As New Label With {.Dock = DockStyle.Top}
  Friend ProgressBar1 As New ProgressBar With {.Dock = DockStyle.Bottom}

  Public Sub New()
    Text = MainForm.rm.GetString("FormTitle")
    ClientSize = New Size(300, 60)
    FormBorderStyle = FormBorderStyle.FixedDialog
    StartPosition = FormStartPosition.CenterParent
    ' With ControlBox off, the title bar shows no close button, so closing the window is left to
    ' the code that shows it.
    ControlBox = False
    Controls.Add(Label1)
    Controls.Add(ProgressBar1)
  End Sub

End Class
