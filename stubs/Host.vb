' Stand-in for the LCD display host program, which no registry serves: it loads a data plug-in,
' hands it its settings, registers its data, ticks its updates, shows its config panel in a
' window, and prints the variables to standard output in place of the display.
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports LcdStudio.CoreInterfaces

''' <summary>The host's data service: keeps each registered variable with its value.</summary>
Public Class DataService
    Implements IDataService

    Private ReadOnly _paths As New Dictionary(Of String, String)
    ''' <summary>The value of each registered variable, by name, in the order registered.</summary>
    Public ReadOnly Values As New Dictionary(Of String, Object)

    Public Sub RegisterVariable(ByVal group As String, ByVal name As String, ByVal path As String) Implements IDataService.RegisterVariable
        _paths(name) = path
        Values(name) = Nothing
    End Sub

    Public Sub SetValue(ByVal name As String, ByVal value As Object) Implements IDataService.SetValue
        If Not _paths.ContainsKey(name) Then Throw New KeyNotFoundException("Variable not registered: " & name)
        Values(name) = value
    End Sub

    ''' <summary>Stands in for the display: every registered variable's path and value.</summary>
    Public Sub Print(ByVal output As TextWriter)
        For Each name As String In _paths.Keys
            output.WriteLine(_paths(name) & " = " & Convert.ToString(Values(name)))
        Next
        output.WriteLine()
    End Sub
End Class

Public Module Host

    ''' <summary>
    ''' Creates the plug-in's settings from its ConfigType, loaded from settingsFile where the
    ''' plug-in is Serializable and one was saved, hands them in and registers its data.
    ''' </summary>
    Public Sub Start(ByVal plugin As AbstractDataPlugin, ByVal settingsFile As String, ByVal ds As IDataService)
        plugin._settings = Activator.CreateInstance(plugin.ConfigType)
        If plugin.Serializable AndAlso File.Exists(settingsFile) Then
            Using stream As Stream = File.OpenRead(settingsFile)
                plugin._settings = New XmlSerializer(plugin.ConfigType).Deserialize(stream)
            End Using
        End If
        plugin.Group = plugin.GetType().Assembly.GetName().Name
        plugin.RegisterData(ds)
    End Sub

    Public Sub Main(ByVal args() As String)
        Dim pluginType As Type = Reflection.Assembly.LoadFrom(args(0)).GetExportedTypes() _
            .First(Function(t) t.IsSubclassOf(GetType(AbstractDataPlugin)))
        Dim plugin As AbstractDataPlugin = DirectCast(Activator.CreateInstance(pluginType), AbstractDataPlugin)
        Dim settingsFile As String = Path.ChangeExtension(Path.GetFullPath(args(0)), ".settings.xml")
        Dim ds As New DataService()
        Start(plugin, settingsFile, ds)

        Dim window As New Form With {.Text = plugin.Group, .AutoSize = True}
        window.Controls.Add(plugin.ConfigPanel)
        AddHandler window.FormClosed,
            Sub()
                If Not plugin.Serializable Then Return
                Using stream As Stream = File.Create(settingsFile)
                    Call New XmlSerializer(plugin.ConfigType).Serialize(stream, plugin._settings)
                End Using
            End Sub
        Dim timer As New Timer With {.Interval = plugin.UpdateInterval}
        AddHandler timer.Tick,
            Sub()
                plugin.UpdateData(ds)
                ds.Print(Console.Out)
            End Sub
        timer.Start()
        Application.Run(window)
    End Sub
End Module
