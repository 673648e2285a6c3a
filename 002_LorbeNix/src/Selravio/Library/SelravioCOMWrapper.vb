' Wraps a late-bound COM credentials provider for admin-rights and role lookups,
' default-certificate lookup and smart-card validation. Each member creates its own provider with
' CreateObject, trying one ProgID and then the other if creation raises an error. It then calls
' one or more provider methods and disconnects and releases the provider before returning. Every
' member runs under On Error Resume Next, so failures never propagate: results fall back to their
' initial values such as False, -1 or Nothing.
Imports LorbeNix
Namespace Global.Selravio.Library
Module SelravioCOMWrapper

    Public UserName As String = ""

    Public PIN_pass As String = ""

#Region " HELPER FUNCTIONS "

    Friend ReadOnly Property UserHasAdminRighs(ByVal xi_strUserName As String, Optional ByVal ServerName As String = "") As Boolean
        Get
            ' If neither provider can be created, the call below raises an error that is
            ' swallowed, so fAdmin stays False.
            On Error Resume Next
            Dim MyProvider As Object
            Dim fAdmin As Boolean = False

            Err.Clear()
            MyProvider = CreateObject("SelravioCredentialsDLL.Provider")
            ' A failed first CreateObject leaves MyProvider as Nothing, so the disconnect call
            ' here also errors silently before the second ProgID is tried.
            If Err.Number Then
                MyProvider.disconnect
                MyProvider = Nothing
                Err.Clear()
                MyProvider = CreateObject("SelravioCredentials.Provider")
            End If

            fAdmin = MyProvider.UserHasAdminRighs(xi_strUserName, ServerName)
            MyProvider.disconnect
            MyProvider = Nothing

            Err.Clear()
            Return (fAdmin)
        End Get
    End Property

    Friend ReadOnly Property UserOfDefaultCertificate(ByVal sProvider As String, ByVal CardReader As String) As String
        Get
            On Error Resume Next
            Dim MyProvider As Object

            Err.Clear()
            MyProvider = CreateObject("SelravioCredentialsDLL.Provider")
            If Err.Number Then
                MyProvider.disconnect
                MyProvider = Nothing
                Err.Clear()
                MyProvider = CreateObject("SelravioCredentials.Provider")
            End If

            ' -----> get default certificate
            Dim s As String = MyProvider.UserOfDefaultCertificate(sProvider, CardReader)
            ' ------------------------------
            MyProvider.disconnect
            MyProvider = Nothing

            Err.Clear()
            ' If the provider call fails, s is never assigned, so Nothing is returned rather than
            ' an empty string.
            Return (s)
        End Get
    End Property

    Friend ReadOnly Property UserRole(ByVal xi_strUserName As String, Optional ByVal ServerName As String = "") As Integer
        Get
            On Error Resume Next
            Dim MyProvider As Object
            ' -1 is returned as the role when the provider cannot be created or the lookup fails.
            Dim iRole As Integer = -1

            Err.Clear()
            MyProvider = CreateObject("SelravioCredentialsDLL.Provider")
            If Err.Number Then
                MyProvider.disconnect
                MyProvider = Nothing
                Err.Clear()
                MyProvider = CreateObject("SelravioCredentials.Provider")
            End If

            iRole = MyProvider.UserRole(xi_strUserName, ServerName)
            MyProvider.disconnect
            MyProvider = Nothing

            Err.Clear()
            Return (iRole)
        End Get
    End Property

    ''' <summary>
    ''' Returns the reader number and fills the ByRef arguments from a chain of provider lookups,
    ''' trying reader, certificate and card lookups in turn until one yields a user and reader.
    ''' Unlike the other members, it tries the SelravioCredentials ProgID first.
    ''' </summary>
    Friend Function CardWithAdminRights(Optional ByRef IsPKI As Boolean = False, Optional ByRef Username As String = "", _
                                        Optional ByRef Certificate As Object = Nothing, Optional ByRef ReaderNo As Integer = -1, _
                                        Optional ByRef ReaderName As String = "", Optional ByRef UniqueContainerName As String = "") As Integer

        On Error Resume Next
        Dim Reader_No As Integer
        Dim cert As Object = Nothing
        Dim MyProvider As Object = Nothing
        Reader_No = -1
        Err.Clear()


        MyProvider = CreateObject("SelravioCredentials.Provider")
        If Err.Number Then
            MyProvider.disconnect
            MyProvider = Nothing
            Err.Clear()
            MyProvider = CreateObject("SelravioCredentialsDLL.Provider")
        End If
        Err.Clear()

        ' The provider fills the ByRef outputs, and Reader_No holds the return value used only to
        ' decide whether to fall through.
        Reader_No = MyProvider.ReaderWithAdminRights(IsPKI, Username, ReaderNo, ReaderName, UniqueContainerName)
        If Err.Number <> 0 Or Username = "" Or Reader_No < 0 Or Err.Number <> 0 Then
            ReaderNo = -1
            Err.Clear()

            ' A certificate lookup is tried next, and the chain continues if it errors, reports
            ' non-PKI or yields no user.
            cert = MyProvider.CertWithAdminRights(IsPKI, Username, ReaderNo, ReaderName, UniqueContainerName)
            If Err.Number <> 0 Or Not IsPKI Or Username = "" Then
                ReaderNo = -1
                Err.Clear()
                Reader_No = MyProvider.CardWithAdminRights(IsPKI, Username, cert, ReaderNo, ReaderName, UniqueContainerName)

                If (Err.Number <> 0) Or Reader_No < 0 Or Username = "" Then
                    ReaderNo = -1
                    Err.Clear()
                    ' The reader lookup is repeated, and a certificate is fetched only for a PKI
                    ' result that has a container name. Otherwise the returned reader number is
                    ' forced to -1.
                    Reader_No = MyProvider.ReaderWithAdminRights(IsPKI, Username, ReaderNo, ReaderName, UniqueContainerName)
                    If IsPKI And Err.Number = 0 And Reader_No > -1 And Not UniqueContainerName = "" Then
                        Err.Clear()
                        cert = MyProvider.ReaderWithAdminRightscert
                        If Not cert.serialnumber = "" Then
                            ' Standard-Zertifikat suchen
                            If Err.Number Then
                                ' Reached when reading the serial number raised an error, so the
                                ' reader's default certificate is used instead.
                                cert = MyProvider.DefaultCertificate("", ReaderName)
                            End If
                            ' -----------------------------             
                        Else
                            ' An empty serial number also falls back to the reader's default
                            ' certificate.
                            cert = MyProvider.DefaultCertificate("", ReaderName)
                        End If
                    Else
                        ReaderNo = -1
                    End If
                End If
            End If
        End If
        MyProvider.disconnect
        MyProvider = Nothing

        ' The result is the ByRef ReaderNo as last written by the provider, or -1 where a branch
        ' reset it, not Reader_No.
        CardWithAdminRights = ReaderNo
        Certificate = cert

        Err.Clear()

    End Function

    ''' <summary>
    ''' Chooses PKI or non-PKI validation from the certificate state, then asks the provider to
    ''' check the PIN.
    ''' </summary>
    Friend Function ValidateCard(ByVal Username As String, ByVal PIN As String, ByVal UserCert As Object, ByVal IsPKI As Boolean, ByVal ReaderNo As Long, _
                                 Optional ByVal ReaderName As String = "", Optional ByRef UniqueContainerName As String = "") As Boolean
        On Error Resume Next
        Dim MyProvider As Object
        ' True means the PKI path is skipped: the name does not reflect a PIN check.
        Dim PINOK As Boolean
        Dim fOK As Boolean = False

        Err.Clear()
        PINOK = False

        MyProvider = CreateObject("SelravioCredentialsDLL.Provider")
        If Err.Number Then
            MyProvider.disconnect
            MyProvider = Nothing
            Err.Clear()
            MyProvider = CreateObject("SelravioCredentials.Provider")
        End If

        Err.Clear()
        ' A readable, non-empty serial keeps PKI. If reading the serial errors, PKI is kept only
        ' when a container name exists. An empty serial drops to non-PKI.
        If IsPKI Then
            If Not UserCert.serialnumber = "" Then
                If Err.Number = 0 Then
                    PINOK = False
                ElseIf Not Trim(UniqueContainerName) = "" Then
                    PINOK = False
                Else
                    PINOK = True
                    IsPKI = False
                End If
            Else
                IsPKI = False
                PINOK = True
            End If
        Else
            UserCert = Nothing
            ' UniqueContainerName is ByRef, so the caller also sees it cleared.
            UniqueContainerName = ""
            PINOK = True
        End If
        Err.Clear()

        If IsPKI And Not PINOK Then
            Err.Clear()
            If Not UserCert.serialnumber = "" Then
                If Err.Number = 0 Then
                    ' If certificate-based validation raises an error, the container-based
                    ' Validate_PKICard call is tried instead.
                    fOK = MyProvider.ValidateCard(Username, PIN, UserCert, IsPKI, ReaderNo, ReaderName, UniqueContainerName)
                    If Err.Number Then
                        fOK = MyProvider.Validate_PKICard(Username, PIN, IsPKI, ReaderNo, ReaderName, UniqueContainerName)
                    End If
                Else
                    fOK = MyProvider.Validate_PKICard(Username, PIN, IsPKI, ReaderNo, ReaderName, UniqueContainerName)
                End If
            Else
                fOK = MyProvider.Validate_PKICard(Username, PIN, IsPKI, ReaderNo, ReaderName, UniqueContainerName)
            End If
            Err.Clear()
        Else
            UniqueContainerName = ""
            UserCert = Nothing
            ' Non-PKI cards are checked by user name, PIN and reader only.
            fOK = MyProvider.ValidateI2CCard(Username, PIN, ReaderNo, ReaderName)
        End If
        Err.Clear()
        MyProvider.disconnect
        MyProvider = Nothing

        Err.Clear()
        ' False is returned whenever provider creation or validation fails.
        Return (fOK)
    End Function
#End Region
End Module
End Namespace
