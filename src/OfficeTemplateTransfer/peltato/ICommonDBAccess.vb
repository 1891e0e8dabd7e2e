' Declares the data-access contract: Boolean insert, update and delete, plus DataTable selects.
Imports System.Data

Namespace OfficeTemplateTransfer.peltato
Public Interface ICommonDBAccess

    Function Insert() As Boolean
    Function Update() As Boolean
    Function Delete() As Boolean
    Function SelectOne() As DataTable
    Function SelectAll() As DataTable

End Interface
End Namespace
