' Holds application-wide values as module fields; frmAuspraegungstexte reads sConnectionString for
' its queries and TmpFilepath for scratch files.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Module Globals
    Public Spaltendaten As DataTable = New DataTable
    Public sConnectionString As String
    Public Mitarbeiternr As Integer

    Public conn As New db.clsConnectionProvider
    Public ConnectionFileName As String = ""
    Public TmpFilepath As String
  
End Module
