' Turns any sequence of objects into a DataTable by reflection, with one column per public
' property.
Imports System.Transactions
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Data
Imports System.Data.Sql
Imports System.Reflection

Public Class General


    'A method that takes a collection and returns a DataTable.
    Public Function ToDataTable(Of T)(ByVal collection As IEnumerable(Of T)) As DataTable
        Dim dt As New DataTable()
        Dim pis As PropertyInfo() = GetType(T).GetProperties()
        For Each pi As PropertyInfo In pis
            ' Columns are added by name only, so each has the string type and holds values as
            ' text; an empty sequence gives columns but no rows.
            dt.Columns.Add(pi.Name)
        Next
        For Each rec As T In collection
            Dim dr As DataRow = dt.NewRow()
            dr.BeginEdit()
            For Each pi As PropertyInfo In pis
                dr(pi.Name) = pi.GetValue(rec, Nothing)
            Next
            dr.EndEdit()
            dt.Rows.Add(dr)
        Next
        Return dt
    End Function

End Class
