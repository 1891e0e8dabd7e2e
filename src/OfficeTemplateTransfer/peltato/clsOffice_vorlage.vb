Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Namespace OfficeTemplateTransfer.peltato
''' <summary>
''' One row of office_vorlage; the key is iOffice_vorlagenr.
''' </summary>
Public Class clsOffice_vorlage
    Inherits clsDBInteractionBase

    Public Property iOffice_vorlagenr As SqlInt32

    ''' <summary>
    ''' Used only to test whether the number exists: the caller checks the returned table's row
    ''' count. The adapter opens a closed connection itself, so callers need not open it.
    ''' </summary>
    Public Function SelectOne() As DataTable
        Dim cmd As New SqlCommand("SELECT * FROM office_vorlage WHERE office_vorlagenr = @office_vorlagenr", cpMainConnectionProvider.DBConnection)
        cmd.Parameters.AddWithValue("@office_vorlagenr", iOffice_vorlagenr)
        Return Fill(cmd)
    End Function
End Class
End Namespace
