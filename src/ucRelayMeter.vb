' The meter: each server's listeners, their total, a graph of the total and the time to the next poll.
Public Class ucRelayMeter
    Inherits UserControl

    Public Event ManualUpdate()

    ' Minutes after which the graph starts over.
    Public GraphClearInterval As Integer = 180

    Friend lstServers As New ListBox With {.Dock = DockStyle.Top}
    Friend lblTotal As New Label With {.Dock = DockStyle.Top, .Text = "Total: 0"}
    Dim WithEvents pnlGraph As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White}
    Dim pbNext As New ProgressBar With {.Dock = DockStyle.Bottom}
    Friend WithEvents btnUpdate As New Button With {.Dock = DockStyle.Bottom, .Text = "Update now"}

    ''' <summary>
    ''' One total per ParseInfo call, oldest first; graphStart is when the first of them arrived.
    ''' </summary>
    Dim points As New List(Of Integer)
    Dim graphStart As Date

    Public Sub New()
        Controls.AddRange({pnlGraph, lstServers, lblTotal, pbNext, btnUpdate})
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUpdate.Click
        RaiseEvent ManualUpdate()
    End Sub

    Public Sub UpdateProgressBarMax(ByVal max As Integer)
        pbNext.Maximum = max
    End Sub

    ''' <summary>
    ''' The value must lie within the bar's range, so the maximum has to be set large enough first.
    ''' </summary>
    Public Sub UpdateProgressBar(ByVal value As Integer)
        pbNext.Value = value
    End Sub

    Public Sub ParseInfo(ByVal servers As List(Of ServerInfo))
        Dim total As Integer = 0
        lstServers.Items.Clear()
        For Each s As ServerInfo In servers
            ' A server that is down gives 0 less its relays: shown and counted as 0.
            Dim count As Integer = Math.Max(0, s.Listeners)
            lstServers.Items.Add(s.Name & ": " & count)
            total += count
        Next
        lblTotal.Text = "Total: " & total

        ' The clear is checked only when a new total arrives: with 180 minutes and a start at
        ' 10:00, the total at 13:00 empties the list and starts a new graph at 13:00.
        If points.Count > 0 AndAlso Now.Subtract(graphStart).TotalMinutes >= GraphClearInterval Then points.Clear()
        If points.Count = 0 Then graphStart = Now
        points.Add(total)
        pnlGraph.Invalidate()
    End Sub

    Private Sub pnlGraph_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles pnlGraph.Paint
        ' DrawLines needs at least two points.
        If points.Count < 2 Then Return
        ' One less than the size keeps the edge points inside the panel; max is at least 1, so
        ' all-zero totals draw along the bottom.
        Dim w As Single = pnlGraph.Width - 1, h As Single = pnlGraph.Height - 1, max As Integer = Math.Max(1, points.Max())
        ' Points {0, 5, 10} on a 101 by 101 panel land at x 0, 50, 100 and y 100, 50, 0.
        e.Graphics.DrawLines(Pens.Blue, points.Select(Function(v, i) New PointF(i * w / (points.Count - 1), h - v * h / max)).ToArray())
    End Sub
End Class
