' A plain stand-in for the radio-automation host program, not the program itself: one window that
' loads the plug-in and keeps the settings in settings.txt beside the program, a pluginName.key=value a line.
Public Class PluginHost
    Inherits Form
    Implements IHost

    Dim settingsFile As String = Path.Combine(Application.StartupPath, "settings.txt")
    Dim settings As New Dictionary(Of String, String)
    Dim plugin As IPlugin = New RelaysPlugin

    Shared Sub Main()
        Application.Run(New PluginHost)
    End Sub

    Public Sub New()
        If File.Exists(settingsFile) Then
            For Each line As String In File.ReadAllLines(settingsFile)
                Dim i As Integer = line.IndexOf("="c)
                settings(line.Substring(0, i)) = line.Substring(i + 1)
            Next
        End If
        plugin.Initialize(Me)
        Dim gui As UserControl = plugin.LoadGUI()
        gui.Dock = DockStyle.Fill
        Dim menu As New MenuStrip
        menu.Items.Add("Settings", Nothing, Sub() plugin.ShowConfig())
        menu.Items.Add("About", Nothing, Sub() plugin.ShowAbout())
        menu.Items.Add("Main", Nothing, Sub() plugin.ShowMain())
        Controls.AddRange({gui, menu})
        Text = String.Format("{0} {1} (zone {2})", plugin.PluginTitle, plugin.PluginVersion, plugin.PluginZone)
        AddHandler FormClosing, Sub() plugin.Closing()
    End Sub

    Public Function GetSetting(ByVal pluginName As String, ByVal key As String, ByVal defaultValue As String) As String Implements IHost.GetSetting
        Dim value As String = Nothing
        Return If(settings.TryGetValue(pluginName & "." & key, value), value, defaultValue)
    End Function

    Public Sub SetSetting(ByVal pluginName As String, ByVal key As String, ByVal value As String) Implements IHost.SetSetting
        settings(pluginName & "." & key) = value
        File.WriteAllLines(settingsFile, settings.Select(Function(p) p.Key & "=" & p.Value))
    End Sub
End Class
