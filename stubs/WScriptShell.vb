' Stand-in for the COM object WScript.Shell, which these machines don't have: only RegRead, which
' Modulos calls (classPrincipal.RegKeyExists). Mono's CreateObject("WScript.Shell") makes this
' class through its ProgId; it reads the registry through Microsoft.Win32.Registry.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

<ProgId("WScript.Shell")>
Public Class WshShell

    ''' <summary>
    ''' The last part of the path names the value (a path ending in "\" names the key's default
    ''' value). A missing key or value raises an error, as WScript does.
    ''' </summary>
    Public Function RegRead(ByVal Name As String) As Object
        Dim corte As Integer = Name.LastIndexOf("\"c)
        If corte < 0 Then Throw New ArgumentException("Invalid root in registry key """ & Name & """.")
        Dim valor As Object = Registry.GetValue(Name.Substring(0, corte), Name.Substring(corte + 1), Nothing)
        If valor Is Nothing Then Throw New COMException("Unable to open registry key """ & Name & """ for reading.", &H80070002)
        Return valor
    End Function

End Class
