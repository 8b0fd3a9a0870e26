' Publishes the fields of a tag-based text log as named variables on an IDataService. RegisterData
' declares every variable under Group and sets UpdateInterval to 1000. Each time UpdateData is
' called it rereads the whole file and copies each tag's text into the matching variable through
' readValue, readIntValue or readDecValue. The three readers share one lookup, a case-insensitive
' search for <tag> and </tag>. The log path lives in the _settings object, which is also handed to
' UserControl1, so edits there are seen on the next update.
Imports System
Imports System.IO
Imports System.ComponentModel
Imports LcdStudio.CoreInterfaces

Public Class Plugin
    Inherits AbstractDataPlugin

    Public Overrides ReadOnly Property Serializable() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Names MySettings as the settings type; UpdateData and ConfigPanel both cast _settings to it.
    ''' </summary>
    Public Overrides ReadOnly Property ConfigType() As Type
        Get
            Return GetType(MySettings)
        End Get
    End Property

    Public Overrides ReadOnly Property ConfigPanel() As System.Windows.Forms.Control
        Get
            ' A new panel is built on every read, but each one gets the same _settings reference,
            ' so text typed there changes the LogPath that UpdateData reads.
            Return New UserControl1(DirectCast(_settings, MySettings))
        End Get
    End Property

    Public Overrides Sub RegisterData(ByVal ds As IDataService)
        ' Each variable has a dotted key, which UpdateData uses with SetValue, and a backslash
        ' path; the keys set there must match these character for character.
        ds.RegisterVariable(Group, "AquaReader.LastUpdate", "AquaReader\LastUpdate")
        ds.RegisterVariable(Group, "AquaReader.Sensors.1", "AquaReader\Sensors\1")
        ds.RegisterVariable(Group, "AquaReader.Sensors.2", "AquaReader\Sensors\2")
        ds.RegisterVariable(Group, "AquaReader.Sensors.3", "AquaReader\Sensors\3")
        ds.RegisterVariable(Group, "AquaReader.Sensors.4", "AquaReader\Sensors\4")
        ds.RegisterVariable(Group, "AquaReader.Sensors.5", "AquaReader\Sensors\5")
        ds.RegisterVariable(Group, "AquaReader.Sensors.6", "AquaReader\Sensors\6")
        ds.RegisterVariable(Group, "AquaReader.Fans.1.RPM", "AquaReader\Fans\1\RPM")
        ds.RegisterVariable(Group, "AquaReader.Fans.2.RPM", "AquaReader\Fans\2\RPM")
        ds.RegisterVariable(Group, "AquaReader.Fans.3.RPM", "AquaReader\Fans\3\RPM")
        ds.RegisterVariable(Group, "AquaReader.Fans.4.RPM", "AquaReader\Fans\4\RPM")
        ds.RegisterVariable(Group, "AquaReader.Fans.1.Power", "AquaReader\Fans\1\Power")
        ds.RegisterVariable(Group, "AquaReader.Fans.2.Power", "AquaReader\Fans\2\Power")
        ds.RegisterVariable(Group, "AquaReader.Fans.3.Power", "AquaReader\Fans\3\Power")
        ds.RegisterVariable(Group, "AquaReader.Fans.4.Power", "AquaReader\Fans\4\Power")
        ds.RegisterVariable(Group, "AquaReader.Leds.1", "AquaReader\Leds\1")
        ds.RegisterVariable(Group, "AquaReader.Leds.2", "AquaReader\Leds\2")
        ds.RegisterVariable(Group, "AquaReader.Flows.1.Hour", "AquaReader\Flows\1\Hour")
        ds.RegisterVariable(Group, "AquaReader.Flows.1.Minute", "AquaReader\Flows\1\Minute")
        ds.RegisterVariable(Group, "AquaReader.Flows.2.Hour", "AquaReader\Flows\2\Hour")
        ds.RegisterVariable(Group, "AquaReader.Flows.2.Minute", "AquaReader\Flows\2\Minute")
        ds.RegisterVariable(Group, "AquaReader.Tubemeter.Level", "AquaReader\Tubemeter\Level")
        ds.RegisterVariable(Group, "AquaReader.Tubemeter.Wave", "AquaReader\Tubemeter\Wave")
        ds.RegisterVariable(Group, "AquaReader.PowerSensors.1", "AquaReader\PowerSensors\1")
        ds.RegisterVariable(Group, "AquaReader.PowerSensors.2", "AquaReader\PowerSensors\2")
        ds.RegisterVariable(Group, "AquaReader.AquaStreams.1.Voltage", "AquaReader\AquaStreams\1\Voltage")
        ds.RegisterVariable(Group, "AquaReader.AquaStreams.1.Current", "AquaReader\AquaStreams\1\Current")
        ds.RegisterVariable(Group, "AquaReader.AquaStreams.1.Power", "AquaReader\AquaStreams\1\Power")
        ds.RegisterVariable(Group, "AquaReader.AquaStreams.1.Frequency", "AquaReader\AquaStreams\1\Frequency")
        ds.RegisterVariable(Group, "AquaReader.AquaStreams.2.Voltage", "AquaReader\AquaStreams\2\Voltage")
        ds.RegisterVariable(Group, "AquaReader.AquaStreams.2.Current", "AquaReader\AquaStreams\2\Current")
        ds.RegisterVariable(Group, "AquaReader.AquaStreams.2.Power", "AquaReader\AquaStreams\2\Power")
        ds.RegisterVariable(Group, "AquaReader.AquaStreams.2.Frequency", "AquaReader\AquaStreams\2\Frequency")
        ' Exposes the configured path itself, so a display can show which file is being read.
        ds.RegisterVariable(Group, "AquaReader.Settings.LogPath", "AquaReader\Settings\LogPath")
        UpdateInterval = 1000
    End Sub

    Public Overrides Sub UpdateData(ByVal ds As IDataService)
        Dim strFullText As String
        ' DirectCast throws if _settings is not a MySettings, and a Nothing settings object makes
        ' the LogPath access throw.
        Dim strLogPath As String = DirectCast(_settings, MySettings).LogPath
        ' Published before the existence check, so the path is shown even when the file cannot be
        ' found.
        ds.SetValue("AquaReader.Settings.LogPath", strLogPath)
        ' File.Exists is also False for an empty or Nothing path and for a directory, so an unset
        ' path takes this branch instead of reaching the FileStream.
        If (File.Exists(strLogPath) = False) Then
            ' Every registered reading is reset so that no value from an earlier read stays on
            ' display; LastUpdate carries a message instead of a timestamp.
            ds.SetValue("AquaReader.LastUpdate", "Unable to read log file")
            ds.SetValue("AquaReader.Sensors.1", 0)
            ds.SetValue("AquaReader.Sensors.2", 0)
            ds.SetValue("AquaReader.Sensors.3", 0)
            ds.SetValue("AquaReader.Sensors.4", 0)
            ds.SetValue("AquaReader.Sensors.5", 0)
            ds.SetValue("AquaReader.Sensors.6", 0)
            ds.SetValue("AquaReader.Fans.1.RPM", 0)
            ds.SetValue("AquaReader.Fans.2.RPM", 0)
            ds.SetValue("AquaReader.Fans.3.RPM", 0)
            ds.SetValue("AquaReader.Fans.4.RPM", 0)
            ds.SetValue("AquaReader.Fans.1.Power", 0)
            ds.SetValue("AquaReader.Fans.2.Power", 0)
            ds.SetValue("AquaReader.Fans.3.Power", 0)
            ds.SetValue("AquaReader.Fans.4.Power", 0)
            ds.SetValue("AquaReader.Leds.1", 0)
            ds.SetValue("AquaReader.Leds.2", 0)
            ds.SetValue("AquaReader.Flows.1.Hour", 0)
            ds.SetValue("AquaReader.Flows.1.Minute", 0)
            ds.SetValue("AquaReader.Flows.2.Hour", 0)
            ds.SetValue("AquaReader.Flows.2.Minute", 0)
            ds.SetValue("AquaReader.Tubemeter.Level", 0)
            ds.SetValue("AquaReader.Tubemeter.Wave", 0)
            ds.SetValue("AquaReader.PowerSensors.1", 0)
            ds.SetValue("AquaReader.PowerSensors.2", 0)
            ds.SetValue("AquaReader.AquaStreams.1.Voltage", 0)
            ds.SetValue("AquaReader.AquaStreams.1.Current", 0)
            ds.SetValue("AquaReader.AquaStreams.1.Power", 0)
            ds.SetValue("AquaReader.AquaStreams.1.Frequency", 0)
            ds.SetValue("AquaReader.AquaStreams.2.Voltage", 0)
            ds.SetValue("AquaReader.AquaStreams.2.Current", 0)
            ds.SetValue("AquaReader.AquaStreams.2.Power", 0)
            ds.SetValue("AquaReader.AquaStreams.2.Frequency", 0)

            Exit Sub
        End If

        ' Opened read-only; disposing the StreamReader at the end of the Using block also closes
        ' this stream.
        Dim fsLogFile As FileStream = New FileStream(strLogPath, FileMode.Open, FileAccess.Read)
        Using sr As StreamReader = New StreamReader(fsLogFile)
            ' The whole file is read on every update and then searched once per tag.
            strFullText = sr.ReadToEnd
        End Using

        ' Date and time are joined by a space; when both tags are absent the result is a single
        ' space, because readValue returns an empty string for each.
        ds.SetValue("AquaReader.LastUpdate", readValue(strFullText, "date") & " " & readValue(strFullText, "time"))
        ' Sensor values carry two implied decimals, so tag text 23,45 becomes 2345 and then 23.45.
        ds.SetValue("AquaReader.Sensors.1", readDecValue(strFullText, "sensor1", 2))
        ds.SetValue("AquaReader.Sensors.2", readDecValue(strFullText, "sensor2", 2))
        ds.SetValue("AquaReader.Sensors.3", readDecValue(strFullText, "sensor3", 2))
        ds.SetValue("AquaReader.Sensors.4", readDecValue(strFullText, "sensor4", 2))
        ds.SetValue("AquaReader.Sensors.5", readDecValue(strFullText, "sensor5", 2))
        ds.SetValue("AquaReader.Sensors.6", readDecValue(strFullText, "sensor6", 2))
        ' Fan speeds are whole numbers; a missing tag gives 0 and unreadable text gives 999999.
        ds.SetValue("AquaReader.Fans.1.RPM", readIntValue(strFullText, "fan1rpm"))
        ds.SetValue("AquaReader.Fans.2.RPM", readIntValue(strFullText, "fan2rpm"))
        ds.SetValue("AquaReader.Fans.3.RPM", readIntValue(strFullText, "fan3rpm"))
        ds.SetValue("AquaReader.Fans.4.RPM", readIntValue(strFullText, "fan4rpm"))
        ds.SetValue("AquaReader.Fans.1.Power", readDecValue(strFullText, "fan1power", 2))
        ds.SetValue("AquaReader.Fans.2.Power", readDecValue(strFullText, "fan2power", 2))
        ds.SetValue("AquaReader.Fans.3.Power", readDecValue(strFullText, "fan3power", 2))
        ds.SetValue("AquaReader.Fans.4.Power", readDecValue(strFullText, "fan4power", 2))
        ds.SetValue("AquaReader.Leds.1", readDecValue(strFullText, "led1power", 2))
        ds.SetValue("AquaReader.Leds.2", readDecValue(strFullText, "led2power", 2))
        ' Flow values use four implied decimals: 1.2345 becomes 12345, which is divided by 10000.
        ds.SetValue("AquaReader.Flows.1.Hour", readDecValue(strFullText, "flow1hour", 4))
        ds.SetValue("AquaReader.Flows.1.Minute", readDecValue(strFullText, "flow1minute", 4))
        ds.SetValue("AquaReader.Flows.2.Hour", readDecValue(strFullText, "flow2hour", 4))
        ds.SetValue("AquaReader.Flows.2.Minute", readDecValue(strFullText, "flow2minute", 4))
        ds.SetValue("AquaReader.Tubemeter.Level", readDecValue(strFullText, "tubemeterlevel", 2))
        ds.SetValue("AquaReader.Tubemeter.Wave", readDecValue(strFullText, "tubemeterwave", 2))
        ds.SetValue("AquaReader.PowerSensors.1", readDecValue(strFullText, "powersensor1", 2))
        ds.SetValue("AquaReader.PowerSensors.2", readDecValue(strFullText, "powersensor2", 2))
        ' AquaStream voltage and power use one implied decimal, while current and frequency are
        ' read as integers.
        ds.SetValue("AquaReader.AquaStreams.1.Voltage", readDecValue(strFullText, "aquastream1voltage", 1))
        ds.SetValue("AquaReader.AquaStreams.1.Current", readIntValue(strFullText, "aquastream1current"))
        ds.SetValue("AquaReader.AquaStreams.1.Power", readDecValue(strFullText, "aquastream1power", 1))
        ' The tag is spelled frequence here, and it has to match the tag in the file rather than
        ' the variable name.
        ds.SetValue("AquaReader.AquaStreams.1.Frequency", readIntValue(strFullText, "aquastream1frequence"))
        ds.SetValue("AquaReader.AquaStreams.2.Voltage", readDecValue(strFullText, "aquastream2voltage", 1))
        ds.SetValue("AquaReader.AquaStreams.2.Current", readIntValue(strFullText, "aquastream2current"))
        ds.SetValue("AquaReader.AquaStreams.2.Power", readDecValue(strFullText, "aquastream2power", 1))
        ds.SetValue("AquaReader.AquaStreams.2.Frequency", readIntValue(strFullText, "aquastream2frequence"))

    End Sub

    ''' <summary>
    ''' Returns the raw text between the first &lt;tag&gt; and the next &lt;/tag&gt;, or an empty
    ''' string if either is missing. The search runs on lowercased copies, and the positions it
    ''' finds are applied to the original text, so the value keeps its case.
    ''' </summary>
    Function readValue(ByVal strFullText As String, ByVal strTag As String) As String
        Dim intStartPos As Integer
        Dim intEndPos As Integer

        intStartPos = strFullText.ToLower().IndexOf("<" & strTag.ToLower() & ">")
        If intStartPos = -1 Then Return ""

        ' Moves past the opening tag, which is the tag length plus two for the angle brackets, so
        ' <date> found at 10 puts the value at 16.
        intStartPos += strTag.Length + 2

        ' Searching from the value start finds the closing tag after this opening tag, not an
        ' earlier one.
        intEndPos = strFullText.ToLower().IndexOf("</" & strTag.ToLower() & ">", intStartPos)
        If intEndPos = -1 Then Return ""

        ' The value is not trimmed, so spaces or line breaks around it stay in it.
        Return strFullText.Substring(intStartPos, intEndPos - intStartPos)
    End Function

    ''' <summary>
    ''' Uses the same search as readValue, but returns 0 when a tag is missing and 999999 when the
    ''' text between the tags is not numeric.
    ''' </summary>
    Function readIntValue(ByVal strFullText As String, ByVal strTag As String) As Integer
        Dim str As String
        Dim intStartPos As Integer
        Dim intEndPos As Integer

        intStartPos = strFullText.ToLower().IndexOf("<" & strTag.ToLower() & ">")
        If intStartPos = -1 Then Return 0

        intStartPos += strTag.Length + 2

        intEndPos = strFullText.ToLower().IndexOf("</" & strTag.ToLower() & ">", intStartPos)
        If intEndPos = -1 Then Return 0

        ' Each minus sign becomes a zero: a value of - reads as 0, and -5 reads as 05, which is 5.
        str = strFullText.Substring(intStartPos, intEndPos - intStartPos).Replace("-", "0")
        If IsNumeric(str) = True Then
            ' A fractional value that IsNumeric accepts is rounded to an integer by CInt.
            Return CInt(str)
        Else
            Return 999999
        End If
    End Function

    ''' <summary>
    ''' The scale comes from intNumDecPoints rather than from the text, because the separators are
    ''' dropped before parsing.
    ''' </summary>
    Function readDecValue(ByVal strFullText As String, ByVal strTag As String, ByVal intNumDecPoints As Integer) As Decimal
        Dim str As String
        Dim intStartPos As Integer
        Dim intEndPos As Integer

        intStartPos = strFullText.ToLower().IndexOf("<" & strTag.ToLower() & ">")
        If intStartPos = -1 Then Return 0

        intStartPos += strTag.Length + 2

        intEndPos = strFullText.ToLower().IndexOf("</" & strTag.ToLower() & ">", intStartPos)
        If intEndPos = -1 Then Return 0

        ' Both comma and point are removed, so only the digit count matters: with two decimals,
        ' 12.34 gives 1234 and then 12.34, but 12.3 gives 123 and then 1.23.
        str = strFullText.Substring(intStartPos, intEndPos - intStartPos).Replace(",", "").Replace(".", "").Replace("-", "0")
        If IsNumeric(str) = True Then
            ' 10 ^ intNumDecPoints is a Double, so the quotient is a Double converted back to
            ' Decimal; for example, 1234 / 10^2 gives 12.34.
            Return CDec(CDec(str) / (10 ^ intNumDecPoints))
        Else
            ' As in readIntValue, 999999 marks unparsable text and 0 marks a missing tag.
            Return 999999
        End If
    End Function

End Class
