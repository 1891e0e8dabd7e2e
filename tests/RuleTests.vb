''' <summary>
''' The rules the jobs rest on: the exchange file the export writes, the import's error path, the
''' journal, and the run check's error path.
''' </summary>
Public Class RuleTests

    <Fact>
    Public Sub Export_WritesOneLinePerReleasedTemplateWithItsApplicationNumber()
        Reset(3600000, Due)
        AddTemplate(70, "a.doc", {7})
        AddTemplate(71, "b.unbekannt", {7})
        AddTemplate(72, "c.xlsx", {7}, freigegeben:=False)
        ' Get_Vorlagen alone writes uebernahme.txt and each file into Folder.
        Call New TemplateTransfer(Int, Prod).Get_Vorlagen()
        Dim lines = File.ReadAllLines(Path.Combine(Folder, "uebernahme.txt"))
        ' ToString uses the current culture, as the exchange file is expected to.
        Dim freigabe = New Date(2026, 12, 1, 10, 0, 0).ToString, mutiert = New Date(2026, 12, 2, 11, 30, 0).ToString
        ' The unreleased template 72 is left out, which leaves a header and two lines.
        Assert.Equal(3, lines.Length)
        Assert.StartsWith("Vorlagen", lines(0))
        ' The field order is number|released|approver|7|changed|name|application number|version.
        Assert.Equal("70|" & freigabe & "|5|7|" & mutiert & "|a.doc|1|v70", lines(1))
        Assert.Equal("71|" & freigabe & "|5|7|" & mutiert & "|b.unbekannt|4|v71", lines(2))
        Assert.Equal(New Byte() {7}, File.ReadAllBytes(Path.Combine(Folder, "a.doc")))
        ' After the export alone, exactly one of the three integration rows is still unstamped.
        Assert.Equal(1, Value(Int, "SELECT count(*) FROM office_vorlage_datei WHERE uebernahme_produktion IS NULL"))
    End Sub

    <Fact>
    Public Sub GetVorlagen_DatabaseError_ReachesTheCaller()
        ' Renaming the database in the connection string makes the call fail, and the SqlException
        ' must reach the caller.
        Assert.Throws(Of SqlException)(Sub() Call New TemplateTransfer(Int.Replace("vorlagen_int", "fehlt"), Prod).Get_Vorlagen())
    End Sub

    <Fact>
    Public Sub Import_EmptyFile_IsJournalledAndNotCounted()
        Reset(3600000, Due)
        ' An empty file, with production already holding row 80 as alt.docx.
        AddTemplate(80, "leer.docx", {})
        Query(Prod, "INSERT INTO office_vorlage_datei (office_vorlage_dateinr, office_vorlagenr, dateiname) VALUES (80, 80, 'alt.docx')")
        Journal.Init()
        Dim transfer As New TemplateTransfer(Int, Prod)
        transfer.Get_Vorlagen()
        ' The check passes, but the empty file is journalled as an error and not counted. The name
        ' is still expected to change to leer.docx.
        Assert.True(transfer.Check_Import_Vorlagen())
        Assert.Equal(0, transfer.Import_Vorlagen())
        Assert.Contains("Fehler bei der Datei Nr: 80", Journal.RunJournal)
        Assert.Equal("leer.docx", Value(Prod, "SELECT dateiname FROM office_vorlage_datei"))
    End Sub

    <Fact>
    Public Sub Journal_TimestampsRunEntriesAndStartsEmptyAfterInit()
        ' A fresh clsJournal, so earlier runs do not affect these entries.
        Dim j As New clsJournal
        j.Insert_RunJOurnal("a")
        j.Insert_RunJOurnal("b")
        j.Insert_Uebernahmejournal("x")
        j.Insert_Uebernahmejournal("y")
        Dim runLines = j.RunJournal.Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal(2, runLines.Length)
        ' Stripping the two characters " b" must leave a parseable timestamp.
        Assert.True(IsDate(runLines(1).Substring(0, runLines(1).Length - 2)))
        Assert.EndsWith(" b", runLines(1))
        Assert.Equal("x" & vbCrLf & "y", j.UebernahmeJournal)
        j.Init()
        Assert.Equal("", j.RunJournal & j.UebernahmeJournal)
    End Sub

    <Fact>
    Public Sub CheckRun_DatabaseError_IsJournalledAndAnswersFalse()
        ' Clears the shared journal so the assertion sees only this call's entries.
        Journal.Init()
        Assert.False(New TemplateDatabase(Int, Prod.Replace("vorlagen_prod", "fehlt")).Check_Run())
        Assert.Contains("Fehler Check_Run: ", Journal.RunJournal)
    End Sub

    <Fact>
    Public Sub SaveJournalAndNextRunDate_AnswerTrueWhenDone()
        Reset(3600000, Due)
        Dim db As New TemplateDatabase(Int, Prod)
        ' Both methods answer True once they have saved or updated production.
        Assert.True(db.Save_Journal())
        Assert.True(db.Set_Next_RunDate())
    End Sub
End Class
