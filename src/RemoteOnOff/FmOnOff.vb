' Runs a small tool that pings, wakes and shuts down remote machines, either from a form or from
' the command line. The WS structure carries one target's address, MAC, host name and login into
' the ping, Wol and ShutDown helpers. The form's load step first deals with any other running
' copy, then runs and exits on a recognised command line, or else shows the form. Radio buttons
' set the shutdown option and label in two fields that the Off button reads. A second grid form,
' opened on demand, fills the text boxes when a row is chosen, and a flag tracks whether it is
' open.
Imports System.Globalization

Namespace RemoteOnOff
Public Class FmOnOff

    Private mFmGrid As FmGrid
    Private mShutDownOption As Integer
    Private mShutDownName As String
    Private FlFmGrid As Boolean

    ''' <summary>
    ''' One target's details; each caller fills only the fields its helper reads, such as MAC for
    ''' Wol or Host, User and Pw for ShutDown.
    ''' </summary>
    Public Structure WS
        Dim IP As String
        Dim MAC As String
        Dim Host As String
        Dim User As String
        Dim Pw As String
    End Structure

    Private Function ping(ByVal target As WS) As Boolean
        Dim IP As String
        Try
            IP = target.IP

            Dim pingSender As New System.Net.NetworkInformation.Ping

            Dim reply As System.Net.NetworkInformation.PingReply

            ' The timeout is 100 ms. An empty or unresolvable host throws and is reported as
            ' False.
            ' Mono: Send("") succeeds, so an empty host is reported as False here.
            If IP = "" Then Return False
            reply = pingSender.Send(IP, 100)
            ' Any status other than Success, such as TimedOut or DestinationHostUnreachable,
            ' counts as not reachable.
            If reply.Status = System.Net.NetworkInformation.IPStatus.Success Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns -1 once the packet is sent and 0 on any exception, so callers treat a non-zero
    ''' result as success.
    ''' </summary>
    Private Function Wol(ByVal target As WS) As Integer
        Dim targetMAC As String

        targetMAC = target.MAC
        Try

            ' Wake On Lan の送信データ
            ' FF,FF,FF,FF,FF,FF,ターゲットのMACによるデータアレイを１６回
            Dim data(101) As Byte
            Dim idx As Integer
            Dim i As Integer

            idx = 0
            For i = 1 To 6
                data(idx) = &HFF
                idx += 1
            Next
            For i = 1 To 16
                For k = 0 To 5
                    ' The MAC must be 12 hex digits with no separators; "AA:BB:..." fails on ":B",
                    ' and a shorter string makes Substring throw, and both end in the Catch and
                    ' return 0.
                    data(idx) = Byte.Parse(targetMAC.Substring(k * 2, 2), _
                                           Globalization.NumberStyles.HexNumber)
                    idx += 1
                Next
            Next

            ' WOLはUDP
            ' Wake On Lanは UDP でポート 7779 か 9 を使用する
            ' ローカルネットワーク内へ送られる場合は 255.255.255.255へ
            ' 外部ネットへ送る場合は、行き先のプロバイダでブロードキャストアドレス取得する必要あり
            ' （許容するプロバイダなら）、XXX.XXX.XXX.255 へ
            ' 送信先は My.Settings.WolAddress（既定 255.255.255.255）
            Dim Port As Integer = 7779
            Dim destIP As System.Net.IPAddress = _
                System.Net.IPAddress.Parse(My.Settings.WolAddress)

            Dim ep As New System.Net.IPEndPoint(destIP, Port)
            Using uc As New System.Net.Sockets.UdpClient()

                uc.Send(data, data.Length, ep)

                uc.Close()
            End Using
            Return -1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The default of 5 matches the tag of RbFShutDown, the button checked at load.
    ''' </summary>
    Private Function ShutDown(ByVal target As WS, Optional ByVal Params As Integer = 5) As String
        Dim SD As ClShutdown = New ClShutdown
        Return SD.ShutDown1(target.User, target.Pw, target.Host, Params)
    End Function

    Private Sub FmOnOff_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' 2重起動のチェック
        Dim thisP As Process = Process.GetCurrentProcess()
        ' Every other process with the same name counts as a running copy, and the user is asked
        ' about each one in turn.
        Dim ps() = Process.GetProcessesByName(thisP.ProcessName)
        Dim p As Process
        For Each p In ps
            If p.Id = thisP.Id Then
            Else
                Select Case MsgBox("すでに起動中のプロセスを終了しますか?", MsgBoxStyle.YesNo, "")
                    Case MsgBoxResult.Yes
                        p.Kill()
                    Case MsgBoxResult.No
                        ' Choosing No closes this form and brings the other copy forward, so the
                        ' rest of the setup is skipped.
                        Me.Close()
                        AppActivate(p.Id)
                        Exit Sub
                End Select
            End If
        Next

        ' 個々にすると分かりにくくなるのでタグに数値割り当て
        RbLogOff.Tag = 0
        RbFLogOff.Tag = 4
        RbShutDown.Tag = 1
        RbFShutDown.Tag = 5
        RbReboot.Tag = 2
        RbFReboot.Tag = 6
        RbPowerOff.Tag = 8
        RbFPowerOff.Tag = 12

        RbFShutDown.Checked = True
        CbPW.Checked = True

        FlFmGrid = False
        TbIP.Focus()

        Dim params() As String
        ' With no arguments Command() is empty, and Split returns one element, so neither Case
        ' matches and the form opens normally.
        params = Split(Command(), " ")
        Select Case params.Length
            ' Any two-word command line closes the form, but only when the first word is "on" does
            ' it send the packet, for example "on 001122334455".
            Case 2
                'Wol 使用例:
                'on xxxxxxxxxxxx mac アドレスを指定してください

                If LCase(params(0)) = "on" Then
                    Dim winSys As WS
                    winSys.MAC = params(1)
                    ' Wol's Integer result converts to Boolean here: -1 becomes True and 0 becomes
                    ' False.
                    Dim resWol As Boolean = Wol(winSys)
                    Console.WriteLine("On " & params(1) & If(resWol, "", ": エラー"))
                End If
                Me.Close()
                Exit Sub

            ' Only a first word of "off" runs the shutdown and closes; four words with any other
            ' first word fall through to the normal form.
            Case 4
                'Off 使用例:
                'ℹ OFF <Hostname> <user name> <Password>
                'ℹ hostname user pw
                If LCase(params(0)) = "off" Then
                    Dim winSys As WS
                    winSys.Host = params(1)
                    winSys.User = params(2)
                    winSys.Pw = params(3)
                    Dim res = "ShutDown " & winSys.Host & " : " & ShutDown(winSys)
                    Console.WriteLine(res)
                    Me.Close()
                    Exit Sub
                End If
        End Select

        TbRes.Text = String.Format("Ver {0}.{1:00}.{2:00}", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Revision)
        TbRes.Text += vbCrLf


    End Sub

    Private Sub BtPing_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtPing.Click

        Dim winSys As WS
        winSys = New WS
        winSys.IP = TbIP.Text
        TbRes.Text += "Ping " & winSys.IP
        If ping(winSys) = True Then
            TbRes.Text += ": OK" & vbCrLf
        Else
            TbRes.Text += ": Time Out" & vbCrLf
        End If

    End Sub

    Private Sub BtOn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtOn.Click

        Dim res As Boolean
        Dim winSys As WS
        winSys = New WS
        winSys.MAC = TbMac.Text
        res = Wol(winSys)
        ' Wol returns -1 on success, which converts to True, so only a failed send takes this
        ' branch.
        If res = 0 Then
            TbRes.Text += "Wake ON " & winSys.MAC & ": エラー" & vbCrLf

        Else
            TbRes.Text += "Wake ON : " & winSys.MAC & vbCrLf
        End If
    End Sub

    Private Sub BtConect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtConect.Click
        Dim winSys As WS
        winSys = New WS
        winSys.User = TbUser.Text
        winSys.Pw = TbPw.Text
        winSys.Host = TbWs.Text
        ' Uses the same ShutDown path with the option 256 in place of a radio button's tag value.
        TbRes.Text += "接続テスト" & winSys.Host & " : " & ShutDown(winSys, 256) & vbCrLf
    End Sub

    Private Sub BtOff_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtOff.Click
        Dim winSys As WS
        winSys = New WS
        winSys.User = TbUser.Text
        winSys.Pw = TbPw.Text
        winSys.Host = TbWs.Text
        ' mShutDownName and mShutDownOption come from the last radio button whose Checked state
        ' changed.
        TbRes.Text += mShutDownName & winSys.Host & " : " & ShutDown(winSys, mShutDownOption) & vbCrLf
    End Sub

    Private Sub TbIP_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TbIP.KeyPress
        If e.KeyChar = vbCr Then
            Me.BtPing.PerformClick()
            ' Marking the key handled keeps the Enter key from reaching the text box after the
            ' ping runs.
            e.Handled = True
        End If
    End Sub

    Private Sub LbWs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LbWs.Click

    End Sub

    Private Sub CbPW_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CbPW.CheckedChanged
        If CbPW.Checked = True Then
            TbPw.PasswordChar = "*"
        Else
            TbPw.PasswordChar = ""
        End If
    End Sub

    Private Sub BtDGV_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtDGV.Click
        ' FlFmGrid stops a second grid form from opening; while it is open, the button only
        ' focuses the existing one.
        If FlFmGrid = False Then
            'イベントハンドラも関連付ける
            mFmGrid = New FmGrid
            AddHandler mFmGrid.FormClosed, AddressOf evFmGridClose
            AddHandler mFmGrid.selected, AddressOf evFmGridSelected
            FlFmGrid = True
            mFmGrid.Show()
        Else
            mFmGrid.Focus()
        End If
    End Sub

    Private Sub evFmGridClose()
        ' Clearing the flag lets the next BtDGV click create a new grid form.
        FlFmGrid = False
    End Sub

    Private Sub FmOnOff_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' The flag guards against calling quit on a grid form that is closed or was never opened.
        If FlFmGrid = True Then mFmGrid.quit()
    End Sub

    ''' <summary>
    ''' Copies the current row's values from the grid form's properties into the text boxes, so the
    ''' buttons then act on that machine.
    ''' </summary>
    Private Sub evFmGridSelected(ByVal RowIndex As Integer)
        Me.TbWs.Text = mFmGrid.WS
        Me.TbIP.Text = mFmGrid.IP
        Me.TbMac.Text = mFmGrid.MAC
        Me.TbUser.Text = mFmGrid.USER
        Me.TbPw.Text = mFmGrid.PW
    End Sub

    Private Sub RbCheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RbShutDown.CheckedChanged, _
    RbReboot.CheckedChanged, _
    RbPowerOff.CheckedChanged, _
    RbLogOff.CheckedChanged, _
    RbFShutDown.CheckedChanged, _
    RbFReboot.CheckedChanged, _
    RbFPowerOff.CheckedChanged, _
    RbFLogOff.CheckedChanged
        ' sender is typed as Object, so Tag and Text are read late-bound from whichever radio
        ' button raised the event.
        mShutDownOption = sender.tag
        mShutDownName = sender.text
    End Sub

End Class
End Namespace
