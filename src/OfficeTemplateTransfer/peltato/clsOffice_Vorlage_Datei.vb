Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Namespace OfficeTemplateTransfer.peltato
''' <summary>
''' One row of office_vorlage_datei; the key is iOffice_vorlage_dateinr.
''' </summary>
Public Class clsOffice_Vorlage_Datei
    Inherits clsDBInteractionBase

    ''' <summary>
    ''' Key of the row. SelectOne and Update find the row by it, and SelectOne never overwrites it,
    ''' so the caller sets it before each call.
    ''' </summary>
    Public Property iOffice_vorlage_dateinr As SqlInt32
    Public Property iOffice_vorlagenr As SqlInt32
    Public Property bAktiv As SqlBoolean
    Public Property bFreigegeben As SqlBoolean
    Public Property daFragabe_am As SqlDateTime
    Public Property iFreigabe_durch As SqlInt32
    Public Property daUebernahme_produktion As SqlDateTime
    Public Property iMutierer As SqlInt32
    Public Property daMutiert_am As SqlDateTime
    Public Property sDateiname As SqlString

    ''' <summary>
    ''' Builds a statement on the shared provider's connection with all ten parameters attached,
    ''' whether or not the SQL names them, so cpMainConnectionProvider must be set first. Null
    ''' SqlTypes values reach the server as NULL.
    ''' </summary>
    Private Function Command(ByVal sql As String) As SqlCommand
        Dim cmd As New SqlCommand(sql, cpMainConnectionProvider.DBConnection)
        With cmd.Parameters
            .AddWithValue("@office_vorlage_dateinr", iOffice_vorlage_dateinr)
            .AddWithValue("@office_vorlagenr", iOffice_vorlagenr)
            .AddWithValue("@aktiv", bAktiv)
            .AddWithValue("@freigegeben", bFreigegeben)
            .AddWithValue("@fragabe_am", daFragabe_am)
            .AddWithValue("@freigabe_durch", iFreigabe_durch)
            .AddWithValue("@uebernahme_produktion", daUebernahme_produktion)
            .AddWithValue("@mutierer", iMutierer)
            .AddWithValue("@mutiert_am", daMutiert_am)
            .AddWithValue("@dateiname", sDateiname)
        End With
        Return cmd
    End Function

    ''' <summary>
    ''' Copies every non-key column into the properties only when a row is found. With no row, the
    ''' properties keep whatever the last call left, which matters because TemplateTransfer reuses
    ''' one instance for many rows. The adapter opens and closes a closed connection itself, so no
    ''' OpenConnection is needed here.
    ''' </summary>
    Public Function SelectOne() As DataTable
        Dim dt As DataTable = Fill(Command("SELECT * FROM office_vorlage_datei WHERE office_vorlage_dateinr = @office_vorlage_dateinr"))
        If dt.Rows.Count > 0 Then
            Dim r As DataRow = dt.Rows(0)
            iOffice_vorlagenr = r("office_vorlagenr")
            bAktiv = r("aktiv")
            bFreigegeben = r("freigegeben")
            daFragabe_am = r("fragabe_am")
            iFreigabe_durch = r("freigabe_durch")
            daUebernahme_produktion = r("uebernahme_produktion")
            iMutierer = r("mutierer")
            daMutiert_am = r("mutiert_am")
            sDateiname = r("dateiname")
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Needs the provider's connection already open. Returns True only when exactly one row was
    ''' inserted.
    ''' </summary>
    Public Function Insert() As Boolean
        Return Command("INSERT INTO office_vorlage_datei (office_vorlage_dateinr, office_vorlagenr, aktiv, freigegeben, fragabe_am, freigabe_durch, uebernahme_produktion, mutierer, mutiert_am, dateiname) " & _
            "VALUES (@office_vorlage_dateinr, @office_vorlagenr, @aktiv, @freigegeben, @fragabe_am, @freigabe_durch, @uebernahme_produktion, @mutierer, @mutiert_am, @dateiname)").ExecuteNonQuery() = 1
    End Function

    ''' <summary>
    ''' Writes every column from the properties, so call SelectOne or set them all first. A key with
    ''' no row affects zero rows and returns False without an error.
    ''' </summary>
    Public Function Update() As Boolean
        Return Command("UPDATE office_vorlage_datei SET office_vorlagenr = @office_vorlagenr, aktiv = @aktiv, freigegeben = @freigegeben, fragabe_am = @fragabe_am, freigabe_durch = @freigabe_durch, " & _
            "uebernahme_produktion = @uebernahme_produktion, mutierer = @mutierer, mutiert_am = @mutiert_am, dateiname = @dateiname WHERE office_vorlage_dateinr = @office_vorlage_dateinr").ExecuteNonQuery() = 1
    End Function
End Class
End Namespace
