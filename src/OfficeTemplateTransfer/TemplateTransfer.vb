' Moves released Office templates from the database behind the first connection string to the one
' behind the second, using a pipe-delimited text file, uebernahme.txt, in the template directory.
' Get_Vorlagen loads the template list and calls Export_Vorlagen, which writes each released
' template's file to disk and adds one line per template. Check_Import_Vorlagen and
' Import_Vorlagen later read that file back, skipping its header line. Every method that reads or
' writes the file uses file number 1 and closes it in Finally, so these calls must not overlap.
' Database writes happen only when My.Settings.Debug is exactly "False".
Imports System.IO
Imports OfficeTemplateTransfer.peltato
Imports OfficeTemplateTransfer.edokakernel
Imports System.Data.SqlClient
Namespace OfficeTemplateTransfer
Public Class TemplateTransfer
    ''' <summary>
    ''' The first string serves the export side and the second the import side; the shared conn
    ''' object is switched to one or the other at the start of each method.
    ''' </summary>
    Private conn_int, conn_prod As String
    Private Vorlagen As New DataTable
    Private db As TemplateDatabase

    ''' <summary>
    ''' Directory that holds uebernahme.txt and the template files written and read during the
    ''' transfer.
    ''' </summary>
    Private Vorlagenverzeichnis As String = My.Settings.Vorlagenverzeichnis


    Public Sub New(ByVal connint As String, ByVal connprod As String)

        conn_int = connint
        conn_prod = connprod

        db = New TemplateDatabase(conn_int, conn_prod)


    End Sub
    ''' <summary>
    ''' Fills Vorlagen from the database and exports it at once, so Export_Vorlagen never runs on an
    ''' empty table through this path.
    ''' </summary>
    Public Function Get_Vorlagen()
        Vorlagen = db.Get_Vorlagen()
        Export_Vorlagen()
    End Function

    ''' <summary>
    ''' Only rows whose file record has bFreigegeben set get a line, so the file can contain the
    ''' header alone.
    ''' </summary>
    Public Sub Export_Vorlagen()
        Journal.Insert_RunJOurnal("Export Vorlagen")
        conn.sConnectionString = conn_int

        Dim nr As Integer
        Dim Vorlagendatei As String
        Dim cls As New clsOffice_Vorlage_Datei

        cls.cpMainConnectionProvider = conn
        ' Output mode truncates any earlier uebernahme.txt, so each export replaces the previous
        ' transfer list.
        FileOpen(1, Vorlagenverzeichnis & "\uebernahme.txt", OpenMode.Output)
        Try
            PrintLine(1, "Vorlagenübernahme Produktion: " & Now)
            For Each r As DataRow In Vorlagen.Rows

                cls.iOffice_vorlage_dateinr = CInt(r("dateinr"))
                cls.SelectOne()

                If cls.bFreigegeben.Value Then

                    Vorlagendatei = Get_From_DB(r("dateinr"), Vorlagenverzeichnis & "\")
                    Dim nranwendung As String = get_anwendungnr(Vorlagendatei)

                    ' Strips the directory from the written path: for "C:\V\brief.docx",
                    ' LastIndexOf gives 4 and Right keeps 15-5=10 chars, "brief.docx".
                    nr = Vorlagendatei.LastIndexOf("\")
                    Vorlagendatei = Right(Vorlagendatei, Len(Vorlagendatei) - (nr + 1))

                    cls.daUebernahme_produktion = Now
                    conn.OpenConnection()
                    ' The production transfer timestamp is stored only outside debug mode; the
                    ' line is written either way.
                    If My.Settings.Debug = "False" Then cls.Update()
                    conn.CloseConnection(True)

                    ' Field order here fixes the indexes the import reads: 0 nr, 1 release date, 2
                    ' releaser, 3 editor, 4 edit date, 5 file name, 6 application number, 7
                    ' document version.
                    Vorlagendatei = cls.daFragabe_am.ToString & "|" & cls.iFreigabe_durch.ToString & "|" & cls.iMutierer.ToString & "|" & cls.daMutiert_am.ToString & "|" & Vorlagendatei & "|" & nranwendung & "|" & r("DokVersion").ToString
                    PrintLine(1, Trim(Str(r("nr")) & "|" & Vorlagendatei))
                End If
            Next

        Finally
            FileClose(1)
        End Try
        cls.Dispose()
    End Sub
    ''' <summary>
    ''' Maps the file extension, case-insensitively, to an application number: ".docx" and ".DOCX"
    ''' both give 4, and any unlisted or missing extension also falls back to 4.
    ''' </summary>
    Private Function get_anwendungnr(ByVal dokumentname As String) As Integer

        Dim ext As String = Path.GetExtension(dokumentname)
        Select Case UCase(ext)
            Case ".DOC"
                Return 1
            Case ".XLS"
                Return 2
            Case ".PDF"
                Return 3
            Case ".DOCX"
                Return 4
            Case ".DOCM"
                Return 5
            Case ".DOTX"
                Return 6
            Case ".DOTM"
                Return 7
            Case ".XLSX"
                Return 8
            Case ".XLSM"
                Return 9
            Case ".XLTX"
                Return 10
            Case ".XLTM"
                Return 11
            Case Else
                Return 4
        End Select

    End Function

    ''' <summary>
    ''' Reads row 0 of the matching record, takes column 2 as the file bytes and column 10 as the
    ''' file name, and writes them under pfad. On any exception, including no matching row, the
    ''' error is journaled and the function returns Nothing.
    ''' </summary>
    Public Function Get_From_DB(ByVal office_vorlagenr As Integer, ByVal pfad As String, Optional ByVal Office2010_Vorlage As Boolean = False) As String
        Dim cn As New SqlConnection
        Dim strSQL As String = "Select * From office_vorlage_datei where office_vorlage_Dateinr=" & Trim(Str(office_vorlagenr))

        ' The flag switches only the table name; the key column and the column positions used
        ' below stay the same.
        If Office2010_Vorlage Then
            strSQL = "Select * from Office2010_Vorlage_datei where office_vorlage_dateinr=" & Trim(Str(office_vorlagenr))
        End If
        Dim da As New SqlDataAdapter(strSQL, cn)
        Dim cb As New SqlCommandBuilder(da)
        Dim ds As New DataSet

        Try

            cn.ConnectionString = conn_int
            cn.Open()
            da.Fill(ds, "docs")

            Dim file As String
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            Dim b_array As Byte() = dr(2)
            Dim upperBound As Long

            upperBound = UBound(b_array)

            file = pfad + dr(10)

            Dim out As New FileStream(file, FileMode.OpenOrCreate, FileAccess.Write)

            ' UBound is the last index, so adding 1 writes the whole array: three bytes give
            ' UBound 2 and a count of 3.
            out.Write(b_array, 0, upperBound + 1)
            out.Close()
            out = Nothing
            cn.Close()

            Return file

        Catch ex As Exception
            Journal.Insert_RunJOurnal("Fehler Get_From_DB:" & ex.Message)
        End Try
        cb = Nothing
        ds = Nothing
        da = Nothing
        cn.Close()
        cn = Nothing

    End Function


    ''' <summary>
    ''' Returns True only when every template number in the file already has a record behind the
    ''' second connection string; otherwise it journals the missing numbers and returns False.
    ''' </summary>
    Public Function Check_Import_Vorlagen()

        Journal.Insert_RunJOurnal("Check Import Vorlagen")
        conn.sConnectionString = conn_prod
        Dim datensatz, vorlagen As String
        Dim obj As Object
        Dim tb As DataTable
        Dim cls As New clsOffice_vorlage
        cls.cpMainConnectionProvider = conn

        vorlagen = ""
        FileOpen(1, Vorlagenverzeichnis & "\uebernahme.txt", OpenMode.Input)
        Try
            ' Discards the header line that Export_Vorlagen writes first.
            datensatz = LineInput(1)

            Do While Not EOF(1)
                datensatz = LineInput(1)
                obj = Split(datensatz, "|")
                cls.iOffice_vorlagenr = CInt(obj(0))
                tb = cls.SelectOne()

                If tb.Rows.Count = 0 Then
                    If vorlagen <> "" Then vorlagen += ", "

                    ' Builds a comma-separated list, for example "12, 40" after two missing
                    ' numbers.
                    vorlagen += Trim(obj(0))
                End If

            Loop
            cls.Dispose()
        Finally
            FileClose(1)
        End Try

        If Len(vorlagen) > 0 Then
            Journal.Insert_RunJOurnal("Vorlagen nicht vorhandne: " & vorlagen)
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' For each line, the file record is inserted if it is absent or updated if present, then the
    ''' file bytes are stored and the application number is set. Returns how many files
    ''' Save_Vorlage_To_Db_Import reported as saved.
    ''' </summary>
    Public Function Import_Vorlagen() As Integer

        conn.sConnectionString = conn_prod
        Dim cls As New peltato.clsOffice_Vorlage_Datei
        Dim anwendungnr As Integer
        Dim vorlage_record As New DataTable

        cls.cpMainConnectionProvider = conn
        Dim datensatz As String
        Dim obj As Object
        Dim x As Integer = 0

        FileOpen(1, Vorlagenverzeichnis & "\uebernahme.txt", OpenMode.Input)
        Try
            datensatz = LineInput(1)
            Do While Not EOF(1)
                datensatz = LineInput(1)
                obj = Split(datensatz, "|")

                cls.iOffice_vorlage_dateinr = CInt(obj(0))
                vorlage_record = cls.SelectOne

                If My.Settings.Debug = "False" Then

                    If vorlage_record.Rows.Count = 0 Then

                        cls.iOffice_vorlage_dateinr = CInt(obj(0))

                        cls.bAktiv = True
                        cls.bFreigegeben = True

                        cls.daFragabe_am = CDate(obj(1))
                        cls.daMutiert_am = CDate(obj(4))
                        cls.daUebernahme_produktion = Now
                        cls.iFreigabe_durch = CInt(obj(2))
                        cls.iMutierer = 9998
                        cls.iOffice_vorlagenr = cls.iOffice_vorlage_dateinr
                        cls.sDateiname = CStr(obj(5))
                        Try
                            ' Lines without a seventh field throw here; -1 then stops
                            ' update_applikation from running for that line.
                            anwendungnr = obj(6)
                        Catch ex As Exception
                            anwendungnr = -1
                        End Try
                        conn.OpenConnection()
                        cls.Insert()

                        conn.CloseConnection(True)
                    Else

                        cls.bAktiv = True
                        cls.bFreigegeben = True
                        cls.daFragabe_am = CDate(obj(1))
                        cls.daMutiert_am = CDate(obj(4))
                        cls.daUebernahme_produktion = Now
                        cls.iFreigabe_durch = CInt(obj(2))
                        cls.iMutierer = 9998
                        cls.iOffice_vorlagenr = cls.iOffice_vorlage_dateinr
                        cls.sDateiname = CStr(obj(5))
                        Try
                            anwendungnr = obj(6)
                        Catch ex As Exception
                            anwendungnr = -1
                        End Try
                        conn.OpenConnection()
                        cls.Update()
                        'Version Hinzufügen

                        Try
                            ' A missing eighth field throws and is swallowed, so the version
                            ' update is simply left out.
                            If obj(7) <> "" Then
                                Dim db As New TemplateDatabase(conn_int, conn_prod)

                                db.update_version(cls.iOffice_vorlagenr.ToString, obj(7))
                            End If
                        Catch ex As Exception

                        End Try
                        conn.CloseConnection(True)
                    End If
                End If

                ' In debug mode this always returns True, so the count still includes every line.
                If Save_Vorlage_To_Db_Import(Vorlagenverzeichnis + "\" + obj(5), cls.iOffice_vorlage_dateinr.Value) Then x = x + 1


                If anwendungnr <> -1 Then update_applikation(obj(0), anwendungnr)
                Journal.Insert_Uebernahmejournal(obj(0) + " - " + obj(5))
            Loop
            vorlage_record.Dispose()
            cls.Dispose()
        Finally
            FileClose(1)
        End Try
        Journal.Insert_RunJOurnal("Anzahl importierte Vorlagen: " & Str(x))
        Return x

    End Function
    ''' <summary>
    ''' Sets anwendungnr on the office_vorlage row with the given number; it does nothing in debug
    ''' mode, and errors are journaled rather than thrown.
    ''' </summary>
    Public Sub update_applikation(ByVal officevorlagenr As Integer, ByVal anwendungnr As Integer)

        If My.Settings.Debug <> "False" Then Exit Sub

        Try
            Dim cn2 As New SqlConnection
            Dim cm2 As New SqlCommand("Update office_vorlage set anwendungnr=" & anwendungnr.ToString & " where office_vorlagenr=" & officevorlagenr.ToString, cn2)

            cn2.ConnectionString = conn_prod
            cn2.Open()
            cm2.ExecuteNonQuery()
            cn2.Close()
        Catch ex As Exception
            Journal.Insert_RunJOurnal("Fehler update_applikation: " & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Loads the file from disk and stores its bytes and name in column 2 and column 10 of the
    ''' matching office_vorlage_datei record, writing back through the command builder's generated
    ''' update. Returns False for an empty file, a missing record or any error.
    ''' </summary>
    Private Function Save_Vorlage_To_Db_Import(ByVal dokumentname As String, ByVal nr As Integer) As Boolean

        If My.Settings.Debug <> "False" Then
            Return True
        End If
        Try

            Dim file As String
            Dim cn As New SqlConnection
            Dim da As New SqlDataAdapter("select * from office_vorlage_datei where office_vorlagenr = " & Trim(Str(nr)), cn)

            Dim cb As New SqlCommandBuilder(da)
            Dim ds As New DataSet

            Dim img As New FileStream(dokumentname, FileMode.OpenOrCreate, FileAccess.Read)

            ' An empty file gives an upper bound of -1, that is an empty array, which the length
            ' check below rejects.
            Dim b_array(img.Length - 1) As Byte
            Dim info As New IO.FileInfo(dokumentname)

            file = info.Name
            Try

                img.Read(b_array, 0, img.Length)


                If img.Length = 0 Then
                    Journal.Insert_RunJOurnal("Fehler bei der Datei Nr: " & Trim(nr) & ", " & dokumentname)
                    img.Close()
                    Return False

                End If
                img.Close()
                cn.ConnectionString = conn_prod
                cn.Open()
                da.Fill(ds, "docs")

                Dim row As DataRow = ds.Tables(0).Rows(0)
                row(2) = b_array
                row(10) = file
                da.Update(ds, "docs")
                Return True
            Catch ex As Exception
                Journal.Insert_RunJOurnal("Fehler Save_Vorlage:" & ex.Message)
                Return False
            Finally
                cn.Close()
            End Try


        Catch ex As Exception
            Journal.Insert_RunJOurnal("Fehler Save_Vorlage:" & ex.Message)
        End Try
        Return False
    End Function


End Class
''' <summary>
''' Collects two in-memory text logs: run messages with a timestamp prefix, and transfer entries
''' without one. Entries are separated by CRLF, with no leading separator before the first entry.
''' </summary>
Public Class clsJournal
    Public RunJournal, UebernahmeJournal As String

    Sub New()
        RunJournal = ""
        UebernahmeJournal = ""
    End Sub

    Public Sub Insert_RunJOurnal(ByVal s As String)
        If RunJournal <> "" Then RunJournal += vbCrLf
        RunJournal += Now.ToString & " " & s


    End Sub
    Public Sub Insert_Uebernahmejournal(ByVal s As String)
        If UebernahmeJournal <> "" Then UebernahmeJournal += vbCrLf
        UebernahmeJournal += s
    End Sub

    ''' <summary>
    ''' Clears both logs to the same empty state the constructor sets up.
    ''' </summary>
    Public Sub Init()
        RunJournal = ""
        UebernahmeJournal = ""
    End Sub
End Class
End Namespace
