Imports System.Text.RegularExpressions

''' <summary>
''' Test data and checks through the SQL Server stand-in, and the service started as a user
''' starts it.
''' </summary>
Module Db
    ''' <summary>
    ''' Int and Prod are the integration and production connection strings, and Folder is the
    ''' template directory. Tomorrow and Due are computed once, so every test in a run shares them.
    ''' A schedule set to Due is already an hour overdue, and one set to Tomorrow is not due.
    ''' </summary>
    Public ReadOnly Int As String = My.MySettings.Default.ConnINT
    Public ReadOnly Prod As String = My.MySettings.Default.ConnProd
    Public ReadOnly Folder As String = My.MySettings.Default.Vorlagenverzeichnis
    Public ReadOnly Tomorrow As Date = Today.AddDays(1)
    Public ReadOnly Due As Date = Today.AddHours(-1)

    Function Query(ByVal conn As String, ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
        Dim dt As New DataTable
        Using da As New SqlDataAdapter(sql, conn)
            For i = 0 To values.Length - 1
                da.SelectCommand.Parameters.AddWithValue("@p" & i, values(i))
            Next
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Function Value(ByVal conn As String, ByVal sql As String, ByVal ParamArray values() As Object) As Object
        ' Takes the first column of the first row. A query that returns no rows throws here
        ' instead of returning Nothing.
        Return Query(conn, sql, values).Rows(0)(0)
    End Function

    ''' <summary>
    ''' Empties both databases and the folder, and sets both schedules.
    ''' </summary>
    Sub Reset(ByVal intervall As Integer, ByVal naechsterLauf As Date)
        For Each connection As String In {Int, Prod}
            ' The express fields are cleared so no express run is pending when a test starts.
            Query(connection, "DELETE FROM office_vorlage_datei; DELETE FROM office_vorlage; DELETE FROM uebernahme_journal; DELETE FROM mail_ausgang; " & _
                "UPDATE uebernahme_status SET intervall = @p0, naechster_lauf = @p1, express_user = '', express_lauf = false", intervall, naechsterLauf)
        Next
        ' CreateDirectory does nothing if the folder exists, and it keeps GetFiles from throwing
        ' on a fresh machine. Only files are removed.
        Directory.CreateDirectory(Folder)
        For Each f In Directory.GetFiles(Folder)
            File.Delete(f)
        Next
    End Sub

    ''' <summary>
    ''' A template in integration, with its file row, and in production without one.
    ''' </summary>
    Sub AddTemplate(ByVal nr As Integer, ByVal name As String, ByVal bytes As Byte(), Optional ByVal freigegeben As Boolean = True, Optional ByVal inProd As Boolean = True, Optional ByVal freigabeDurch As Object = 5)
        ' The integration version is "v" plus the number, so template 70 gets "v70", which
        ' RuleTests expects in the exchange file.
        Query(Int, "INSERT INTO office_vorlage (office_vorlagenr, dokversion) VALUES (@p0, @p1)", nr, "v" & nr)
        If inProd Then Query(Prod, "INSERT INTO office_vorlage (office_vorlagenr) VALUES (@p0)", nr)
        ' The values go in column order with no column list. @p0 fills two columns, so the file
        ' number equals the template number. The fixed dates let tests compare exact values.
        ' freigabeDurch is an Object so that DBNull.Value can be passed.
        Query(Int, "INSERT INTO office_vorlage_datei VALUES (@p0, @p0, @p1, true, @p2, @p3, @p4, NULL, 7, @p5, @p6)", _
            nr, bytes, freigegeben, New Date(2026, 12, 1, 10, 0, 0), freigabeDurch, New Date(2026, 12, 2, 11, 30, 0), name)
    End Sub

    ''' <summary>
    ''' Polls every 200 ms for up to 30 seconds and returns False on timeout instead of throwing, so
    ''' callers wrap it in Assert.True.
    ''' </summary>
    Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim deadline = Now.AddSeconds(30)
        Do Until condition()
            If Now > deadline Then Return False
            Threading.Thread.Sleep(200)
        Loop
        Return True
    End Function

    Function Journals() As DataTable
        ' Ordering by id makes Rows(0) the earliest entry.
        Return Query(Prod, "SELECT laufjournal, uebernahmejournal FROM uebernahme_journal ORDER BY id")
    End Function

    Function Mails() As DataTable
        Return Query(Prod, "SELECT typ, anzahl, inhalt FROM mail_ausgang ORDER BY id")
    End Function

    Function NextRun() As Date
        Return Value(Prod, "SELECT naechster_lauf FROM uebernahme_status")
    End Function

    ''' <summary>
    ''' Starts App.exe under Mono with the given check interval in its config; EndService ends it.
    ''' </summary>
    Function StartService(ByVal checkIntervall As Integer) As Process
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App.exe")
        ' Group 1 captures everything up to the <value> tag of Check_Timerintervall, and only the
        ' digits after it are replaced. For example, <value>60000 becomes <value>300. The config
        ' is overwritten in place on each start.
        File.WriteAllText(exe & ".config", Regex.Replace(File.ReadAllText(exe & ".config"), "(""Check_Timerintervall""[^>]*>\s*<value>)\d+", "${1}" & checkIntervall))
        ' Standard output is redirected so a test can read the service's start lines.
        Dim info As New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Directory.GetCurrentDirectory()}
        Return Process.Start(info)
    End Function

    Sub EndService(ByVal service As Process)
        ' The test waits for the process to exit so the next test's Reset does not race a running
        ' service.
        service.Kill()
        service.WaitForExit()
    End Sub
End Module
