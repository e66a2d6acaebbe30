' Base table item whose getItem, given any DbDataReader, always returns Nothing; it is not
' Overridable.
Namespace dbItems
Public Class tableItem
    Public Function getItem(ByVal pDBitem As dbItem, ByVal pDr As System.Data.Common.DbDataReader) As Object
        Return Nothing
    End Function
End Class
End Namespace
