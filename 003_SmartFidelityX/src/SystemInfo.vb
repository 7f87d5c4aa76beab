' Static helpers report facts about the local machine: its host name and IP address through DNS,
' the MAC address of the first IP-enabled adapter through WMI, and an operating system name
' derived from Environment.OSVersion. The methods share no state and can be called in any order.
Imports System.Management
Imports System.Net

Public Class SystemInfo

    Private Declare Unicode Function GetSystemDirectory Lib "KERNEL32.DLL" Alias "GetSystemDirectoryW" (ByVal Buffer As System.Text.StringBuilder, ByVal Size As Integer) As Long

    Public Shared Function NomeComputer() As String
        Return System.Net.Dns.GetHostName()
    End Function

    '   ip
    Public Shared Function IpAddress() As String
        Dim strHostName As String
        Dim strIPAddress() As IPAddress
        strHostName = System.Net.Dns.GetHostName()
        'recupera l'indirizzo ip
        Dim objDnsEntry As IPHostEntry = Dns.GetHostEntry(strHostName)
        strIPAddress = objDnsEntry.AddressList
        For i As Integer = 0 To strIPAddress.GetUpperBound(0)
            If InStr(strIPAddress(i).ToString(), ".") > 1 Then Return strIPAddress(i).ToString()
        Next
        'se non trova nessun elemento prende il primo
        Return strIPAddress(0).ToString()
    End Function

    '   mac address
    Public Shared Function MacAddress() As String
        Dim maClass As New ManagementClass("Win32_NetworkAdapterConfiguration")
        Dim mObj As ManagementObject
        Dim m As ManagementObjectCollection
        m = maClass.GetInstances
        For Each mObj In m
            ' Adapters are checked in WMI enumeration order, and the first one with IP enabled
            ' wins. If none qualifies, the method returns "".
            If mObj("IPEnabled") = True Then
                Return mObj("MacAddress").ToString
            End If
        Next
        Return ""
    End Function

    '   sistema operativo
    Public Shared Function SistemaOperativo() As String
        Dim vMajor As Integer
        Dim vMinor As Integer
        Dim vPlatform As Integer
        ' PlatformID values: 1 is Win32Windows, 2 is Win32NT and 3 is WinCE.
        vPlatform = System.Environment.OSVersion.Platform
        vMajor = System.Environment.OSVersion.Version.Major
        vMinor = System.Environment.OSVersion.Version.Minor
        Select Case (vPlatform)
            Case Is = 1 '  95, 98, Me
                ' A 9x minor version not listed here falls through to "???".
                Select Case (vMinor)
                    Case Is = 0
                        Return "Windows 95"
                    Case Is = 10
                        Return "Windows 98"
                    Case Is = 90
                        Return "Windows ME"
                End Select
            Case Is = 2 '  NT 3.51, NT 4.0, 2000, XP, 2003, Vista
                ' Any major/minor pair not listed here is reported as "Windows NT major.minor".
                Select Case (vMajor)
                    Case Is = 3
                        Return "Windows NT 3.51"
                    Case Is = 4
                        Return "Windows NT 4.0"
                    Case Is = 5
                        ' Major 5 with minor 3 matches no case and reaches the generic line,
                        ' giving "Windows NT 5.3". Likewise, major 6 with minor 1 gives "Windows
                        ' NT 6.1".
                        Select Case vMinor
                            Case Is = 0
                                Return "Windows 2000"
                            Case Is = 1
                                Return "Windows XP"
                            Case Is = 2
                                Return "Windows 2003"
                        End Select
                    Case Is = 6
                        Select Case vMinor
                            Case Is = 0
                                Return "Windows Vista"
                        End Select
                End Select
                Return "Windows NT " & vMajor & "." & vMinor
            Case Is = 3
                Return "Windows CE"
        End Select
        ' Reached for any other platform value, or for an unmatched 9x minor version.
        Return "???"
    End Function

End Class
