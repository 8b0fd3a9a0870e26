' Holds the single setting, the log file path that Plugin reads.
Imports System.Xml.Serialization

Public Class MySettings

    Public Property LogPath() As String
End Class
