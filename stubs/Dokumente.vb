' Stand-in for the outside component ThemenDokumente.Dokumente (the documents panel of a topic),
' written for this project. It only holds the settings that Kommunikationsauspraegung passes to
' it; it lists no documents.
Namespace ThemenDokumente

    Public Class Dokumente
        Inherits UserControl

        Private ReadOnly lblInfo As New Label()

        Public Sub New()
            lblInfo.Dock = DockStyle.Fill
            lblInfo.Text = "Dokumente"
            lblInfo.TextAlign = ContentAlignment.TopLeft
            Controls.Add(lblInfo)
        End Sub

        Public Property ConnectionString As String
        Public Property Doktype As Integer
        Public Property ThemaNr As Integer
        Public Property Mitarbeiternr As Integer
        Public Property TempFilePath As String

    End Class

End Namespace
