' Wraps a late-bound COM credentials provider so callers can check a user's admin rights and role,
' read the user of a default certificate, find a card or certificate with admin rights, and
' validate a card with a PIN. Each member creates its own provider instance by ProgID, falls back
' to a second ProgID when the first creation raises an error, makes its calls, then disconnects
' and releases the object, so no provider state is kept between calls. All members run under On
' Error Resume Next, so failures show up as default or sentinel return values rather than
' exceptions.
#Region "Alpha Version Imports"

Imports System.Configuration.Install
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceProcess
Imports System.Timers
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Net.Mail
Imports System.Net.Mime.MediaTypeNames
Imports System.Net.Mime.MediaTypeNames.Text
Imports System.DirectoryServices
Imports System.Security.Principal
Imports System.Runtime.InteropServices

#End Region

Module SelravioCOMWrapper
    Public UserName As String = ""
    Public PIN_pass As String = ""

    Friend ReadOnly Property UserHasAdminRighs(ByVal xi_strUserName As String, Optional ByVal ServerName As String = "") As Boolean
        Get
            ' From here on, errors are swallowed; because the result is preset to False, any
            ' failed step leaves it False.
            On Error Resume Next
            UserHasAdminRighs = False
            Err.Clear()
            ' A nonzero Err.Number after this late-bound creation means the first ProgID could not
            ' be used, so the alternative ProgID is tried.
            Dim COMProv = CreateObject("SelravioCredentialsDLL.Provider")
            If Err.Number <> 0 Then
                COMProv.disconnect()
                COMProv = Nothing
                Err.Clear()
                COMProv = CreateObject("SelravioCredentials.Provider")
            End If

            ' If this call raises, the property keeps the False assigned above.
            UserHasAdminRighs = COMProv.UserHasAdminRighs(xi_strUserName, ServerName)

            ' Disconnect and release run on every path because no error can leave the Get.
            COMProv.disconnect()
            COMProv = Nothing
            Err.Clear()
        End Get
    End Property

    Friend ReadOnly Property UserOfDefaultCertificate(ByVal sProvider As String, ByVal CardReader As String) As String
        Get
            On Error Resume Next
            Err.Clear()
            Dim COMProv = CreateObject("SelravioCredentialsDLL.Provider")
            If Err.Number <> 0 Then
                COMProv.disconnect()
                COMProv = Nothing
                Err.Clear()
                COMProv = CreateObject("SelravioCredentials.Provider")
            End If

            ' No default is assigned, so a failed creation or call returns Nothing for this
            ' String.
            UserOfDefaultCertificate = COMProv.UserOfDefaultCertificate(sProvider, CardReader)

            COMProv.disconnect()
            COMProv = Nothing
            Err.Clear()
        End Get
    End Property

    Friend ReadOnly Property UserRole(ByVal xi_strUserName As String, Optional ByVal ServerName As String = "") As Integer
        Get
            On Error Resume Next
            ' -1 is the result whenever creation or the role lookup fails.
            UserRole = -1

            Err.Clear()
            Dim COMProv = CreateObject("SelravioCredentialsDLL.Provider")
            If Err.Number <> 0 Then
                COMProv.disconnect()
                COMProv = Nothing
                Err.Clear()
                COMProv = CreateObject("SelravioCredentials.Provider")
            End If

            UserRole = COMProv.UserRole(xi_strUserName, ServerName)

            COMProv.disconnect()
            COMProv = Nothing
            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Tries up to four provider lookups in turn: reader with admin rights, certificate with admin
    ''' rights, card with admin rights, then the reader again. The ByRef arguments carry the
    ''' provider's outputs back to the caller, and the return value is finally replaced by ReaderNo.
    ''' </summary>
    Friend Function CardWithAdminRights(Optional ByRef IsPKI As Boolean = False, Optional ByRef Username As String = "", _
                            Optional ByRef Certificate = Nothing, Optional ByRef ReaderNo As Integer = -1, _
                            Optional ByRef ReaderName As String = "", Optional ByRef UniqueContainerName As String = "") As Integer
        On Error Resume Next
        Dim cert = Nothing
        CardWithAdminRights = -1

        Err.Clear()
        ' Unlike the other members, this one tries the SelravioCredentials ProgID first and
        ' SelravioCredentialsDLL second.
        Dim COMProv = CreateObject("SelravioCredentials.Provider")
        If Err.Number <> 0 Then
            COMProv.disconnect()
            COMProv = Nothing
            Err.Clear()
            COMProv = CreateObject("SelravioCredentialsDLL.Provider")
        End If
        ' Clears any error left by creation so it is not counted as a failure of the first lookup.
        Err.Clear()

        CardWithAdminRights = COMProv.ReaderWithAdminRights(IsPKI, Username, ReaderNo, ReaderName, UniqueContainerName)

        ' A raised error, an empty user name or a negative result each count as failure and lead
        ' to the certificate lookup.
        If Err.Number <> 0 Or Username = "" Or CardWithAdminRights < 0 Or Err.Number <> 0 Then
            ' ReaderNo is reset to -1 before each retry so a value left by the failed call is not
            ' passed on.
            ReaderNo = -1
            Err.Clear()
            cert = COMProv.CertWithAdminRights(IsPKI, Username, ReaderNo, ReaderName, UniqueContainerName)

            ' The certificate route counts only when the provider reports a PKI card and a user
            ' name. Otherwise the card lookup runs and receives whatever certificate came back.
            If Err.Number <> 0 Or IsPKI = False Or Username = "" Then
                ReaderNo = -1
                Err.Clear()
                CardWithAdminRights = COMProv.CardWithAdminRights(IsPKI, Username, cert, ReaderNo, ReaderName, UniqueContainerName)

                If Err.Number <> 0 Or CardWithAdminRights < 0 Or Username = "" Then 'Some sort of error has occurred or the card does not have admin rights
                    ReaderNo = -1
                    Err.Clear() 'Now try to get the reader with admin rights, some users can't tell us which card by passing in ReaderNo
                    CardWithAdminRights = COMProv.ReaderWithAdminRights(IsPKI, Username, ReaderNo, ReaderName, UniqueContainerName)

                    ' Success here also needs a PKI card and a non-empty container name.
                    If Err.Number = 0 And CardWithAdminRights > -1 And IsPKI = True And UniqueContainerName <> "" Then
                        'Means that the card does not have admin rights but is a PKI card, the user has entered their correct pin
                        Err.Clear()
                        cert = COMProv.ReaderWithAdminRightscert()
                        ' An empty serial number, or an error while reading it, leads to the
                        ' provider's default certificate for the reader name found above.
                        If cert.serialnumber <> "" Then
                            If Err.Number <> 0 Then
                                cert = COMProv.DefaultCertificate("", ReaderName)
                            End If
                        Else
                            cert = COMProv.DefaultCertificate("", ReaderName)
                        End If
                    Else
                        ReaderNo = -1
                    End If
                End If
            End If
        End If

        COMProv.disconnect()
        COMProv = Nothing

        ' The caller gets the reader number, not the provider's return value, so -1 means no
        ' usable reader.
        CardWithAdminRights = ReaderNo
        ' Certificate receives the last certificate the lookups produced, or Nothing if no
        ' certificate lookup ran.
        Certificate = cert
        Err.Clear()
    End Function

    ''' <summary>
    ''' Chooses between PKI and non-PKI validation and then calls the matching provider method. It
    ''' returns False when creation or validation fails.
    ''' </summary>
    Friend Function ValidateCard(ByVal Username As String, ByVal PIN As String, ByVal UserCert As Object, _
                                       ByVal IsPKI As Boolean, ByVal ReaderNo As Long, Optional ByVal ReaderName As String = "", _
                                       Optional ByRef UniqueContainerName As String = "") As Boolean
        On Error Resume Next
        Dim PINOK As Boolean = False
        ValidateCard = False

        Err.Clear()
        Dim COMProv = CreateObject("SelravioCredentialsDLL.Provider")
        If Err.Number <> 0 Then
            COMProv.disconnect()
            COMProv = Nothing
            Err.Clear()
            COMProv = CreateObject("SelravioCredentials.Provider")
        End If
        Err.Clear()

        ' PINOK True means the PKI route is dropped. PKI is kept for a readable, non-empty serial
        ' number. An empty serial switches to non-PKI. An error while reading the serial keeps PKI
        ' only when UniqueContainerName is non-blank.
        If IsPKI = True Then
            If UserCert.serialnumber <> "" Then
                If Err.Number = 0 Then
                    PINOK = False
                Else
                    If Trim(UniqueContainerName) <> "" Then
                        PINOK = False
                    Else
                        PINOK = True
                        IsPKI = False
                    End If
                End If
            Else
                IsPKI = False
                PINOK = True
            End If
        Else
            ' The non-PKI route discards the certificate and clears the ByRef container name,
            ' which the caller sees.
            UserCert = Nothing
            UniqueContainerName = ""
            PINOK = True
        End If
        Err.Clear()

        If IsPKI = True And PINOK = False Then
            Err.Clear()
            If UserCert.serialnumber <> "" Then
                If Err.Number = 0 Then
                    ' Certificate-based validation is tried first. If it raises, the PIN-only PKI
                    ' validation is used instead.
                    ValidateCard = COMProv.ValidateCard(Username, PIN, UserCert, IsPKI, ReaderNo, ReaderName, UniqueContainerName)
                    If Err.Number <> 0 Then ValidateCard = COMProv.Validate_PKICard(Username, PIN, IsPKI, ReaderNo, ReaderName, UniqueContainerName)
                Else
                    ValidateCard = COMProv.Validate_PKICard(Username, PIN, IsPKI, ReaderNo, ReaderName, UniqueContainerName)
                End If
            Else
                ValidateCard = COMProv.Validate_PKICard(Username, PIN, IsPKI, ReaderNo, ReaderName, UniqueContainerName)
            End If
            Err.Clear()
        Else
            UniqueContainerName = ""
            UserCert = Nothing
            ' Non-PKI validation uses only the user name, PIN, reader number and reader name.
            ValidateCard = COMProv.ValidateI2CCard(Username, PIN, ReaderNo, ReaderName)
        End If
        Err.Clear()

        COMProv.disconnect()
        COMProv = Nothing
        Err.Clear()
    End Function

End Module
