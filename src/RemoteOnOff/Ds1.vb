Namespace RemoteOnOff
''' <summary>
''' The machine list behind FmGrid: table Dt1, one string column for each grid column.
''' </summary>
Public Class Ds1
    Inherits System.Data.DataSet

    Public Sub New()
        Dim dt As New System.Data.DataTable("Dt1")
        For Each col As String In New String() {"Tx", "WS", "IP", "MAC", "USER", "PW"}
            dt.Columns.Add(col, GetType(String))
        Next
        Me.Tables.Add(dt)
    End Sub
End Class
End Namespace
