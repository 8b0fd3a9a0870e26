' Edits the LogPath of the MySettings object that Plugin.ConfigPanel passes in. Each change to the
' text box is written straight into that object, and Browse fills the box from a file dialog.
Imports LcdStudio.CoreInterfaces
Imports System.Windows.Forms

Public Class UserControl1
    Private _settings As MySettings = Nothing

    Public Sub New(ByVal settings As MySettings)
        Me.InitializeComponent()
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        BackColor = System.Drawing.Color.Transparent
        _settings = settings
        txtLogPath.Text = settings.LogPath
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        If OpenFileDialog1.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            txtLogPath.Text = OpenFileDialog1.FileName
        End If
    End Sub

    Private Sub txtLogPath_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtLogPath.TextChanged
        ' This also runs when the constructor or Browse sets the text and on each keystroke, so
        ' partly typed paths are stored too.
        _settings.LogPath = txtLogPath.Text
    End Sub
End Class
