' Stand-in for the Windows WMI scripting library (WbemScripting): the remote machine's WMI
' service cannot be had here. ConnectServer checks host, user and password against machines.txt
' beside this .dll; each Win32Shutdown is recorded as "host flags" in shutdown.log beside it.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("WbemScripting.SWbemLocator"), ComVisible(True)>
Public Class SWbemLocator
    Friend Shared ReadOnly Dir As String = Path.GetDirectoryName(GetType(SWbemLocator).Assembly.Location)

    Public Function ConnectServer(ByVal server As String, ByVal nameSpace1 As String, ByVal user As String, ByVal password As String) As SWbemServices
        For Each line As String In File.ReadAllLines(Path.Combine(Dir, "machines.txt"))
            Dim f() As String = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If f.Length = 3 AndAlso Not line.StartsWith("#") AndAlso String.Equals(f(0), server, StringComparison.OrdinalIgnoreCase) Then
                If String.Equals(f(1), user, StringComparison.OrdinalIgnoreCase) AndAlso f(2) = password Then
                    Return New SWbemServices(server)
                End If
                Throw New UnauthorizedAccessException("Access is denied. (Exception from HRESULT: 0x80070005 (E_ACCESSDENIED))")
            End If
        Next
        Throw New COMException("The RPC server is unavailable. (Exception from HRESULT: 0x800706BA)", &H800706BA)
    End Function
End Class

Public Class SWbemServices
    Private ReadOnly mHost As String

    Friend Sub New(ByVal host As String)
        mHost = host
    End Sub

    ''' <summary>
    ''' Unlike WMI, which runs the WQL query on the remote machine, this stub ignores the query text
    ''' and always returns one Win32_OperatingSystem for the connected host.
    ''' </summary>
    Public Function ExecQuery(ByVal query As String) As List(Of Win32_OperatingSystem)
        Return New List(Of Win32_OperatingSystem) From {New Win32_OperatingSystem(mHost)}
    End Function
End Class

Public Class Win32_OperatingSystem
    Private ReadOnly mHost As String

    Friend Sub New(ByVal host As String)
        mHost = host
    End Sub

    Public Function Win32Shutdown(ByVal flags As Integer) As Integer
        File.AppendAllText(Path.Combine(SWbemLocator.Dir, "shutdown.log"), mHost & " " & flags & Environment.NewLine)
        Return 0
    End Function
End Class
