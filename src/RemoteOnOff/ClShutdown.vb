Namespace RemoteOnOff
''' <summary>
''' Logs off, shuts down, reboots or powers off a Windows machine over WMI.
''' </summary>
Public Class ClShutdown

    ' Flags is Win32Shutdown's (0 log off, 1 shut down, 2 reboot, 8 power off, +4 forced);
    ' 256 only tests the connection. Host may come as \\WS71 or bare.
    Public Function ShutDown1(ByVal User As String, ByVal Pw As String, ByVal Host As String, ByVal Flags As Integer) As String
        Try
            Dim locator As Object = CreateObject("WbemScripting.SWbemLocator")
            Dim service As Object = locator.ConnectServer(Host.TrimStart("\"c), "root\cimv2", User, Pw)
            If Flags <> 256 Then
                For Each os As Object In service.ExecQuery("Select * from Win32_OperatingSystem")
                    os.Win32Shutdown(Flags)
                Next
            End If
            Return "OK"
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class
End Namespace
