' A plain stand-in for the host program's interface assembly rdjInterface: only what the plug-in uses.
Public Interface IPlugin
    Sub AddTrack2Plugin(trackData As TrackPlayer, TriggerOn As Long, Optional Position As Integer = -1)
    Sub AddTrack2Plugin(trackID As Integer, TriggerOn As Long, Optional Position As Integer = -1)
    Sub AssistedStateChanged(newState As Boolean)
    Sub AutoDJStateChanged(newState As Boolean)
    Function AvailableActions() As List(Of Events.EventAction)
    Sub InputStateChanged(newState As Boolean)
    Sub KeyDown(sender As Object, e As KeyEventArgs)
    Sub Closing()
    Sub PlaylistChanged()
    Sub TrackChanged(TrackData As TrackPlayer)
    Sub ReloadCategories()
    Sub ReloadLanguage()
    Function RunAction(ActionName As String, args() As String) As Boolean
    Sub Initialize(myHost As IHost)
    Function LoadGUI() As UserControl
    Sub ShowConfig()
    Sub ShowMain()
    Sub ShowAbout()
    ReadOnly Property HasActions As Boolean
    ReadOnly Property NotifyOnPlaylistChange As Boolean
    ReadOnly Property NotifyOnTrackChange As Boolean
    ReadOnly Property NotifyOnUIChange As Boolean
    ReadOnly Property PluginDescription As String
    ReadOnly Property PluginName As String
    ReadOnly Property PluginTitle As String
    ReadOnly Property PluginVersion As String
    ReadOnly Property PluginZone As Integer
End Interface

Public Interface IHost
    Function GetSetting(pluginName As String, key As String, defaultValue As String) As String
    Sub SetSetting(pluginName As String, key As String, value As String)
End Interface

Public Class TrackPlayer
End Class

Namespace Events
    Public Class EventAction
    End Class
End Namespace
