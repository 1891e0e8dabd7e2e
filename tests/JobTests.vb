<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One test a job of shared/JOBS.md: the service started as App.exe, the one-shot run through
''' its Main.
''' </summary>
Public Class JobTests

    <Fact>
    Public Sub ServiceStart_PrintsStartLinesAndTheIntervalFromProduction()
        ' Both databases get 1234567, and then integration alone is changed. Expecting 1234567
        ' therefore shows that the interval is read from production.
        Reset(1234567, Tomorrow)
        Query(Int, "UPDATE uebernahme_status SET intervall = 7654321")
        Dim service = StartService(60000)
        Try
            Dim lines As New List(Of String)
            Do Until lines.Count = 6
                lines.Add(service.StandardOutput.ReadLine())
            Loop
            Assert.Equal("Start BELMELIN", lines(0))
            Assert.Equal("Connection Produktion :" & Prod, lines(2))
            Assert.Equal("Verzeichnis:" & Folder, lines(4))
            Assert.Equal("Intervall in MS:1234567", lines(5))
        Finally
            EndService(service)
        End Try
    End Sub

    <Fact>
    Public Sub ScheduledTick_TransfersTheReleasedTemplates()
        ' A 500 ms schedule that is already due makes the service run a transfer soon after
        ' starting.
        Reset(500, Due)
        AddTemplate(10, "brief.docx", {1, 2, 3, 255})
        AddTemplate(11, "tabelle.xlsm", {9, 8, 7})
        ' Production already holds a file row for template 11 named alt.xlsm. The checks below
        ' expect it to be replaced by tabelle.xlsm.
        Query(Prod, "INSERT INTO office_vorlage_datei (office_vorlage_dateinr, office_vorlagenr, dateiname) VALUES (11, 11, 'alt.xlsm')")
        Dim service = StartService(3600000)
        Try
            ' A run is expected to write two mails. Waiting for the folder to empty as well
            ' ensures the run has finished before the service is killed.
            Assert.True(WaitFor(Function() Mails().Rows.Count = 2))
            Assert.True(WaitFor(Function() Directory.GetFiles(Folder).Length = 0))
        Finally
            EndService(service)
        End Try
        ' ORDER BY 1 sorts by the first column, so rows 0 and 1 are templates 10 and 11.
        Dim files = Query(Prod, "SELECT * FROM office_vorlage_datei ORDER BY 1")
        Assert.Equal(New Byte() {1, 2, 3, 255}, files.Rows(0)("datei"))
        Assert.Equal(New Byte() {9, 8, 7}, files.Rows(1)("datei"))
        Assert.Equal("tabelle.xlsm", files.Rows(1)("dateiname"))
        ' The dates and the approver 5 are AddTemplate's values, so these checks show they carry
        ' over unchanged.
        Assert.Equal(New Date(2026, 12, 1, 10, 0, 0), files.Rows(0)("fragabe_am"))
        Assert.Equal(New Date(2026, 12, 2, 11, 30, 0), files.Rows(0)("mutiert_am"))
        Assert.Equal(5, files.Rows(0)("freigabe_durch"))
        Assert.Equal(9998, files.Rows(1)("mutierer"))
        Dim vorlagen = Query(Prod, "SELECT anwendungnr, dokversion FROM office_vorlage ORDER BY office_vorlagenr")
        ' The expected application number differs by file, with 4 for template 10 and 9 for
        ' template 11.
        Assert.Equal(4, vorlagen.Rows(0)("anwendungnr"))
        Assert.Equal(9, vorlagen.Rows(1)("anwendungnr"))
        Assert.Equal("v11", vorlagen.Rows(1)("dokversion"))
        ' Every integration file row must be stamped with its transfer to production.
        Assert.Equal(0, Value(Int, "SELECT count(*) FROM office_vorlage_datei WHERE uebernahme_produktion IS NULL"))
        ' The transfer journal lists "number - name" per template, joined by CRLF in number order.
        Assert.Equal("10 - brief.docx" & vbCrLf & "11 - tabelle.xlsm", Journals().Rows(0)("uebernahmejournal"))
        Assert.Equal(2, Mails().Rows(0)("anzahl"))
        Assert.Equal(Journals().Rows(0)("uebernahmejournal"), Mails().Rows(1)("inhalt"))
        Assert.True(NextRun() > Now)
    End Sub

    <Fact>
    Public Sub ScheduledTick_NoRunDue_JournalsAndMailsACountOfZero()
        ' With the next run tomorrow nothing is due, yet a journal and a type 1 mail with count 0
        ' are still expected, and the schedule stays as it was.
        Reset(500, Tomorrow)
        Dim service = StartService(3600000)
        Try
            Assert.True(WaitFor(Function() Mails().Rows.Count > 0))
        Finally
            EndService(service)
        End Try
        Assert.Contains("Keine Übernahme", Journals().Rows(0)("laufjournal"))
        Assert.Equal(1, Mails().Rows(0)("typ"))
        Assert.Equal(0, Mails().Rows(0)("anzahl"))
        Assert.Equal(Tomorrow, NextRun())
    End Sub

    <Fact>
    Public Sub TemplateMissingInProduction_StopsTheImport()
        Reset(3600000, Due)
        ' Template 20 exists only in integration. Main runs once inside the test process, and the
        ' missing number must stop the import before any file row is written.
        AddTemplate(20, "fehlt.docx", {1}, inProd:=False)
        BELMELIN.Module1.Main()
        Assert.Contains("Vorlagen nicht vorhandne: 20", Journals().Rows(0)("laufjournal"))
        Assert.Equal(0, Value(Prod, "SELECT count(*) FROM office_vorlage_datei"))
        Assert.Equal(1, Mails().Rows.Count)
        Assert.Equal(0, Mails().Rows(0)("anzahl"))
    End Sub

    <Fact>
    Public Sub ExpressRequest_RunsATransferAndLeavesTheSchedule()
        Reset(3600000, Tomorrow)
        AddTemplate(30, "express.dotx", {5, 6})
        ' While the column is renamed, the service's reads of express_user fail. Renaming it back
        ' and setting a user must still trigger an express transfer afterwards.
        Query(Prod, "ALTER TABLE uebernahme_status RENAME express_user TO express_benutzer")
        Dim service = StartService(300)
        Try
            Threading.Thread.Sleep(1000)
            Query(Prod, "ALTER TABLE uebernahme_status RENAME express_benutzer TO express_user; UPDATE uebernahme_status SET express_user = 'tester'")
            Assert.True(WaitFor(Function() Mails().Rows.Count = 2))
        Finally
            EndService(service)
        End Try
        Assert.Contains("Express ausgelöst durch: tester", Journals().Rows(0)("laufjournal"))
        Assert.Equal(New Byte() {5, 6}, Value(Prod, "SELECT datei FROM office_vorlage_datei WHERE office_vorlagenr = 30"))
        ' An express transfer must not move the scheduled next run.
        Assert.Equal(Tomorrow, NextRun())
    End Sub

    <Fact>
    Public Sub ExpressRequest_DuringAScheduledRun_WaitsForItsEnd()
        Reset(300, Due)
        AddTemplate(31, "lang.docx", {3})
        Query(Prod, "UPDATE uebernahme_status SET express_user = 'tester'")
        ' Pooling is turned off so that this connection alone holds the table lock and COMMIT
        ' releases it. The service's scheduled run blocks on the locked table meanwhile.
        Using lock As New SqlConnection(Prod & ";Pooling=false")
            lock.Open()
            Call New SqlCommand("BEGIN; LOCK TABLE office_vorlage_datei", lock).ExecuteNonQuery()
            Dim service = StartService(700)
            Try
                Threading.Thread.Sleep(1500)
                Call New SqlCommand("COMMIT", lock).ExecuteNonQuery()
                ' The express request set before the start must run only after the blocked run
                ' ends, and no journal entry may report an error.
                Assert.True(WaitFor(Function() Value(Prod, "SELECT count(*) FROM uebernahme_journal WHERE laufjournal LIKE '%tester%'") > 0))
            Finally
                EndService(service)
            End Try
        End Using
        Assert.Equal(0, Value(Prod, "SELECT count(*) FROM uebernahme_journal WHERE laufjournal LIKE '%Fehler%'"))
    End Sub

    <Fact>
    Public Sub IntervalChange_IsAppliedAtTheNextIntervalCheck()
        Reset(3600000, Tomorrow)
        Dim service = StartService(300)
        Try
            ' The schedule interval is an hour and nothing is due, so no journal appears yet.
            ' Lowering the interval to 400 must take effect at the next 300 ms check.
            Threading.Thread.Sleep(1500)
            Assert.Equal(0, Journals().Rows.Count)
            Query(Prod, "UPDATE uebernahme_status SET intervall = 400")
            Assert.True(WaitFor(Function() Journals().Rows.Count > 0))
        Finally
            EndService(service)
        End Try
    End Sub

    <Fact>
    Public Sub DebugMode_ListsAndCountsButWritesNoTemplate()
        Reset(3600000, Due)
        AddTemplate(40, "debug.docx", {4})
        ' The setting is changed in this process and restored in Finally, so later tests do not
        ' run in debug mode.
        My.MySettings.Default("Debug") = "True"
        Try
            BELMELIN.Module1.Main()
        Finally
            My.MySettings.Default("Debug") = "False"
        End Try
        ' In debug mode the template is counted and listed, but no file row is written, no
        ' application number is set and the integration row is not stamped. The expected text has
        ' two spaces before the count.
        Assert.Contains("Anzahl importierte Vorlagen:  1", Journals().Rows(0)("laufjournal"))
        Assert.Equal("40 - debug.docx", Journals().Rows(0)("uebernahmejournal"))
        Assert.Equal(0, Value(Prod, "SELECT count(*) FROM office_vorlage_datei"))
        Assert.Equal(DBNull.Value, Value(Prod, "SELECT anwendungnr FROM office_vorlage"))
        Assert.Equal(DBNull.Value, Value(Int, "SELECT uebernahme_produktion FROM office_vorlage_datei"))
    End Sub

    <Fact>
    Public Sub OneShotRun_TransfersOnceAndEmptiesTheFolder()
        Reset(3600000, Due)
        ' 200000 bytes from a fixed seed give a large, repeatable file. The name contains a comma
        ' and a space.
        Dim bytes = New Byte(199999) {}
        Call New Random(1).NextBytes(bytes)
        AddTemplate(50, "einmal, neu.xltx", bytes)
        BELMELIN.Module1.Main()
        Assert.Equal(bytes, Value(Prod, "SELECT datei FROM office_vorlage_datei WHERE office_vorlagenr = 50"))
        Assert.Contains("Anzahl importierte Vorlagen:  1", Journals().Rows(0)("laufjournal"))
        Assert.Equal("einmal, neu.xltx", Value(Prod, "SELECT dateiname FROM office_vorlage_datei"))
        Assert.Equal(10, Value(Prod, "SELECT anwendungnr FROM office_vorlage"))
        Assert.True(NextRun() > Now)
        ' A one-shot run must leave the template folder empty.
        Assert.Empty(Directory.GetFiles(Folder))
    End Sub

    <Fact>
    Public Sub ErrorInARun_IsJournalledAndTheServiceGoesOn()
        Reset(500, Due)
        ' A missing approver makes the first run fail. The service must journal the error, move
        ' the schedule on and keep ticking, which gives the second journal entry.
        AddTemplate(60, "fehler.docx", {6}, freigabeDurch:=DBNull.Value)
        Dim service = StartService(3600000)
        Try
            Assert.True(WaitFor(Function() Journals().Rows.Count >= 2))
            ' Restoring the approver, unstamping the row and making the run due again must produce
            ' a successful run with a type 2 mail.
            Query(Int, "UPDATE office_vorlage_datei SET freigabe_durch = 5, uebernahme_produktion = NULL")
            Query(Prod, "UPDATE uebernahme_status SET naechster_lauf = @p0", Due)
            Assert.True(WaitFor(Function() Mails().Select("typ = 2").Length = 1))
        Finally
            EndService(service)
        End Try
        Assert.Contains("Fehler aufgetreten: ", Journals().Rows(0)("laufjournal"))
        Assert.Contains("Keine Übernahme", Journals().Rows(1)("laufjournal"))
        Assert.True(NextRun() > Now)
    End Sub
End Class
