Namespace RemoteOnOff
''' <summary>
''' The machine list behind FmGrid: table Dt1, one string column for each grid column. A value
''' that was never set reads as an empty string, since FmGrid reads every cell as a String.
''' </summary>
Public Class Ds1
    Inherits System.Data.DataSet

    Public Sub New()
        Dim dt As New System.Data.DataTable("Dt1")
        For Each col As String In New String() {"Tx", "WS", "IP", "MAC", "USER", "PW"}
            With dt.Columns.Add(col, GetType(String))
                .AllowDBNull = False    ' so that ReadXml gives the default for a missing element too
                .DefaultValue = ""
            End With
        Next
        Me.Tables.Add(dt)
    End Sub
End Class
End Namespace
