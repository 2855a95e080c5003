' The settings dialog: up to ten servers, the poll interval, the graph's clear interval and the zone.
Public Class frmSettings
    Inherits Form

    Dim host As IHost
    ''' <summary>
    ''' AllowUserToAddRows is off, so the grid holds exactly the ten rows the constructor adds, and
    ''' btnOK_Click reads row i - 1 as slot i.
    ''' </summary>
    Friend grid As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False}
    Friend numInterval As New NumericUpDown With {.Minimum = 1, .Maximum = 1440}
    Dim numGraphClear As New NumericUpDown With {.Maximum = 100000}
    Dim numZone As New NumericUpDown
    Friend WithEvents btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
    Dim btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Public Sub New(ByVal host As IHost)
        Me.host = host
        Text = "Relays settings"
        Width = 600
        grid.Columns.Add(New DataGridViewCheckBoxColumn With {.HeaderText = "Enabled"})
        grid.Columns.Add("Name", "Name")
        grid.Columns.Add("URL", "URL")
        grid.Columns.Add("Relays", "Relays")
        ' A slot that doesn't hold a server stays blank.
        For i As Integer = 1 To 10
            Try
                ' A missing or malformed setting makes ServerInfo throw, and the catch still adds
                ' a row, which keeps rows and slots aligned.
                Dim s As New ServerInfo(host.GetSetting(RelaysPlugin.FileName, "Server" & i, ""))
                grid.Rows.Add(s.Enabled, s.Name, s.URL, s.RelayUsers)
            Catch
                grid.Rows.Add()
            End Try
        Next
        numInterval.Value = CInt(host.GetSetting(RelaysPlugin.FileName, "Interval", "1"))
        numGraphClear.Value = CInt(host.GetSetting(RelaysPlugin.FileName, "GraphClearInterval", "180"))
        numZone.Value = CInt(host.GetSetting(RelaysPlugin.FileName, "Zone", "0"))

        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
        bar.Controls.AddRange({New Label With {.Text = "Interval (min)", .AutoSize = True}, numInterval,
                               New Label With {.Text = "Graph clear interval (min)", .AutoSize = True}, numGraphClear,
                               New Label With {.Text = "Zone", .AutoSize = True}, numZone, btnOK, btnCancel})
        ' The grid is added first so it sits in front in the docking order: the bar docks to the
        ' bottom first and the grid fills what remains.
        Controls.AddRange({grid, bar})
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    ' The button's DialogResult closes the dialog after this; Cancel closes it and saves nothing.
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        For i As Integer = 1 To 10
            Dim cells As DataGridViewCellCollection = grid.Rows(i - 1).Cells
            Dim value As String = ""
            ' A row with no URL saves an empty value, which ServerInfo rejects, so the slot reads
            ' back as blank; an unset cell compares equal to "" here. Val turns non-numeric relay
            ' text into 0, and a row True, New, URL, 1 saves as True|New|URL|1.
            If cells(2).Value <> "" Then value = String.Join("|", CBool(cells(0).Value), cells(1).Value, cells(2).Value, CInt(Val(cells(3).Value)))
            host.SetSetting(RelaysPlugin.FileName, "Server" & i, value)
        Next
        ' The Decimal values are stored as their text, such as "2".
        host.SetSetting(RelaysPlugin.FileName, "Interval", numInterval.Value)
        host.SetSetting(RelaysPlugin.FileName, "GraphClearInterval", numGraphClear.Value)
        host.SetSetting(RelaysPlugin.FileName, "Zone", numZone.Value)
    End Sub
End Class
