' Runs as a Windows service that moves office templates from the integration database to
' production, journals each run, mails the result and then empties the template folder. CheckTimer
' starts the scheduled run. CheckTimerIntervall polls the database for a changed run interval and
' for express requests, and it can start a run at once. Verarbeiten is the one routine that
' performs the work for both paths. The shared flag timerstopped tells the polling path whether a
' run currently owns CheckTimer.
Imports System.ServiceProcess
Imports System.Diagnostics

Namespace OfficeTemplateTransfer
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class BELMELIN
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Fires the scheduled run. Its interval in milliseconds comes from the database and is updated
    ''' by the polling timer.
    ''' </summary>
    Private WithEvents CheckTimer As New System.Timers.Timer
    ''' <summary>
    ''' Polling timer. Its interval comes from the Check_Timerintervall setting, and each tick
    ''' rereads the run interval and checks for express requests.
    ''' </summary>
    Private WithEvents CheckTimerIntervall As New System.Timers.Timer
    Dim db As New TemplateDatabase(My.Settings.ConnINT, My.Settings.ConnProd)
    ''' <summary>
    ''' True while Verarbeiten runs, so the polling path neither stops nor restarts CheckTimer
    ''' during a run.
    ''' </summary>
    Dim timerstopped As Boolean = False
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)

        ' Add code here to start your service. This method should set things
        ' in motion so your service can do its work.

        PrintOut("Start BELMELIN")
        PrintOut("Connection Integration:" & My.Settings.ConnINT)
        PrintOut("Connection Produktion :" & My.Settings.ConnProd)
        PrintOut("Connection Journale   :" & My.Settings.ConnJournale)
        PrintOut("Verzeichnis:" & My.Settings.Vorlagenverzeichnis)


        ' The database interval is read once at startup. Later changes are picked up by
        ' CheckTimerIntervall_Elapsed.
        CheckTimer.Interval = CDbl(db.Get_TimerIntervall)
        PrintOut("Intervall in MS:" & CheckTimer.Interval.ToString)

        CheckTimer.Start()

        CheckTimerIntervall.Interval = CDbl(My.Settings.Check_Timerintervall)
        CheckTimerIntervall.Start()
    End Sub

    Protected Overrides Sub OnStop()

        ' Add code here to perform any tear-down necessary to stop your service.

    End Sub

    Private Sub CheckTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles CheckTimer.Elapsed

        ' Disabled so the timer cannot fire again during the run. Verarbeiten restarts it when it
        ' finishes.
        CheckTimer.Enabled = False

        ' An empty user marks a scheduled run, which means the next run date is advanced.
        Verarbeiten("")

    End Sub

    ''' <summary>
    ''' Synchronized locks on the service instance. Scheduled runs, express runs and the interval
    ''' handler therefore never execute at the same time.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.Synchronized)> _
    Private Sub Verarbeiten(Optional ByVal ExpressUser As String = "")
        timerstopped = True
        Dim sa_anz As Integer = 0

        Try
            Journal.Init()
            Journal.Insert_RunJOurnal("Start Vorlagenübernahme")
            If ExpressUser <> "" Then
                Journal.Insert_RunJOurnal("Express ausgelöst durch: " & ExpressUser)
            End If


            ' Check_Run decides whether a transfer is due. Otherwise only "Keine Übernahme" is
            ' journaled.
            If db.Check_Run() Then

                Dim dms As New TemplateTransfer(My.Settings.ConnINT, My.Settings.ConnProd)
                dms.Get_Vorlagen()

                ' sa_anz stays 0 unless an import actually happens.
                If CBool(dms.Check_Import_Vorlagen) Then
                    sa_anz = dms.Import_Vorlagen
                End If

            Else
                Journal.Insert_RunJOurnal("Keine Übernahme")
            End If


            ' Express runs leave the schedule untouched.
            If ExpressUser = "" Then
                db.Set_Next_RunDate()
            End If

            Journal.Insert_RunJOurnal("Ende Vorlagenübernahme")

            db.Save_Journal()
            ' Mail type 1 goes out after every run that completes without error. Mail type 2,
            ' which carries the transfer journal, follows only if something was imported, for
            ' example when sa_anz is 3.
            db.SendMail(1, sa_anz, "")

            If sa_anz > 0 Then
                db.SendMail(2, sa_anz, Journal.UebernahmeJournal)
            End If

        Catch ex As Exception
            ' On any error the journal is still saved and the next run date is set, even for
            ' express runs.
            Journal.Insert_RunJOurnal("Fehler aufgetreten: " & ex.Message)
            db.Save_Journal()
            db.Set_Next_RunDate()
        Finally

        End Try

        ' Reached after both success and failure, so the scheduled timer keeps running.
        CheckTimer.Start()

        cleanup()


        timerstopped = False
    End Sub

    ''' <summary>
    ''' Deletes every file directly inside Vorlagenverzeichnis and leaves subfolders untouched.
    ''' Errors are not caught here.
    ''' </summary>
    Public Sub cleanup()

        Dim path As String

        path = My.Settings.Vorlagenverzeichnis
        For Each foundFile As String In IO.Directory.GetFiles(path, "*.*", IO.SearchOption.TopDirectoryOnly)

            IO.File.Delete(foundFile)
        Next

    End Sub

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.Synchronized)> _
    Private Sub CheckTimerIntervall_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles CheckTimerIntervall.Elapsed

        Try
            Dim db_interval As Integer = CInt(db.Get_TimerIntervall)

            Dim t_interval As Integer

            t_interval = CInt(CheckTimer.Interval)

            ' If the interval is unchanged, only the express check is needed.
            If db_interval = t_interval Then
                Check_Express()
                Exit Sub
            End If

            ' When idle, CheckTimer is stopped and then restarted so the new interval takes
            ' effect. For example, if the database changes from 60000 to 30000, the timer is
            ' stopped, set to 30000 and started again.
            If timerstopped = False Then
                CheckTimer.Stop()
            End If

            Try
                ' Timer.Interval rejects values of zero or less with an exception, which is
                ' ignored here. In that case the old interval stays.
                CheckTimer.Interval = db_interval
            Catch
            End Try


            If timerstopped = False Then
                CheckTimer.Start()
            End If

            Check_Express()

        Catch ex As Exception
            PrintOut("Fehler Intervallprüfung: " & ex.Message)
            ' Restarted here because Check_Express may have stopped the polling timer before the
            ' error.
            CheckTimerIntervall.Start()
        End Try

    End Sub

    Private Sub Check_Express()

        ' Polling is paused while a possible express run executes.
        CheckTimerIntervall.Stop()
        Dim express As String
        Dim user As String

        db.Check_Express(express, user)


        ' An empty user means no express request is pending.
        If user <> "" Then
            Verarbeiten(user)
        End If

        CheckTimerIntervall.Start()

    End Sub

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the service logic directly and keeps the process alive with an endless sleep. It
    ''' bypasses the service control manager, so OnStop is never called this way.
    ''' </summary>
    <System.MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Shared Sub Main()
        Dim service As New BELMELIN()
        service.OnStart(New String() {""})

        While True
            System.Threading.Thread.Sleep(2000)
        End While
    End Sub

    ' Hinweis: Die folgende Prozedur ist für den Komponenten-Designer erforderlich.
    ' Das Bearbeiten ist mit dem Komponenten-Designer möglich.  Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceName = "BELMELIN"
    End Sub

End Class
End Namespace
