' Stand-in for the host program's LcdStudio.CoreInterfaces, which no registry serves: only the
' members that the plug-in calls, with the host's side filled by Host.vb beside this file.
Imports System.Windows.Forms

Namespace CoreInterfaces

    ''' <summary>What the host hands to a plug-in to file and fill its display variables.</summary>
    Public Interface IDataService
        Sub RegisterVariable(ByVal group As String, ByVal name As String, ByVal path As String)
        Sub SetValue(ByVal name As String, ByVal value As Object)
    End Interface

    ''' <summary>The base of a data plug-in that the host creates, registers and ticks.</summary>
    Public MustInherit Class AbstractDataPlugin
        ''' <summary>The settings object the host creates from ConfigType and hands in.</summary>
        Protected Friend _settings As Object
        ''' <summary>The group name the host files the plug-in's variables under.</summary>
        Public Property Group() As String
        ''' <summary>Milliseconds between the host's UpdateData calls.</summary>
        Public Property UpdateInterval() As Integer

        Public MustOverride ReadOnly Property Serializable() As Boolean
        Public MustOverride ReadOnly Property ConfigType() As Type
        Public MustOverride ReadOnly Property ConfigPanel() As Control
        Public MustOverride Sub RegisterData(ByVal ds As IDataService)
        Public MustOverride Sub UpdateData(ByVal ds As IDataService)
    End Class
End Namespace
