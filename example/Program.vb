''' <summary>
''' Example host: shows one variant in the control Kommunikationsauspraegung.
''' Usage: KommAuspraegung.Example.exe Kommunikationnr KommunikationAuspraegungnr
''' </summary>
Module Program
    ''' <summary>
    ''' Main needs both arguments: a missing one makes args(...) throw, and a non-numeric one makes
    ''' CInt throw, before any window is shown.
    ''' </summary>
    Sub Main(ByVal args As String())
        Application.EnableVisualStyles()
        Application.Run(New Hauptfenster(CInt(args(0)), CInt(args(1))))
    End Sub
End Module

Public Class Hauptfenster
    Inherits Form

    Public ReadOnly Auspraegung As New Kommunikationsauspraegung

    Public Sub New(ByVal kommunikationnr As Integer, ByVal auspraegungnr As Integer)
        Dim menu As New MenuStrip
        menu.Items.Add("Umbenennen", Nothing, AddressOf Umbenennen)
        menu.Items.Add("Deaktivieren", Nothing, AddressOf Deaktivieren)
        Auspraegung.Dock = DockStyle.Fill
        ' The fill control is added before the menu so that the MenuStrip, docked at the top,
        ' takes the top edge and the control fills what is left.
        Controls.Add(Auspraegung)
        Controls.Add(menu)
        MainMenuStrip = menu
        ClientSize = New Drawing.Size(806, 554)
        Text = "Kommunikationsausprägung " & auspraegungnr

        ' Kommunikationsauspraegung gets a folder under the user's temp path; CreateDirectory does
        ' nothing when the folder already exists.
        Dim tempPath As String = Path.Combine(Path.GetTempPath(), "KommAuspraegung")
        Directory.CreateDirectory(tempPath)
        ' A missing "ThemenManagement" entry in the configuration makes ConnectionStrings(...)
        ' return Nothing, and reading ConnectionString then throws.
        Auspraegung.ConnectionString = ConfigurationManager.ConnectionStrings("ThemenManagement").ConnectionString
        Auspraegung.Mitarbeiternr = CInt(ConfigurationManager.AppSettings("Mitarbeiternr"))
        Auspraegung.TempFilePath = tempPath
        Auspraegung.Doktype = CInt(ConfigurationManager.AppSettings("Doktype"))
        Auspraegung.Kommunkationnr = kommunikationnr
        Auspraegung.KommunikationAuspraegungnr = auspraegungnr
    End Sub

    Private Sub Umbenennen(ByVal sender As Object, ByVal e As EventArgs)
        Dim name As String = Auspraegung.Change_Description()
        ' The title keeps its old text when the result is empty; Nothing also compares equal to ""
        ' in Visual Basic.
        If name <> "" Then Text = name
    End Sub

    Private Sub Deaktivieren(ByVal sender As Object, ByVal e As EventArgs)
        Auspraegung.Delete()
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' Unsaved text is either saved or discarded, never left pending, and closing goes on in
        ' both cases because e.Cancel is not set.
        If Auspraegung.Kommunikationstext_Changed Then
            If MsgBox("Der Text wurde geändert. Speichern?", MsgBoxStyle.YesNo, Text) = MsgBoxResult.Yes Then
                Auspraegung.Save_rtfdata()
            Else
                Auspraegung.Discard_Changes()
            End If
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
