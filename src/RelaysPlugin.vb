' Polls up to ten configured streaming servers on a repeating countdown and hands their listener
' counts to a meter control shown inside the host. A one-second UI timer moves counter toward
' interval. When counter reaches interval, the timer stops and a BackgroundWorker queries each
' enabled ServerInfo off the UI thread. The completion handler then passes the list to the meter,
' resets counter and restarts the timer. serverList, counter and interval are shared by the timer,
' the worker and the settings dialog, and Initialize must run first because everything else
' depends on iHost and the handlers it wires.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports rdjInterface

Public Class RelaysPlugin
    Implements IPlugin

    ''' <summary>
    ''' Settings name passed to every iHost.GetSetting call, so all of this plugin's settings are
    ''' stored under it.
    ''' </summary>
    Public Shared FileName As String = "Plugin_Relays"

    Dim iHost As IHost
    Dim ucMeter As New ucRelayMeter

    Dim worker As New BackgroundWorker
    Dim timer As New Timer

    ''' <summary>
    ''' Poll period in seconds. The 60 here is replaced in Initialize by the stored minutes times
    ''' 60.
    ''' </summary>
    Dim interval As Integer = 60 'seconds
    ''' <summary>
    ''' Seconds counted since the last poll finished. A poll starts once it equals interval.
    ''' </summary>
    Dim counter As Integer

    ''' <summary>
    ''' Servers read from the settings Server1 to Server10. The worker writes Listeners back into
    ''' these same objects.
    ''' </summary>
    Dim serverList As New List(Of ServerInfo)

    Public Sub AddTrack2Plugin(ByVal trackData As rdjInterface.TrackPlayer, ByVal TriggerOn As Long, Optional ByVal Position As Integer = -1) Implements rdjInterface.IPlugin.AddTrack2Plugin

    End Sub

    Public Sub AddTrack2Plugin(ByVal trackID As Integer, ByVal TriggerOn As Long, Optional ByVal Position As Integer = -1) Implements rdjInterface.IPlugin.AddTrack2Plugin

    End Sub

    Public Sub AssistedStateChanged(ByVal newState As Boolean) Implements rdjInterface.IPlugin.AssistedStateChanged
    End Sub

    Public Sub AutoDJStateChanged(ByVal newState As Boolean) Implements rdjInterface.IPlugin.AutoDJStateChanged

    End Sub

    Public Function AvailableActions() As System.Collections.Generic.List(Of rdjInterface.Events.EventAction) Implements rdjInterface.IPlugin.AvailableActions
        Return Nothing
    End Function

    Public Sub InputStateChanged(ByVal newState As Boolean) Implements rdjInterface.IPlugin.InputStateChanged
    End Sub

    Public Sub KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Implements rdjInterface.IPlugin.KeyDown
    End Sub

    Public Sub Closing() Implements rdjInterface.IPlugin.Closing
    End Sub

    Public Sub PlaylistChanged() Implements rdjInterface.IPlugin.PlaylistChanged
    End Sub

    Public Sub TrackChanged(ByVal TrackData As rdjInterface.TrackPlayer) Implements rdjInterface.IPlugin.TrackChanged
    End Sub

    Public Sub ReloadCategories() Implements rdjInterface.IPlugin.ReloadCategories
    End Sub

    Public Sub ReloadLanguage() Implements rdjInterface.IPlugin.ReloadLanguage
        ' Not used
    End Sub

    Public Function RunAction(ByVal ActionName As String, ByVal args() As String) As Boolean Implements rdjInterface.IPlugin.RunAction
        Return False
    End Function

    Public Sub Initialize(ByVal myHost As rdjInterface.IHost) Implements rdjInterface.IPlugin.Initialize
        iHost = myHost
        ' CInt throws if the stored value is not numeric, which would end Initialize before the
        ' timer starts.
        ucMeter.GraphClearInterval = CInt(iHost.GetSetting(FileName, "GraphClearInterval", "180"))

        AddHandler worker.DoWork, AddressOf worker_DoWork
        AddHandler worker.RunWorkerCompleted, AddressOf worker_RunWorkerCompleted

        timer.Interval = 1000 '1 second
        ' The setting is in minutes, so "2" gives 120 seconds. That value also becomes the
        ' progress bar maximum.
        interval = CInt(iHost.GetSetting(FileName, "Interval", "1")) * 60 '1 min
        ucMeter.UpdateProgressBarMax(interval)
        ' Because counter starts equal to interval, the first tick starts a poll at once instead
        ' of waiting a full period.
        counter = interval 'force update on startup
        AddHandler timer.Tick, AddressOf timer_Tick

        AddHandler ucMeter.ManualUpdate, AddressOf ucMeter_ManualUpdate

        serverList.Clear()
        Dim setting As String
        For i As Integer = 1 To 10
            setting = iHost.GetSetting(FileName, String.Format("Server{0}", i), "")
            ' A setting that makes the ServerInfo constructor throw is skipped without notice, and
            ' the loop moves on to the next slot.
            Try
                Dim newServer As New ServerInfo(setting)
                If newServer.Enabled Then
                    serverList.Add(newServer)
                End If
            Catch

            End Try
        Next

        timer.Start()
    End Sub

    Private Sub ucMeter_ManualUpdate()
        counter = interval
    End Sub

    Private Sub timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The bar shows counter before it is advanced, so it climbs from 0 to interval once per
        ' second.
        ucMeter.UpdateProgressBar(counter) 'update every second

        ' Example with interval 120: ticks that see counter 0 to 119 only increment it, and the
        ' tick that sees 120 starts the poll.
        If counter < interval Then
            counter += 1
            Return
        End If


        ' RunWorkerAsync throws while the worker is still running, so a busy worker just skips
        ' this tick.
        If worker.IsBusy Then
            Return
        End If
        worker.RunWorkerAsync()
        ' Stopping the timer freezes counter at interval while the worker runs.
        ' worker_RunWorkerCompleted restarts the timer.
        timer.Stop()
    End Sub

    Private Sub worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' On error the meter keeps its previous data, but the countdown still restarts, so polling
        ' continues.
        If e.Error Is Nothing Then ucMeter.ParseInfo(CType(e.Result, List(Of ServerInfo)))
        counter = 0
        timer.Start()
    End Sub

    ''' <summary>
    ''' Runs on a background thread, so it must not touch ucMeter. It only reads serverList and
    ''' writes into its ServerInfo objects.
    ''' </summary>
    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim info As New List(Of ServerInfo)
        For Each s As ServerInfo In serverList
            If s.Enabled Then
                ' Subtracting RelayUsers removes relay connections from the parsed total. For
                ' example, 50 parsed with 2 relay users stores 48.
                s.Listeners = ServerParser.Parse(s) - s.RelayUsers
                info.Add(s)
            End If
        Next
        e.Result = info
    End Sub

    Public Function LoadGUI() As System.Windows.Forms.UserControl Implements rdjInterface.IPlugin.LoadGUI
        Return ucMeter
    End Function

    Public Sub ShowConfig() Implements rdjInterface.IPlugin.ShowConfig
        ' ShowDialog blocks until the form closes, so the settings are read again only after the
        ' user finishes editing.
        Using f As New frmSettings(iHost)
            f.ShowDialog()
            ' Unlike Initialize, this loop also adds disabled servers, and worker_DoWork skips
            ' them by checking Enabled. A new list is assigned instead of clearing the old one, so
            ' a worker still looping over the old list is unaffected.
            serverList = New List(Of ServerInfo)
            Dim setting As String
            For i As Integer = 1 To 10
                setting = iHost.GetSetting(FileName, String.Format("Server{0}", i), "")
                Try
                    serverList.Add(New ServerInfo(setting))
                Catch

                End Try
            Next
            ucMeter.GraphClearInterval = CInt(iHost.GetSetting(FileName, "GraphClearInterval", "180"))
            interval = CInt(iHost.GetSetting(FileName, "Interval", "1")) * 60 '1 min
            ' counter and the bar are zeroed for the new maximum. Then ucMeter_ManualUpdate sets
            ' counter to interval, so the next tick polls the new servers.
            counter = 0
            ucMeter.UpdateProgressBar(0)
            ucMeter.UpdateProgressBarMax(interval)
            ucMeter_ManualUpdate()
        End Using
    End Sub

    Public Sub ShowMain() Implements rdjInterface.IPlugin.ShowMain
        MessageBox.Show("No main interface")
    End Sub

    Public Sub ShowAbout() Implements rdjInterface.IPlugin.ShowAbout
        MessageBox.Show("Copyright(c) www.relaysplugin.example. All rights reserved.")
    End Sub

    Public ReadOnly Property HasActions() As Boolean Implements rdjInterface.IPlugin.HasActions
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property NotifyOnPlaylistChange() As Boolean Implements rdjInterface.IPlugin.NotifyOnPlaylistChange
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property NotifyOnTrackChange() As Boolean Implements rdjInterface.IPlugin.NotifyOnTrackChange
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property NotifyOnUIChange() As Boolean Implements rdjInterface.IPlugin.NotifyOnUIChange
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property PluginDescription() As String Implements rdjInterface.IPlugin.PluginDescription
        Get
            Return "Listener Relays for RadioDJ."
        End Get
    End Property

    Public ReadOnly Property PluginName() As String Implements rdjInterface.IPlugin.PluginName
        Get
            Return "Relays"
        End Get
    End Property

    Public ReadOnly Property PluginTitle() As String Implements rdjInterface.IPlugin.PluginTitle
        Get
            Return "Relays"
        End Get
    End Property

    Public ReadOnly Property PluginVersion() As String Implements rdjInterface.IPlugin.PluginVersion
        Get
            Return "1.1"
        End Get
    End Property

    Public ReadOnly Property PluginZone() As Integer Implements rdjInterface.IPlugin.PluginZone
        Get
            ' Read from settings on every access, so this needs iHost from Initialize, and a
            ' non-numeric value throws.
            Return CInt(iHost.GetSetting(FileName, "Zone", "0"))
        End Get
    End Property

End Class
