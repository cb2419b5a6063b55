' Checks a state registration number through a native library call and picks a display mask for
' it. IsIeValida and GetIEMask both first pass the number through
' classPrincipal.GetNumericFromString and uppercase the two-letter code. IsIeValida maps the
' native integer result onto RetIE. GetIEMask picks a mask from a fixed table keyed by code and
' string length. The two methods share no state and can be called in any order.
Imports System.Runtime.InteropServices

Public Class classValidaIE

    ''' <summary>
    ''' The empty body is intended, because DllImport supplies the implementation. VBByRefStr passes
    ''' each string by reference as a writable ANSI buffer. ExactSpelling makes the runtime look up
    ''' this entry-point name exactly as written.
    ''' </summary>
    <DllImport("DllInscE32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function ConsisteInscricaoEstadual(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef sIE As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef sUF As String) As Integer

    End Function


    ''' <summary>
    ''' These values match the integer codes the native function returns, and IsIeValida compares
    ''' against them directly. RetDesconhecido stands for every other code.
    ''' </summary>
    Public Enum RetIE
        IEValida = 0
        IEInvalida = 1
        ParamInvalido = 2
        RetDesconhecido = 3
    End Enum

    Public Shared Function IsIeValida(ByVal pInscricaoEstadual As String, ByVal pUF As String) As RetIE
        ' The parameters are ByVal, so even if the native call rewrites its by-reference buffers,
        ' the caller's strings stay unchanged.
        pInscricaoEstadual = classPrincipal.GetNumericFromString(pInscricaoEstadual)
        ' This value is uppercased but not trimmed, so surrounding spaces reach the native call
        ' unchanged.
        pUF = UCase(pUF)

        ' The Integer result is compared with the enum values. For example, 1 returns IEInvalida,
        ' while any other code such as 7 returns RetDesconhecido.
        Select Case ConsisteInscricaoEstadual(pInscricaoEstadual, pUF)
            Case RetIE.IEValida
                Return RetIE.IEValida
            Case RetIE.IEInvalida
                Return RetIE.IEInvalida
            Case RetIE.ParamInvalido
                Return RetIE.ParamInvalido
            Case Else
                Return RetIE.RetDesconhecido
        End Select
    End Function

    Public Shared Function GetIEMask(ByVal pIE As String, ByVal pUF As String) As String
        pIE = classPrincipal.GetNumericFromString(pIE)
        ' The code is trimmed before it is uppercased, so " sp " matches the "SP" case.
        pUF = UCase(pUF.Trim)

        ' In every mask, the number of # characters equals the length it is chosen for. For
        ' example, "AC" with 13 characters gives "##,###,###/###-##", which is 2+3+3+3+2 = 13. A
        ' code that is not listed, or a listed code with a length that is not listed, falls
        ' through to the final return.
        Select Case pUF
            Case "AC"
                Select Case pIE.Length
                    Case 9
                        Return "##,##,####-#"
                    Case 13
                        Return "##,###,###/###-##"
                End Select
            Case "AL"
                Select Case pIE.Length
                    Case 9
                        Return "#########"
                End Select
            Case "AM"
                Select Case pIE.Length
                    Case 9
                        Return "##,###,###-#"
                End Select
            Case "AP"
                Select Case pIE.Length
                    Case 9
                        Return "#########"
                End Select
            Case "BA"
                Select Case pIE.Length
                    Case 8
                        Return "######-##"
                End Select
            Case "CE"
                Select Case pIE.Length
                    Case 9
                        Return "##,######-#"
                End Select
            Case "DF"
                Select Case pIE.Length
                    Case 13
                        Return "###,#####,###-##"
                End Select
            Case "GO"
                Select Case pIE.Length
                    Case 9
                        Return "##,###,###-#"
                End Select
            Case "PB"
                Select Case pIE.Length
                    Case 9
                        Return "########-#"
                End Select
            Case "PE"
                Select Case pIE.Length
                    Case 9
                        Return "#######-##"
                    ' "PE" and "AC" accept two lengths. "TO" also accepts two lengths, 11 and 9,
                    ' and its case order does not matter because each length matches only one
                    ' case.
                    Case 14
                        Return "##,#,###,#######-#"
                End Select
            Case "MA"
                Select Case pIE.Length
                    Case 9
                        Return "########-#"
                End Select
            Case "MG"
                Select Case pIE.Length
                    Case 13
                        Return "###,###,###/####"
                End Select
            Case "PA"
                Select Case pIE.Length
                    Case 9
                        Return "##-######-#"
                End Select
            Case "PR"
                Select Case pIE.Length
                    Case 10
                        Return "########-##"
                End Select
            Case "RJ"
                Select Case pIE.Length
                    Case 8
                        Return "##,###,##-#"
                End Select
            Case "RN"
                Select Case pIE.Length
                    Case 9
                        Return "##,###,###-#"
                End Select
            Case "RO"
                Select Case pIE.Length
                    Case 9
                        Return "###,#####-#"
                End Select
            Case "RR"
                Select Case pIE.Length
                    Case 9
                        Return "########-#"
                End Select
            Case "RS"
                Select Case pIE.Length
                    Case 10
                        Return "###/#######"
                End Select
            Case "SC"
                Select Case pIE.Length
                    Case 9
                        Return "###,###,###"
                End Select
            Case "SP"
                Select Case pIE.Length
                    Case 12
                        Return "###,###,###,###"
                End Select
            Case "TO"
                Select Case pIE.Length
                    Case 11
                        Return "##,##,######-#"
                    Case 9
                        Return "##,###,###-#"
                End Select
        End Select

        ' The caller receives an empty string when no mask applies, for example when "SP" has 9
        ' characters instead of 12.
        Return ""
    End Function

End Class
