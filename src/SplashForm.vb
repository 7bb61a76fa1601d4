' Shows a borderless, centered, topmost splash window with six bold, centered text lines stacked
' in a one-column table, then closes it about three seconds after it first appears. The Shown
' handler starts the timer, so the countdown begins only once the form is visible, and the Tick
' handler stops the timer and closes the form.
Partial Public Class SplashForm
    Inherits Form

    ''' <summary>
    ''' The interval is in milliseconds, so 3000 gives three seconds.
    ''' </summary>
    Private ReadOnly closeTimer As New Timer() With {.Interval = 3000}

    Public Sub New()
        Text = "Dijkstra PathFinder - Avvio"
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(680, 350)
        BackColor = Color.FromArgb(13, 35, 61)
        ForeColor = Color.White
        ShowInTaskbar = False
        TopMost = True

        Dim container As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 6,
            .Padding = New Padding(25, 30, 25, 22),
            .BackColor = BackColor
        }
        ' The five fixed rows take 265 pixels, and the percent row gets the rest of the 298 usable
        ' pixels (350 minus 52 of padding), so 33 pixels.
        container.RowStyles.Add(New RowStyle(SizeType.Absolute, 88.0F))
        container.RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0F))
        container.RowStyles.Add(New RowStyle(SizeType.Absolute, 47.0F))
        container.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))
        container.RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0F))
        container.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        Controls.Add(container)

        ' Each call fills the next row, so call order must match the row heights above.
        AddLine(container, "● ─── ● ─── ●", 30.0F, Color.FromArgb(235, 190, 99))
        AddLine(container, "DIJKSTRA PATHFINDER", 25.0F, Color.FromArgb(235, 190, 99))
        AddLine(container, "Algoritmo del percorso minimo", 14.0F, Color.White)
        AddLine(container, "Progettato e sviluppato da", 12.0F, Color.FromArgb(210, 221, 235))
        AddLine(container, "Ing. Marco Rossi", 19.0F, Color.FromArgb(235, 190, 99))
        AddLine(container, "© 2026 Marco Rossi  •  www.marcorossi.example", 10.0F, Color.FromArgb(210, 221, 235))

        AddHandler closeTimer.Tick, AddressOf CloseSplash
        AddHandler Shown, Sub(sender, e) closeTimer.Start()
    End Sub

    Private Sub AddLine(container As TableLayoutPanel, content As String, size As Single, color As Color)
        Dim label As New Label() With {
            .Text = content,
            .Font = New Font("Segoe UI", size, FontStyle.Bold),
            .ForeColor = color,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        container.Controls.Add(label)
    End Sub

    Private Sub CloseSplash(sender As Object, e As EventArgs)
        ' Stopping first keeps later ticks from calling Close again.
        closeTimer.Stop()
        Close()
    End Sub
End Class
