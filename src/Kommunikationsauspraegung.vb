' Provides a user control that shows and edits one communication characteristic: its description,
' its assignment to active target groups, and a rich-text document held in a temporary RTF file.
' Setting the number properties reloads everything through Refresh_Daten and get_data, which pass
' settings to the Dokumente1 child control and then fill the text box, the checklist and the
' editor. Connection string, employee number and temp path are copied into shared Globals, which
' the database objects read. Save_Data stores the description and the groups, the rich text goes
' through the editor's extended-save event, and Kommunikationstext_Changed tracks unsaved text
' between loads and saves.
Imports KommAuspraegung.DB.cpMainDataProvidertableAdapters.T_KommunikationAuspraegungTableAdapter
Imports KommAuspraegung.DB
Imports System.IO

Public Class Kommunikationsauspraegung
    Private m_ConnectionString As String
    Private m_Themanr As Integer
    Private m_Kommunkationnr As Integer
    Private m_KommunikationAuspraegungnr As Integer
    Private m_Doktype As Integer
    Private m_Mitarbeiternr As Integer
    Private m_TempFilePath As String
    Dim Kommauspraegung As New DB.KommunikationAuspraegung
    Dim Zielgrp As New System.Data.DataTable
    Dim Zielgruppen As New DB.clsZielgruppe
    Dim KommunikationAuspraegungZielgruppe As New DB.clsKommunikationAuspraegung_Zielgruppe
    ''' <summary>
    ''' Public flag for unsaved rich text. The editor's change event sets it, and each load,
    ''' extended save, Save_rtfdata and Discard_Changes clears it.
    ''' </summary>
    Public Kommunikationstext_Changed As Boolean = False
    ''' <summary>
    ''' Path of the temp RTF file from the current load. It starts as Nothing, which VB compares
    ''' equal to "", so the first load deletes nothing.
    ''' </summary>
    Private rtffilename As String

    <System.ComponentModel.Category("Options"), _
    System.ComponentModel.Description("ConnectionString"), _
    System.ComponentModel.DefaultValue("data source=dbserver.example;initial catalog=ThemenManagement;persist security info=False;workstation id=WORKSTATION01;packet size=4096;user id=sa;password=<password>")> _
    Public Property ConnectionString() As String
        Get
            Return m_ConnectionString
        End Get
        Set(ByVal value As String)
            ' Only a changed value is copied into Globals, where the database objects pick up the
            ' connection.
            If m_ConnectionString <> value Then
                m_ConnectionString = value
                Globals.conn.sConnectionString = value
                Globals.sConnectionString = value
            End If
        End Set
    End Property
    <System.ComponentModel.Category("Options"), _
    System.ComponentModel.Description("ThemaNr"), _
    System.ComponentModel.DefaultValue(1)> _
    Public Property ThemaNr() As Integer
        Get
            Return m_Themanr

        End Get
        Set(ByVal value As Integer)
            ' Reloads only on a real change. Any error from the reload is swallowed, which leaves
            ' the new number set but the display possibly stale.
            If m_Themanr <> value Then
                m_Themanr = value
                Try

                    Refresh_Daten()



                Catch

                End Try
            End If
            
        End Set
    End Property
    <System.ComponentModel.Category("Options"), _
    System.ComponentModel.Description("Kommunkationnr"), _
    System.ComponentModel.DefaultValue(1)> _
    Public Property Kommunkationnr() As Integer
        Get
            Return m_Kommunkationnr

        End Get
        Set(ByVal value As Integer)
            ' Same pattern as ThemaNr: a changed number triggers a full reload, and errors are
            ' ignored.
            If m_Kommunkationnr <> value Then
                m_Kommunkationnr = value
                Try
                    Refresh_Daten()
                Catch

                End Try
            End If
        End Set
    End Property


    <System.ComponentModel.Category("Options"), _
    System.ComponentModel.Description("KommunikationAuspraegungnr"), _
    System.ComponentModel.DefaultValue(1)> _
    Public Property KommunikationAuspraegungnr() As Integer
        Get
            Return m_KommunikationAuspraegungnr

        End Get
        Set(ByVal value As Integer)
            ' get_data loads this number, so changing it switches the displayed record.
            If m_KommunikationAuspraegungnr <> value Then
                m_KommunikationAuspraegungnr = value
                Try
                    Refresh_Daten()
                Catch

                End Try
            End If

        End Set
    End Property

    <System.ComponentModel.Category("Options"), _
    System.ComponentModel.Description("Dokumenttype"), _
    System.ComponentModel.DefaultValue(1)> _
    Public Property Doktype() As Integer
        Get
            Return m_Doktype
 
        End Get
        Set(ByVal value As Integer)
            ' Unlike the number properties, this setter does not reload. The new type reaches
            ' Dokumente1 only on the next Refresh_Daten.
            If m_Doktype <> value Then
                m_Doktype = value
           
            End If
           
        End Set
    End Property



    <System.ComponentModel.Category("Options"), _
   System.ComponentModel.Description("Mitarbeiternr"), _
   System.ComponentModel.DefaultValue(1)> _
    Public Property Mitarbeiternr() As Integer
        Get
            Return m_Mitarbeiternr

        End Get
        Set(ByVal value As Integer)
            If m_Mitarbeiternr <> value Then
                m_Mitarbeiternr = value
                Globals.Mitarbeiternr = value
            End If

        End Set
    End Property

    <System.ComponentModel.Category("Options"), _
    System.ComponentModel.Description("Temp Filepath"), _
    System.ComponentModel.DefaultValue("h:\tssettings\themenmgmt")> _
    Public Property TempFilePath() As String
        Get
            Return m_TempFilePath

        End Get
        Set(ByVal value As String)
            If m_TempFilePath <> value Then
                m_TempFilePath = value
                Globals.TmpFilepath = value
            End If

        End Set
    End Property


    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Try
            ' DefaultValue attributes do not assign values, so the fields are still Nothing or 0
            ' here and those values go into Globals. The setters overwrite them once a host
            ' assigns the properties.
            Globals.conn.sConnectionString = ConnectionString
            Globals.sConnectionString = ConnectionString
        Catch

        End Try
        Globals.Mitarbeiternr = Mitarbeiternr
        Globals.TmpFilepath = TempFilePath

    End Sub

    Public Sub Refresh_Daten()
        Dokumente1.ConnectionString = ConnectionString
        Dokumente1.Doktype = Doktype
        ' Dokumente1 is given the characteristic number as its ThemaNr, not m_Themanr.
        Dokumente1.ThemaNr = KommunikationAuspraegungnr
        Dokumente1.Mitarbeiternr = Mitarbeiternr
        Dokumente1.TempFilePath = TempFilePath
        get_data()
    End Sub

    Public Sub get_data()
        ' Get_Auspraegung fills Kommauspraegung, including its table of assigned groups, which the
        ' loop below reads.
        Kommauspraegung.Get_Auspraegung(KommunikationAuspraegungnr)
        txtBeschreibung.Text = Kommauspraegung.sBeschreibung.Value


        ' The group object needs the shared connection provider before SelectAll.
        Zielgruppen.cpMainConnectionProvider = Globals.conn

        Zielgrp = Zielgruppen.SelectAll
        chklistboxZielgruppe.Items.Clear()
        Dim blnvalue As Boolean = False

        ' Only active groups are listed, and each is checked if its number appears among the
        ' assigned rows. For example, active groups 1, 2 and 3 with group 2 assigned give three
        ' items with only the second checked. An assigned but inactive group is not shown at all.
        For Each rowZielgruppe As DataRow In Zielgrp.Rows

            blnvalue = False
            If rowZielgruppe("aktiv") = True Then

                For Each rowKommAuspZielgruppe As DataRow In Kommauspraegung.KommunikationAuspraegung_Zielgruppen.Rows

                    If rowZielgruppe("Zielgruppenr") = rowKommAuspZielgruppe("Zielgruppenr") Then

                        blnvalue = True

                    End If
                Next

                chklistboxZielgruppe.Items.Add(rowZielgruppe("Bezeichnung"), blnvalue)

            End If
        Next
        ' Each load writes to a new random file under TmpFilepath, e.g.
        ' "h:\tssettings\themenmgmt\RTF_<random>.rtf"; the file of the previous load is deleted.
        If rtffilename <> "" Then File.Delete(rtffilename)
        rtffilename = Globals.TmpFilepath & "\RTF_" & Path.GetRandomFileName & ".rtf"
        Kommauspraegung.Get_Dokument(rtffilename)
        ShurtfEditor1.Document = rtffilename
        ShurtfEditor1.set_Dokument()

        ' The freshly loaded text counts as unchanged.
        Kommunikationstext_Changed = False

    End Sub

    Private Sub ToolStripButton1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripButton1.Click
        Save_Data()
    End Sub

    Public Sub Save_Data()

        ' Saves description and group assignments from the current check states; the rich text is
        ' saved only through SaveExtended_Clicked, so its changed flag stays as it is.
        Kommauspraegung.sBeschreibung = txtBeschreibung.Text
        Kommauspraegung.Save_Data()
        ' The assignments are taken from the checklist as the last get_data filled it, with any
        ' check changes made since.
        Kommauspraegung.save_zuteilung(chklistboxZielgruppe)

    End Sub

    Private Sub ShurtfEditor1_RTFText_Changed() Handles ShurtfEditor1.RTFText_Changed
        Kommunikationstext_Changed = True
    End Sub

    Private Sub ShurtfEditor1_SaveExtended_Clicked(ByVal filename As String, ByVal rtftext As String) Handles ShurtfEditor1.SaveExtended_Clicked

        ' Stores the editor's current document path in sRTFText, then Save_Dokument saves from the
        ' file name passed in by the event.
        Kommauspraegung.sRTFText = ShurtfEditor1.Document

        Kommauspraegung.Save_Dokument(filename)

        ' The parent communication is loaded only to get its topic number for Save_freitext, and
        ' it is disposed afterwards.
        Dim newkomm As New db.clsKommunikation
        newkomm.cpMainConnectionProvider = Globals.conn
        newkomm.iKommunikationNr = Kommauspraegung.iKommunikationNr.Value
        newkomm.SelectOne()

        Kommauspraegung.Save_freitext(Kommauspraegung.iKommunikationAuspraegungNr.Value, rtftext, 2, newkomm.iThemaNr.Value)
        newkomm.Dispose()

        Kommunikationstext_Changed = False

    End Sub

    Public Sub Delete()
        ' Removes the record for the current number. The displayed data is not reloaded.
        Kommauspraegung.Delete_Kommunikationsauspraegung(KommunikationAuspraegungnr)
    End Sub

    Public Function Change_Description() As String
        Dim Bezeichnung As String


        ' InputBox returns "" on Cancel or empty input. Then nothing is saved, and "" tells the
        ' caller the name is unchanged.
        Bezeichnung = InputBox("Neue Bezeichnung", "Neue Bezeichnung")

        If Bezeichnung <> "" Then

            Kommauspraegung.sBezeichnung = Bezeichnung
            Kommauspraegung.Save_Data()
            Return Bezeichnung

        Else
            Return ""
        End If

    End Function

    Private Sub ToolStrip1_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles ToolStrip1.ItemClicked

    End Sub

    Private Sub tsbtnEintragAlles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnEintragAlles.Click
        ' The text form is opened for the communication number, not the characteristic, and shown
        ' without blocking. Errors while opening it appear in a message box.
        Dim form As New frmAuspraegungstexte(Kommunkationnr)
        Try

            form.Show()
        Catch ex As Exception

            MsgBox(ex.Message)
        End Try
        


    End Sub

    Public Sub Save_rtfdata()
        ' The flag is cleared after the editor's extended save returns.
        ShurtfEditor1.Save_Extended()
        Kommunikationstext_Changed = False
    End Sub

    Public Sub Discard_Changes()
        ' Resets the editor's modified state and the flag without reloading, so the edited text
        ' stays visible.
        ShurtfEditor1.set_modified_false()
        Kommunikationstext_Changed = False
    End Sub


End Class
