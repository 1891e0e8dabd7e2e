' Runs one template transfer pass. It starts the global journal and asks the module-level database
' object whether a run is due; if so, it fetches templates and imports them when the import check
' passes. It then logs the end, saves the journal and sends mail with the imported count. The
' template directory is emptied afterwards, whether or not an error was caught.
Imports System.IO

Namespace BELMELIN
Module Module1
    Dim db As New OfficeTemplateTransfer.TemplateDatabase(My.Settings.ConnINT, My.Settings.ConnPROD)

    Sub Main()
        Call Verarbeiten()
    End Sub

    Private Sub Verarbeiten(Optional ByVal ExpressUser As String = "")
        Dim count As Integer = 0
        Try
            Call Globals.Journal.Init()
            Globals.Journal.Insert_RunJOurnal("Start Vorlagenübernahme")
            ' A non-empty ExpressUser marks an express run; Main passes none, so the default empty
            ' string applies.
            If ExpressUser <> "" Then
                Globals.Journal.Insert_RunJOurnal("Express ausgelöst durch: " & ExpressUser)
            End If
            If db.Check_Run = True Then
                Dim dms As New OfficeTemplateTransfer.TemplateTransfer(My.Settings.ConnINT, My.Settings.ConnPROD)
                dms.Get_Vorlagen()
                If dms.Check_Import_Vorlagen Then
                    count = dms.Import_Vorlagen()
                End If
            Else
                Globals.Journal.Insert_RunJOurnal("Keine Übernahme")
            End If
            ' Only non-express runs advance the schedule here, but the error path below always
            ' advances it.
            If ExpressUser = "" Then
                db.Set_Next_RunDate()
            End If
            Globals.Journal.Insert_RunJOurnal("Ende Vorlagenübernahme")
            db.Save_Journal()
            ' Mail 1 goes out on every completed pass, even when count is 0; mail 2 carries the
            ' journal text and is sent only after imports.
            db.SendMail(1, count, "")
            If count > 0 Then
                db.SendMail(2, count, Globals.Journal.UebernahmeJournal)
            End If

        Catch ex As Exception
            Globals.Journal.Insert_RunJOurnal("Fehler aufgetreten: " & ex.Message)
            db.Save_Journal()
            db.Set_Next_RunDate()
        Finally

        End Try
        ' Runs after both the normal and the error path; an exception thrown inside cleanup is not
        ' caught.
        cleanup()
    End Sub

    Public Sub cleanup()
        Dim d As String = My.Settings.Vorlagenverzeichnis
        ' Only files directly in the folder are deleted; subfolders are left alone.
        Dim fileEntries As String() = Directory.GetFiles(d, "*.*", SearchOption.TopDirectoryOnly)
        For Each f In fileEntries
            File.Delete(f)
        Next

    End Sub

End Module
End Namespace
