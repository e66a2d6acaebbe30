Imports System.Data.Common

Namespace dbItems.dbModifies
    ''' <summary>
    ''' データベース変更実行
    ''' </summary>
    Public Class dbModifyLaunch
        Public Shared Sub Execute(ByVal pConn As DbConnection, ByVal pItems As List(Of dbModifyBase))
            Try
                If pItems IsNot Nothing Then
                    ' Items run in list order. An exception stops all later items and is
                    ' passed on to the caller, and a null list does nothing.
                    For Each vItem As dbModifyBase In pItems
                        vItem.Execute(pConn)
                    Next
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub
    End Class
End Namespace
