Option Strict On

Imports System.IO

''' <summary>
''' Writes a DataSet to a CSV file. Export calls the overridable header, body and footer steps in
''' that order, so a subclass can replace any one of them.
''' </summary>
Public Class csvExportItem
    Protected vFileName As String = String.Empty
    Protected vDataSet As DataSet = Nothing

    Public Property FileName() As String
        Get
            Return vFileName
        End Get
        Set(ByVal value As String)
            vFileName = value
        End Set
    End Property

    Public Property DataSet() As DataSet
        Get
            Return vDataSet
        End Get
        Set(ByVal value As DataSet)
            vDataSet = value
        End Set
    End Property

    Public Sub Export()
        Try
            ' False overwrites any existing file instead of appending to it. The Using block
            ' closes the writer even when a step throws.
            Using sw As New StreamWriter(vFileName, False, util.getEncoding(util.ENCODE_DIV.SJIS))
                'ヘッダー部出力
                ExportHeader(sw)

                'データ部出力
                ExportBody(sw)

                'エクスポートフッタ部.
                ExportFooter(sw)

                sw.Flush()
                sw.Close()
            End Using

        Catch ex As appException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' The column names of the first table, each in double quotes.
    ''' </summary>
    Protected Overridable Sub ExportHeader(ByVal pSw As StreamWriter)
        ' A DataSet with no tables gets no header line, and ExportBody then writes nothing either.
        If vDataSet.Tables.Count = 0 Then Exit Sub
        pSw.WriteLine(String.Join(",", vDataSet.Tables(0).Columns.Cast(Of DataColumn).Select(Function(c) util.getAppendedDoubleQuote(c.ColumnName, True))))
    End Sub
    ''' <summary>
    ''' One line a row for every table; each value in double quotes (quotes inside doubled), Null as "".
    ''' </summary>
    Protected Overridable Sub ExportBody(ByVal pSw As StreamWriter)
        ' Rows of every table are written in turn, but the header comes only from the first table,
        ' so later tables appear under its column names.
        For Each vTable As DataTable In vDataSet.Tables
            For Each vRow As DataRow In vTable.Rows
                pSw.WriteLine(String.Join(",", vRow.ItemArray.Select(Function(v) util.getAppendedDoubleQuote(Convert.ToString(v), True))))
            Next
        Next
    End Sub
    ''' <summary>
    ''' Empty by default; a subclass can override it to add trailing lines before the file is
    ''' closed.
    ''' </summary>
    Protected Overridable Sub ExportFooter(ByVal pSw As StreamWriter)
    End Sub

End Class
