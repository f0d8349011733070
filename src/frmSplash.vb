''' <summary>
''' The splash shown for 700 ms before the main window: borderless, centred, the program's title.
''' </summary>
Public Class frmSplash
    Inherits Form

    Public Sub New()
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ShowInTaskbar = False
        Me.ClientSize = New Size(320, 120)
        Me.Controls.Add(New Label With {.Text = "Oh, My Dog!!", .Dock = DockStyle.Fill, _
                        .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font(Me.Font.FontFamily, 24)})
    End Sub

    ' main paints the splash with Refresh before any message loop runs; under Mono the window is
    ' mapped only when its messages are handled, so they are handled first.
    Public Overrides Sub Refresh()
        Application.DoEvents()
        MyBase.Refresh()
    End Sub

End Class
