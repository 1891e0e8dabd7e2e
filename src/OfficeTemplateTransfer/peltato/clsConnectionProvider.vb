Imports System.Data.SqlClient

Namespace OfficeTemplateTransfer.peltato
''' <summary>
''' Holds the one connection that the peltato classes share. Statements commit one by one, so
''' CloseConnection only closes it.
''' </summary>
Public Class clsConnectionProvider
    Public ReadOnly DBConnection As New SqlConnection

    Public Property sConnectionString() As String
        Get
            Return DBConnection.ConnectionString
        End Get
        Set(ByVal value As String)
            DBConnection.ConnectionString = value
        End Set
    End Property

    Public Sub OpenConnection()
        DBConnection.Open()
    End Sub

    Public Sub CloseConnection(ByVal bCommitPendingTransaction As Boolean)
        DBConnection.Close()
    End Sub
End Class

''' <summary>
''' Base of the table classes: the connection provider they run on.
''' </summary>
Public MustInherit Class clsDBInteractionBase
    Public Property cpMainConnectionProvider As clsConnectionProvider

    ''' <summary>
    ''' Fills a table from the statement, with SqlTypes values so that NULL stays Null.
    ''' </summary>
    Protected Function Fill(ByVal cmd As SqlCommand) As DataTable
        Dim dt As New DataTable
        Dim da As New SqlDataAdapter(cmd)
        da.ReturnProviderSpecificTypes = True
        da.Fill(dt)
        da.Dispose()
        Return dt
    End Function

    Public Sub Dispose()
        cpMainConnectionProvider = Nothing
    End Sub
End Class
End Namespace
