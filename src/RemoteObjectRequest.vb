Imports com.TheSilentGroup.Fluorine

''' <summary>
''' Turns database rows into ASObjects, the shape the web service returns, so both modes read alike.
''' </summary>
Public Class RemoteObjectRequest

    Public Function buildASObjectFromDataRow(row As DataRow) As ASObject
        Dim obj As New ASObject
        For Each col As DataColumn In row.Table.Columns
            obj(col.ColumnName) = row(col)
        Next
        Return obj
    End Function

    Public Function getArrayFromDataTable(table As DataTable) As Array
        Dim rows As New ArrayList
        For Each row As DataRow In table.Rows
            rows.Add(buildASObjectFromDataRow(row))
        Next
        Return rows.ToArray()
    End Function

End Class
