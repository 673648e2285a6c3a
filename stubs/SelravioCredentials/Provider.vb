Imports System.Runtime.InteropServices

' A plain stand-in for the credential provider's COM server "SelravioCredentials.Provider", the
' maker's program, which is not to be had. CreateObject finds it by its ProgId when this dll lies in
' the service's folder. It holds only the members the service's start-up and pipe paths call:
' Encrypt and decrypt are a real AES cipher (JalroMexNET's AESModule), so both ends of the pipe
' understand each other; save_key refuses every licence key; the rest do nothing.
Namespace SelravioCredentials
    <ProgId("SelravioCredentials.Provider")>
    Public Class Provider
        Public Sub Called_From_DotNET()
        End Sub

        Public Function info() As Integer
            Return 1
        End Function

        Public Function Encrypt(ByVal ClearText As String, ByVal Secret As String) As String
            Return JalroMex.NET.AESModule.AES_Encrypt(ClearText, Secret)
        End Function

        Public Function decrypt(ByVal Crypto As String, ByVal Secret As String) As String
            Return JalroMex.NET.AESModule.AES_Decrypt(Crypto, Secret)
        End Function

        ''' <summary>
        ''' A licence key is never taken.
        ''' </summary>
        Public Function save_key(ByVal Key As String) As Boolean
            Return False
        End Function

        Public Sub CheckDLLs()
        End Sub

        Public Sub CheckDLLRegistration()
        End Sub

        Public Sub StartScardServices()
        End Sub

        Public Sub disconnect()
        End Sub
    End Class
End Namespace
