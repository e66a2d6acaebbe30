' SQL client variant of the table item, adding an overridable getItem that reads from a
' SqlDataReader and returns Nothing unless overridden.
Namespace dbItems.sql
Public Class sqlTableItem
    Inherits tableItem

    Public Overridable Function getItem(ByVal pDBitem As sqlDbItem, ByVal pDr As System.Data.SqlClient.SqlDataReader) As Object
        Return Nothing
    End Function
End Class
End Namespace
