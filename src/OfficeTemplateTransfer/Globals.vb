''' <summary>
''' Shared state of a run: the journal and the connection provider. The module lies in the
''' global namespace, so both Journal and Globals.Journal reach it.
''' </summary>
Public Module Globals
    Public Journal As New OfficeTemplateTransfer.clsJournal
    Public conn As New OfficeTemplateTransfer.peltato.clsConnectionProvider

    Public Sub PrintOut(ByVal text As String)
        Console.WriteLine(text)
    End Sub
End Module
