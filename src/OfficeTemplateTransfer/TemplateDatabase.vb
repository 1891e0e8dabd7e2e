' Wraps calls to SQL Server stored procedures on two databases. The second connection string
' reaches the transfer procedure, which every method except one calls, choosing the operation with
' a different @Fnkt code. Get_Vorlagen alone reads templates through the first connection. Each
' transfer call builds a new SqlCommand with the same positional parameters (@Fnkt, @param1 to
' @param4, output @result), opens the shared connection, executes and closes it in Finally.
' Because one connection object is reused, calls on one instance must not overlap, since opening
' an already open connection throws. Failures are shown in a message box, rethrown, or logged
' through Journal and returned as False, depending on the method.
Imports System.Data
Imports System.Data.SqlClient
Imports System
Imports Microsoft.VisualBasic

Namespace OfficeTemplateTransfer
Public Class TemplateDatabase

    Private conn_int As String
    Private conn_prod As String
    ''' <summary>
    ''' Connection_Int serves only Get_Vorlagen; Connection_Prod serves every other method and is
    ''' opened and closed inside each call, so it is closed between calls.
    ''' </summary>
    Private Connection_Int As SqlConnection
    Private Connection_Prod As SqlConnection

    ''' <summary>
    ''' The connections are created but not opened here; a malformed connection string already
    ''' throws in the SqlConnection constructor.
    ''' </summary>
    Public Sub New(ByVal conn_int As String, ByVal conn_prod As String)
        Me.conn_int = conn_int
        Me.conn_prod = conn_prod
        Connection_Int = New SqlConnection(conn_int)
        Connection_Prod = New SqlConnection(conn_prod)
    End Sub

    ''' <summary>
    ''' No return type is declared, so the result is an Object: the filled DataTable on success,
    ''' Nothing after the message box on failure, because execution falls off the end of the
    ''' function.
    ''' </summary>
    Public Function update_version(officevorlagenr As String, version As String)

        Dim Command As SqlCommand = New SqlCommand()
        Dim dataTable As New DataTable
        Dim dataAdapter As New SqlDataAdapter(Command)


        Try


            ' This name differs in letter case from the other methods' procedure name; both
            ' resolve to the same object only under a case-insensitive database collation.
            Command.CommandText = "dbo.sp_vorlagenuebernahme"
            Command.CommandType = CommandType.StoredProcedure
            Command.Connection = Connection_Prod

            ' The last constructor argument is the value; here @Fnkt is 21. The size 4, nullable
            ' flag, precision 10 and scale 0 match the layout used by every call in this class.
            Command.Parameters.Add(New SqlParameter("@Fnkt", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 21))
            Command.Parameters.Add(New SqlParameter("@param1", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, officevorlagenr))
            Command.Parameters.Add(New SqlParameter("@param2", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, version))
            ' Unused slots are still sent as empty strings, keeping the procedure's full parameter
            ' list supplied.
            Command.Parameters.Add(New SqlParameter("@param3", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            Command.Parameters.Add(New SqlParameter("@param4", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            Command.Parameters.Add(New SqlParameter("@result", SqlDbType.VarChar, 255, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, ""))
            ' Opened explicitly, so Fill leaves it open and the next line closes it; the second
            ' Close in Finally does nothing on an already closed connection.
            Connection_Prod.Open()
            ' Only the first result set's rows and columns land in dataTable; if the procedure
            ' returns no result set, the table stays empty with no columns.
            dataAdapter.Fill(dataTable)
            Connection_Prod.Close()
            Return dataTable


        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            Command.Dispose()
            dataAdapter.Dispose()
            Connection_Prod.Close()
        End Try

    End Function


    ''' <summary>
    ''' Uses a different procedure on the other database, so code 2 here is unrelated to code 2 in
    ''' Check_Run.
    ''' </summary>
    Public Function Get_Vorlagen() As DataTable
        Dim Command As SqlCommand = New SqlCommand()
        Dim dataTable As New DataTable
        Dim dataAdapter As New SqlDataAdapter(Command)


        Try

            Command.CommandText = "dbo.SP_Office_Vorlage_Datei"
            Command.CommandType = CommandType.StoredProcedure
            Command.Connection = Connection_Int

            Command.Parameters.Add(New SqlParameter("@Fnkt", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 2))
            ' The connection is not opened here. Fill opens a closed connection itself and closes
            ' it again afterwards. An exception is passed on to the caller.
            dataAdapter.Fill(dataTable)

            Return dataTable
        Catch ex As Exception
            Throw
        Finally
            Command.Dispose()
            dataAdapter.Dispose()
        End Try

    End Function

    Public Function Get_TimerIntervall() As String
        Dim Command As SqlCommand = New SqlCommand()


        Try

            Command.CommandText = "dbo.SP_Vorlagenuebernahme"
            Command.CommandType = CommandType.StoredProcedure
            Command.Connection = Connection_Prod

            Command.Parameters.Add(New SqlParameter("@Fnkt", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 1))
            Command.Parameters.Add(New SqlParameter("@param1", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            Command.Parameters.Add(New SqlParameter("@param2", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            Command.Parameters.Add(New SqlParameter("@param3", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            Command.Parameters.Add(New SqlParameter("@param4", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            Command.Parameters.Add(New SqlParameter("@result", SqlDbType.VarChar, 255, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, ""))

            Connection_Prod.Open()
            Command.ExecuteNonQuery()
            ' Output parameter values are only filled in after execution has finished, so they are
            ' read after ExecuteNonQuery.
            Return Command.Parameters("@result").Value

        Catch ex As Exception
            Throw
        Finally
            Command.Dispose()
            Connection_Prod.Close()

        End Try

    End Function

    ''' <summary>
    ''' Function code 20. The answer is delivered through the ByRef Expressuser argument; the
    ''' function value itself is always Nothing because no Return is reached.
    ''' </summary>
    Public Function Check_Express(ByRef Express As String, ByRef Expressuser As String)
        Dim Command As SqlCommand = New SqlCommand()


        Try

            Command.CommandText = "dbo.SP_Vorlagenuebernahme"
            Command.CommandType = CommandType.StoredProcedure
            Command.Connection = Connection_Prod

            Command.Parameters.Add(New SqlParameter("@Fnkt", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 20))
            Command.Parameters.Add(New SqlParameter("@param1", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            Command.Parameters.Add(New SqlParameter("@param2", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            Command.Parameters.Add(New SqlParameter("@param3", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            Command.Parameters.Add(New SqlParameter("@param4", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            Command.Parameters.Add(New SqlParameter("@result", SqlDbType.VarChar, 255, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, ""))

            Connection_Prod.Open()
            Command.ExecuteNonQuery()
            Expressuser = Command.Parameters("@result").Value

        Catch ex As Exception
            Throw
        Finally
            Command.Dispose()
            Connection_Prod.Close()

        End Try

    End Function
    Public Function Check_Run() As Boolean
        Dim Command As SqlCommand = New SqlCommand()


        Try

            Command.CommandText = "dbo.SP_Vorlagenuebernahme"
            Command.CommandType = CommandType.StoredProcedure
            Command.Connection = Connection_Prod

            Command.Parameters.Add(New SqlParameter("@Fnkt", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 2))
            Command.Parameters.Add(New SqlParameter("@param1", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            Command.Parameters.Add(New SqlParameter("@param2", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            Command.Parameters.Add(New SqlParameter("@param3", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            Command.Parameters.Add(New SqlParameter("@param4", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            Command.Parameters.Add(New SqlParameter("@result", SqlDbType.VarChar, 255, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, ""))

            Connection_Prod.Open()
            Command.ExecuteNonQuery()
            Return Command.Parameters("@result").Value

        Catch ex As Exception
            ' A failure is logged and then reads as False, so callers cannot distinguish a
            ' database error from a negative answer.
            Journal.Insert_RunJOurnal("Fehler Check_Run: " + ex.Message)

            Return False
        Finally
            Command.Dispose()
            Connection_Prod.Close()

        End Try

    End Function

    ''' <summary>
    ''' Function code 4. It sends the two Journal texts to the database and returns True only if the
    ''' procedure call completed without an exception.
    ''' </summary>
    Public Function Save_Journal() As Boolean
        Dim Command As SqlCommand = New SqlCommand()


        Try

            Command.CommandText = "dbo.SP_Vorlagenuebernahme"
            Command.CommandType = CommandType.StoredProcedure
            Command.Connection = Connection_Prod

            Command.Parameters.Add(New SqlParameter("@Fnkt", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 4))
            ' With Size 8000, a journal text longer than 8000 characters is cut to that length
            ' before it is sent.
            Command.Parameters.Add(New SqlParameter("@param1", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, Journal.RunJournal))
            Command.Parameters.Add(New SqlParameter("@param2", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, Journal.UebernahmeJournal))
            Command.Parameters.Add(New SqlParameter("@param3", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            Command.Parameters.Add(New SqlParameter("@param4", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            Command.Parameters.Add(New SqlParameter("@result", SqlDbType.VarChar, 255, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, ""))

            Connection_Prod.Open()
            Command.ExecuteNonQuery()
            Return True

        Catch ex As Exception
            Journal.Insert_RunJOurnal("Fehler Check_Run: " + ex.Message)

            Return False
        Finally
            Command.Dispose()
            Connection_Prod.Close()

        End Try

    End Function
    ''' <summary>
    ''' Function code 3 with no input values; like Save_Journal, it signals success by True and logs
    ''' any error, returning False.
    ''' </summary>
    Public Function Set_Next_RunDate() As Boolean
        Dim Command As SqlCommand = New SqlCommand()


        Try

            Command.CommandText = "dbo.SP_Vorlagenuebernahme"
            Command.CommandType = CommandType.StoredProcedure
            Command.Connection = Connection_Prod

            Command.Parameters.Add(New SqlParameter("@Fnkt", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 3))
            Command.Parameters.Add(New SqlParameter("@param1", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            Command.Parameters.Add(New SqlParameter("@param2", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            Command.Parameters.Add(New SqlParameter("@param3", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            Command.Parameters.Add(New SqlParameter("@param4", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            Command.Parameters.Add(New SqlParameter("@result", SqlDbType.VarChar, 255, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, ""))

            Connection_Prod.Open()
            Command.ExecuteNonQuery()
            Return True

        Catch ex As Exception
            Journal.Insert_RunJOurnal("Fehler Check_Run: " + ex.Message)

            Return False
        Finally
            Command.Dispose()
            Connection_Prod.Close()

        End Try

    End Function

    ''' <summary>
    ''' Typ selects the function code by offset: Typ 0 sends 5, Typ 1 sends 6. Values of Typ outside
    ''' the intended range reach other operations, for example Typ -1 sends 4, the code Save_Journal
    ''' uses.
    ''' </summary>
    Public Function SendMail(Typ As Integer, counter As Integer, inhalt As String) As String
        Dim Command As SqlCommand = New SqlCommand()


        Try

            Command.CommandText = "dbo.SP_Vorlagenuebernahme"
            Command.CommandType = CommandType.StoredProcedure
            Command.Connection = Connection_Prod

            Command.Parameters.Add(New SqlParameter("@Fnkt", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 5 + Typ))
            ' The Integer counter goes into a VarChar parameter as its text, so 3 is sent as "3";
            ' inhalt is cut to 8000 characters like the journal texts.
            Command.Parameters.Add(New SqlParameter("@param1", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, counter))
            Command.Parameters.Add(New SqlParameter("@param2", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, inhalt))
            Command.Parameters.Add(New SqlParameter("@param3", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            Command.Parameters.Add(New SqlParameter("@param4", SqlDbType.VarChar, 8000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            Command.Parameters.Add(New SqlParameter("@result", SqlDbType.VarChar, 255, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, ""))

            Connection_Prod.Open()
            Command.ExecuteNonQuery()
            ' An exception is passed on to the caller. The connection is closed in Finally in both
            ' cases.
            Return Command.Parameters("@result").Value

        Catch ex As Exception
            Throw
        Finally
            Command.Dispose()
            Connection_Prod.Close()

        End Try

    End Function


End Class
End Namespace
