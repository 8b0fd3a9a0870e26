Imports System.IO
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports AquaReader
Imports LcdStudio
Imports Xunit

' Each test joins Plugin as the stand-in host does: settings loaded from a saved file, RegisterData,
' then UpdateData. The host's data service refuses a name never registered, so every UpdateData
' here also checks that the names it sets were registered.
Public Class PluginTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test and disposes it afterwards, so each
    ''' test gets its own random temporary folder, plug-in and data service.
    ''' </summary>
    Private ReadOnly _dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly _plugin As New Plugin()
    Private ReadOnly _ds As New DataService()

    ''' <summary>
    ''' Removes the folder with everything in it, including the log files and the saved settings.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>
    ''' Returns the full path so a test can pass it straight on as the plug-in's log path.
    ''' </summary>
    Private Function WriteFile(ByVal name As String, ByVal text As String) As String
        Dim fullPath As String = Path.Combine(_dir, name)
        File.WriteAllText(fullPath, text)
        Return fullPath
    End Function

    ''' <summary>
    ''' Saves a MySettings holding only the given log path as XML, which Host.Start deserializes
    ''' with the plug-in's ConfigType when the plug-in is Serializable, before calling RegisterData;
    ''' every test goes through this so the plug-in starts as it would under the host.
    ''' </summary>
    Private Sub Start(ByVal logPath As String)
        Dim settingsFile As String = Path.Combine(_dir, "settings.xml")
        Using stream As Stream = File.Create(settingsFile)
            Call New XmlSerializer(GetType(MySettings)).Serialize(stream, New MySettings With {.LogPath = logPath})
        End Using
        Host.Start(_plugin, settingsFile, _ds)
    End Sub

    <Fact>
    Public Sub RegisterDataRegistersEveryVariableAndSetsTheInterval()
        ' No log path is needed, because RegisterVariable stores a Nothing value for each name, so
        ' Values.Count is the number of registered names, the same 34 names the next test expects.
        Start(Nothing)
        Assert.Equal(34, _ds.Values.Count)
        ' The host's timer uses this as its Interval, so UpdateData runs once a second.
        Assert.Equal(1000, _plugin.UpdateInterval)
    End Sub

    <Fact>
    Public Sub UpdateDataPublishesTheLogReadingsScaled()
        ' The readings use comma decimals, some values are "-", "n/a" or "off", and one tag is
        ' written as SENSOR3.
        Dim logPath As String = WriteFile("log.xml",
            "<log><date>16.12.2026</date><time>10:00:00</time>" &
            "<sensor1>21,01</sensor1><sensor2>22,02</sensor2><SENSOR3>23,03</SENSOR3><sensor4>24,04</sensor4><sensor5>25,05</sensor5><sensor6>26,06</sensor6>" &
            "<fan1rpm>1100</fan1rpm><fan2rpm>1200</fan2rpm><fan3rpm>1300</fan3rpm><fan4rpm>-</fan4rpm>" &
            "<fan1power>51,10</fan1power><fan2power>52,20</fan2power><fan3power>53,30</fan3power><fan4power>54,40</fan4power>" &
            "<led1power>31,50</led1power><led2power>-</led2power>" &
            "<flow1hour>0,1234</flow1hour><flow1minute>0,0021</flow1minute><flow2hour>1,5000</flow2hour><flow2minute>0,0250</flow2minute>" &
            "<tubemeterlevel>80,25</tubemeterlevel><tubemeterwave>n/a</tubemeterwave><powersensor1>120,75</powersensor1><powersensor2>130,50</powersensor2>" &
            "<aquastream1voltage>12,1</aquastream1voltage><aquastream1current>350</aquastream1current><aquastream1power>4,2</aquastream1power><aquastream1frequence>50</aquastream1frequence>" &
            "<aquastream2voltage>11,9</aquastream2voltage><aquastream2current>off</aquastream2current><aquastream2power>3,8</aquastream2power><aquastream2frequence>48</aquastream2frequence></log>")
        Start(logPath)

        _plugin.UpdateData(_ds)

        ' Traced from the log, "21,01" becomes the Decimal 21.01 and "1100" becomes the Integer
        ' 1100. A "-" gives 0, while "n/a" and "off" give 999999, and the upper-case SENSOR3 tag
        ' is still read. LastUpdate joins the date and time with a space, and the settings'
        ' LogPath is published back unchanged.
        Dim expected As New Dictionary(Of String, Object) From {
            {"AquaReader.Settings.LogPath", logPath}, {"AquaReader.LastUpdate", "16.12.2026 10:00:00"},
            {"AquaReader.Sensors.1", 21.01D}, {"AquaReader.Sensors.2", 22.02D}, {"AquaReader.Sensors.3", 23.03D},
            {"AquaReader.Sensors.4", 24.04D}, {"AquaReader.Sensors.5", 25.05D}, {"AquaReader.Sensors.6", 26.06D},
            {"AquaReader.Fans.1.RPM", 1100}, {"AquaReader.Fans.2.RPM", 1200}, {"AquaReader.Fans.3.RPM", 1300}, {"AquaReader.Fans.4.RPM", 0},
            {"AquaReader.Fans.1.Power", 51.1D}, {"AquaReader.Fans.2.Power", 52.2D}, {"AquaReader.Fans.3.Power", 53.3D}, {"AquaReader.Fans.4.Power", 54.4D},
            {"AquaReader.Leds.1", 31.5D}, {"AquaReader.Leds.2", 0D},
            {"AquaReader.Flows.1.Hour", 0.1234D}, {"AquaReader.Flows.1.Minute", 0.0021D}, {"AquaReader.Flows.2.Hour", 1.5D}, {"AquaReader.Flows.2.Minute", 0.025D},
            {"AquaReader.Tubemeter.Level", 80.25D}, {"AquaReader.Tubemeter.Wave", 999999D},
            {"AquaReader.PowerSensors.1", 120.75D}, {"AquaReader.PowerSensors.2", 130.5D},
            {"AquaReader.AquaStreams.1.Voltage", 12.1D}, {"AquaReader.AquaStreams.1.Current", 350},
            {"AquaReader.AquaStreams.1.Power", 4.2D}, {"AquaReader.AquaStreams.1.Frequency", 50},
            {"AquaReader.AquaStreams.2.Voltage", 11.9D}, {"AquaReader.AquaStreams.2.Current", 999999},
            {"AquaReader.AquaStreams.2.Power", 3.8D}, {"AquaReader.AquaStreams.2.Frequency", 48}}
        ' The expected values must match for all 34 registered names.
        Assert.Equal(expected, _ds.Values)
    End Sub

    <Fact>
    Public Sub UpdateDataReadsAMissingOrUnclosedTagAsZero()
        ' The text has no root element and sensor2 is never closed, yet fan1rpm after it is still
        ' read.
        Start(WriteFile("log.xml", "<date>16.12.2026</date><time>10:00:00</time><sensor1>25,34</sensor1><sensor2>12,34<fan1rpm>1200</fan1rpm>"))

        _plugin.UpdateData(_ds)

        Assert.Equal(25.34D, _ds.Values("AquaReader.Sensors.1"))
        Assert.Equal(0D, _ds.Values("AquaReader.Sensors.2"))
        Assert.Equal(1200, _ds.Values("AquaReader.Fans.1.RPM"))
        ' Tags that do not appear at all, like fan2rpm, also come out as 0.
        Assert.Equal(0, _ds.Values("AquaReader.Fans.2.RPM"))
        Assert.Equal(0, _ds.Values("AquaReader.AquaStreams.2.Frequency"))
    End Sub

    <Theory>
    <InlineData(Nothing)>
    <InlineData("no-such-log.xml")>
    Public Sub UpdateDataWithoutALogFileResetsEveryReading(ByVal logName As String)
        Dim logPath As String = If(logName Is Nothing, Nothing, Path.Combine(_dir, logName))
        Start(logPath)

        _plugin.UpdateData(_ds)

        ' The path is still published as given, and LastUpdate carries the message instead of a
        ' time.
        Assert.Equal(logPath, _ds.Values("AquaReader.Settings.LogPath"))
        Assert.Equal("Unable to read log file", _ds.Values("AquaReader.LastUpdate"))
        ' Every reading other than the settings and LastUpdate is set to 0.
        Assert.All(_ds.Values.Where(Function(v) Not v.Key.StartsWith("AquaReader.Settings.") AndAlso v.Key <> "AquaReader.LastUpdate"),
                   Sub(v) Assert.Equal(0, v.Value))
    End Sub

    <Fact>
    Public Sub ConfigPanelShowsThePathAndTheTypedPathIsReadNext()
        Dim firstLog As String = WriteFile("first.xml", "<sensor1>25,34</sensor1>")
        Dim typedLog As String = WriteFile("typed.xml", "<sensor1>30,50</sensor1>")
        Start(firstLog)
        ' Single fails unless the panel holds exactly one TextBox, and it starts out showing the
        ' loaded LogPath.
        Dim pathBox As TextBox = _plugin.ConfigPanel.Controls.OfType(Of TextBox)().Single()
        Assert.Equal(firstLog, pathBox.Text)

        ' Changing only the box, with no second Start, is enough for the next UpdateData to
        ' publish and read the typed file, where "30,50" gives 30.5.
        pathBox.Text = typedLog
        _plugin.UpdateData(_ds)

        Assert.Equal(typedLog, _ds.Values("AquaReader.Settings.LogPath"))
        Assert.Equal(30.5D, _ds.Values("AquaReader.Sensors.1"))
    End Sub
End Class
