' The plug-in as the host joins it, this class being the host, against a status page served on 127.0.0.1.
Public Class RelaysPluginTests
    Implements IHost

    Const Url As String = "http://127.0.0.1:18123"
    ''' <summary>
    ''' The body served to every request; each test sets it before the plug-in polls.
    ''' </summary>
    Shared page As String
    Shared listener As New HttpListener
    Dim settings As New Dictionary(Of String, String)

    ''' <summary>
    ''' Starts the listener once for all tests; the loop answers each request with the current page,
    ''' first waiting three seconds when the path contains "slow".
    ''' </summary>
    Shared Sub New()
        listener.Prefixes.Add(Url & "/")
        listener.Start()
        Task.Run(Sub()
                     Do
                         Dim c As HttpListenerContext = listener.GetContext()
                         If c.Request.RawUrl.Contains("slow") Then Threading.Thread.Sleep(3000)
                         Dim body() As Byte = Text.Encoding.UTF8.GetBytes(page)
                         c.Response.OutputStream.Write(body, 0, body.Length)
                         c.Response.Close()
                     Loop
                 End Sub)
    End Sub

    ''' <summary>
    ''' Keys are the plug-in name and key joined with no separator, which is why the tests write
    ''' keys such as Plugin_RelaysServer1 directly.
    ''' </summary>
    Function GetSetting(pluginName As String, key As String, defaultValue As String) As String Implements IHost.GetSetting
        Return If(settings.ContainsKey(pluginName & key), settings(pluginName & key), defaultValue)
    End Function

    Sub SetSetting(pluginName As String, key As String, value As String) Implements IHost.SetSetting
        settings(pluginName & key) = value
    End Sub

    Function StartPlugin() As RelaysPlugin
        ' With this context on the test thread, work posted to the current context runs here when
        ' WaitForTotal pumps messages.
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
        Dim plugin As New RelaysPlugin
        plugin.Initialize(Me)
        Dim window As New Form
        window.Controls.Add(plugin.LoadGUI())
        window.Show()
        Return plugin
    End Function

    ' Pumps the host's events, for 20 seconds at most, until the meter shows the total.
    Shared Sub WaitForTotal(meter As ucRelayMeter, total As Integer)
        Dim giveUp As Date = Now.AddSeconds(20)
        ' Stops on a match or at the deadline; the assert then reports the last text shown.
        Do Until meter.lblTotal.Text = "Total: " & total OrElse Now > giveUp
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Assert.Equal("Total: " & total, meter.lblTotal.Text)
    End Sub

    <Fact>
    Sub PollShowsEnabledServersLessRelaysAndUpdateNowPollsAgain()
        page = "{""icestats"":{""source"":[{""listeners"":7},{""listeners"":5}]}}"
        ' Main counts 7 + 5 - 2 = 10, Off is disabled and not listed, and Down can't be reached,
        ' so its 0 - 2 is clamped to 0.
        settings("Plugin_RelaysServer1") = "True|Main|" & Url & "|2"
        settings("Plugin_RelaysServer2") = "False|Off|" & Url & "|2"
        settings("Plugin_RelaysServer3") = "True|Down|http://127.0.0.1:1|2"
        Dim meter As ucRelayMeter = StartPlugin().LoadGUI()
        WaitForTotal(meter, 10)
        Assert.Equal({"Main: 10", "Down: 0"}, meter.lstServers.Items.Cast(Of String)())

        ' After the manual poll: 20 + 5 - 2 = 23.
        page = "{""icestats"":{""source"":[{""listeners"":20},{""listeners"":5}]}}"
        meter.btnUpdate.PerformClick()
        WaitForTotal(meter, 23)
    End Sub

    <Fact>
    Sub SettingsDialogSavesTheServersAndTheNextPollShowsThem()
        ' A single mount, so source is one object rather than an array.
        page = "{""icestats"":{""source"":{""listeners"":12}}}"
        ' The dialog closes while the first poll waits on this slow server.
        settings("Plugin_RelaysServer1") = "True|Old|" & Url & "/slow|0"
        Dim plugin As RelaysPlugin = StartPlugin()
        Dim meter As ucRelayMeter = plugin.LoadGUI()
        ' The timer ticks on this thread's message loop, so it fills the dialog before ShowConfig
        ' returns; it stops before clicking OK so it fills only once.
        Dim fill As New Timer With {.Interval = 2000, .Enabled = True}
        AddHandler fill.Tick, Sub()
                                  For Each f As frmSettings In Application.OpenForms.OfType(Of frmSettings)().ToList()
                                      fill.Stop()
                                      f.grid.Rows(0).SetValues(True, "New", Url, 1)
                                      ' A name without a URL saves as an empty value.
                                      f.grid.Rows(1).SetValues(True, "No URL")
                                      f.numInterval.Value = 2
                                      f.btnOK.PerformClick()
                                  Next
                              End Sub
        plugin.ShowConfig()
        Assert.Equal("True|New|" & Url & "|1", settings("Plugin_RelaysServer1"))
        Assert.Equal("", settings("Plugin_RelaysServer2"))
        Assert.Equal("2", settings("Plugin_RelaysInterval"))
        ' The first poll, begun before the dialog closed, still shows Old's 12 - 0; only the next
        ' poll uses New's relays, 12 - 1 = 11.
        WaitForTotal(meter, 12)
        meter.btnUpdate.PerformClick()
        WaitForTotal(meter, 11)
        Assert.Equal({"New: 11"}, meter.lstServers.Items.Cast(Of String)())
    End Sub

    <Fact>
    Sub BadSettingsThrow()
        ' Too few parts, three parts, a flag Boolean.Parse rejects and a number Integer.Parse
        ' rejects.
        For Each bad As String In {"", "True|a|b", "yes|a|b|1", "True|a|b|x"}
            Assert.ThrowsAny(Of Exception)(Function() New ServerInfo(bad))
        Next
    End Sub
End Class
