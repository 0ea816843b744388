Imports System.IO

Namespace RemoteOnOff
Public Class FmGrid
    Private mXMLpath As String = "GridData.xml"
    Public Event selected(ByVal RowIndex As Integer)
    Private mWS As String
    Private mIP As String
    Private mMAC As String
    Private mUSER As String
    Private mPW As String

    Property WS As String
        Get
            Return mWS
        End Get
        Set(ByVal val As String)
            mWS = val
        End Set
    End Property

    Property IP As String
        Get
            Return mIP
        End Get
        Set(ByVal val As String)
            mIP = val
        End Set
    End Property

    Property MAC As String
        Get
            Return mMAC
        End Get
        Set(ByVal val As String)
            mMAC = val
        End Set
    End Property

    Property USER As String
        Get
            Return mUSER
        End Get
        Set(ByVal val As String)
            mUSER = val
        End Set
    End Property

    Property PW As String
        Get
            Return mPW
        End Get
        Set(ByVal val As String)
            mPW = val
        End Set
    End Property
    Friend Sub quit()
        Me.Close()
    End Sub

    Private Sub DGV1_CellClick(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DGV1.CellClick
        '行ヘッダーが選択された場合を除外
        If e.RowIndex = -1 Then Exit Sub

        ' Details are copied only in view mode; in edit mode the event still fires, but the
        ' properties keep the last row read in view mode.
        If Me.DGV1.ReadOnly Then
            Me.mWS = Me.DGV1.Item("colWS", e.RowIndex).Value
            Me.mIP = Me.DGV1.Item("colIP", e.RowIndex).Value
            Me.mMAC = Me.DGV1.Item("colMAC", e.RowIndex).Value
            Me.mUSER = Me.DGV1.Item("colUSER", e.RowIndex).Value
            Me.mPW = Me.DGV1.Item("colPW", e.RowIndex).Value
        End If

        ' Handlers should read WS, IP and the other properties.
        RaiseEvent selected(e.RowIndex)
    End Sub

    Private Sub DGV1_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DGV1.CellContentClick


        ' NewRowIndex excludes the blank new-row placeholder, and is -1 when rows cannot be added,
        ' so nothing is removed then. A header (row or column -1) removes nothing either.
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso e.RowIndex < Me.DGV1.NewRowIndex AndAlso Me.DGV1.Columns(e.ColumnIndex).Name = "del" Then
            ' Removed through the binding source, so that the row leaves Dt1 and the file too.
            ' Mono: the current cell is let go first; left on the removed row, it points past the
            ' rows when that row was the last one, and the grid throws on every later move.
            Me.DGV1.CurrentCell = Nothing
            Me.Dt1BindingSource.RemoveAt(e.RowIndex)
            DropBlankRows()
        End If
    End Sub

    Private Sub FmGrid_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Edits reach the file only here, on every close. The relative path resolves against the
        ' current working directory. A file that could not be read is left as it is.
        DropBlankRows()
        If BtEdit.Enabled Then Ds1.WriteXml(mXMLpath)
    End Sub

    Private Sub FmGrid_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Mono: before ReadXml, which keeps the grid's new-row item from reaching Dt1 as a blank row.
        With Me.DGV1
            .ReadOnly = True
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .Columns("del").Visible = False
        End With
        If File.Exists(mXMLpath) Then
            Try
                Ds1.ReadXml(mXMLpath)
            Catch ex As Exception
                ' A read failure shows a message, and the form opens with whatever rows were read,
                ' for viewing only: editing is off and the close does not write over the file.
                MsgBox("XMLファイルを読めません", MsgBoxStyle.Critical, "")
                BtEdit.Enabled = False

            End Try
        End If

        ' The designer leaves this unchecked, so this fires CheckedChanged and shows passwords.
        CbPW.Checked = True
        BtEdit.Text = "編集"
    End Sub

    Private Sub BtEdit_Click(sender As Object, e As EventArgs) Handles BtEdit.Click
        ' The mode is tracked by the button caption, so these texts must match the ones set in
        ' Load exactly.
        If BtEdit.Text = "編集" Then
            With DGV1
                .ReadOnly = False
                .AllowUserToAddRows = True
                .AllowUserToDeleteRows = True
                .Columns("del").Visible = True
            End With
            BtEdit.Text = "編集終了"
        Else
            With DGV1
                .ReadOnly = True
                .AllowUserToAddRows = False
                .AllowUserToDeleteRows = False
                .Columns("del").Visible = False
            End With
            DropBlankRows()
            BtEdit.Text = "編集"
        End If

    End Sub

    ' Mono: a cell typed in the grid's new row is committed at once; left to the grid, its Tab or
    ' Enter in that row ends in ArgumentOutOfRangeException.
    Private Sub DGV1_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles DGV1.CellEndEdit
        Me.Dt1BindingSource.EndEdit()
    End Sub

    ' Mono: the grid adds an item for its new row as soon as that row is entered, and the item
    ' reaches Dt1 blank when the current row changes; blank rows are dropped on 削除, 編集終了 and close.
    Private Sub DropBlankRows()
        Me.Dt1BindingSource.EndEdit()
        For Each row As System.Data.DataRow In Ds1.Tables("Dt1").Select("Tx='' AND WS='' AND IP='' AND MAC='' AND [USER]='' AND PW=''")
            row.Delete()
        Next
        Me.Dt1BindingSource.ResetBindings(False)
    End Sub

    Private Sub CbPW_CheckedChanged(sender As Object, e As EventArgs) Handles CbPW.CheckedChanged
        If CbPW.Checked Then
            DGV1.Columns("colPW").Visible = True
        Else
            DGV1.Columns("colPW").Visible = False
        End If

    End Sub
End Class
End Namespace
