Imports System.Text
Imports Xunit

Public Class LibraryTests
    Private Const Rdf As String = "<rdf:RDF xmlns:rdf=""http://www.w3.org/1999/02/22-rdf-syntax-ns#""><rdf:Description rdf:about=""""/></rdf:RDF>"
    Private Const Meta As String = "<x:xmpmeta xmlns:x=""adobe:ns:meta/"">" & Rdf & "</x:xmpmeta>"

    Private Shared Function AddZugferd(xmp As String, Optional profile As easyXMP.ZUGFeRDProfile = easyXMP.ZUGFeRDProfile.comfort) As String
        Return Encoding.UTF8.GetString(easyXMP.XMP_AddZUGFeRD(Encoding.UTF8.GetBytes(xmp), profile))
    End Function

    <Fact> Public Sub Xmp_InsertsIntoPacketAndBareElement()
        Dim head As String = "<?xpacket begin="""" id=""W5M0MpCehiHzreSzNTczkc9d""?>" & vbLf
        Dim packet As String = AddZugferd(head & Meta & vbLf & "<?xpacket end=""w""?>", easyXMP.ZUGFeRDProfile.extended)
        Assert.StartsWith(head & Meta.Replace("</rdf:RDF></x:xmpmeta>", ""), packet)
        Assert.EndsWith("</rdf:RDF></x:xmpmeta>" & vbLf & "<?xpacket end=""w""?>", packet)
        Assert.Contains("<zf:ConformanceLevel>EXTENDED</zf:ConformanceLevel>", XDocument.Parse(packet).ToString())
        Assert.Contains("<pdfaSchema:namespaceURI>urn:ferd:pdfa:CrossIndustryDocument:invoice:1p0#<", AddZugferd(Meta))
    End Sub

    <Fact> Public Sub Xmp_Rules()
        Assert.Empty(easyXMP.XMP_AddZUGFeRD(Encoding.UTF8.GetBytes("<x:xmp/>")))
        Dim present As String = AddZugferd(Meta).Replace("CrossIndustryDocument", "crossindustrydocument")
        Assert.Equal(present, AddZugferd(present))
        Dim bag As String = AddZugferd(Rdf.Replace("/></rdf:RDF>", " xmlns:pdfaExtension=""http://www.aiim.org/pdfa/ns/extension/""><pdfaExtension:schemas><rdf:Bag><rdf:li/></rdf:Bag></pdfaExtension:schemas></rdf:Description></rdf:RDF>"))
        ' The schema joins the one existing Bag.
        Assert.Equal(2, XDocument.Parse(bag).Descendants(XName.Get("Bag", "http://www.w3.org/1999/02/22-rdf-syntax-ns#")).Single().Elements().Count())
    End Sub

    <Fact> Public Sub Helpers_Convert()
        Assert.Equal(1.5, PlainHelperThreadSafe.Str2Double("1,5"))
        Assert.Equal("1234.50", PlainHelperThreadSafe.Double2Str(1234.5))
        Assert.Equal("0102", PlainHelperThreadSafe.Base64ToHEX("AQI="))
        Assert.Equal(New Byte() {1, 2}, PlainHelperThreadSafe.Base64ToBA("AQI="))
        Assert.Equal(258L, PlainHelperThreadSafe.Base64ToInteger("AQI="))
        Assert.Equal("900150983CD24FB0D6963F7D28E17F72", PlainHelperThreadSafe.GenerateMD5_HEX("abc"))
        Assert.Equal(3L, PlainHelper.SearchByteArray({1, 2, 1, 2, 3}, {2, 3}))
    End Sub

    <Fact> Public Sub Helpers_Str2DoubleFlagsBadText()
        Dim trouble As Boolean = False
        Assert.Equal(0.0, PlainHelperThreadSafe.Str2Double("1x", trouble))
        Assert.True(trouble)
    End Sub

    <Fact> Public Sub Helpers_RegistryRoundTrip()
        PlainHelperThreadSafe.RegistryRW_STR("HKCU\Software\JalroMexTests\Value") = "abc"
        Assert.Equal("abc", PlainHelperThreadSafe.RegistryRW_STR("HKCU\Software\JalroMexTests\Value"))
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\JalroMexTests")
    End Sub

    <Fact> Public Sub Aes_RoundTripAndWrongPassword()
        Dim enc As String = AESModule.AES_Encrypt("Grüße", "pw")
        Assert.Equal("Grüße", AESModule.AES_Decrypt(enc, "pw"))
        ' A wrong key mostly fails the padding check; it never gives the text back.
        Dim wrong As String = Nothing
        Try
            wrong = AESModule.AES_Decrypt(enc, "other")
        Catch ex As Security.Cryptography.CryptographicException
        End Try
        Assert.NotEqual("Grüße", wrong)
    End Sub

    <Fact> Public Sub ComServer_MissingExportIsFailure()
        ' oleaut32 is not to be had here, so the export cannot be called.
        Assert.False(New RegCOMServer().OaEnablePerUserRegistration())
    End Sub

    <Fact> Public Sub PdfFix_NameTreeInByteOrder()
        ' /AF lacks object 4, so the catalog and its name tree are rewritten; the hex name (FE FF ...)
        ' sorts after "b.xml".
        Dim objs As String() = {"<< /Type /Catalog /Names << /EmbeddedFiles << /Names [ (b.xml) 3 0 R <FEFF03A9> 4 0 R          ] >> >> /AF [ 3 0 R ] >>", Nothing,
            "<< /Type /Filespec /F (b.xml) /UF (b.xml) /AFRelationship /Data /EF << /F 5 0 R >> >>",
            "<< /Type /Filespec /F <FEFF03A9> /UF <FEFF03A9> /AFRelationship /Data /EF << /F 6 0 R >> >>",
            "<< /Length 1 >>" & vbLf & "stream" & vbLf & "x" & vbLf & "endstream", "<< /Length 1 >>" & vbLf & "stream" & vbLf & "y" & vbLf & "endstream"}
        Dim pdf As New StringBuilder("%PDF-1.7" & vbLf)
        Dim xref As New StringBuilder("xref" & vbLf & "0 7" & vbLf & "0000000000 65535 f" & vbLf)
        For n As Integer = 1 To objs.Length
            If objs(n - 1) Is Nothing Then xref.Append("0000000000 00000 f" & vbLf) : Continue For
            xref.Append(pdf.Length.ToString("D10") & " 00000 n" & vbLf)
            pdf.Append(n & " 0 obj" & vbLf & objs(n - 1) & vbLf & "endobj" & vbLf)
        Next
        Dim start As Integer = pdf.Length
        pdf.Append(xref).Append("trailer" & vbLf & "<< /Size 7 /Root 1 0 R >>" & vbLf & "startxref" & vbLf & start & vbLf & "%%EOF" & vbLf)
        Dim repaired As String = Encoding.GetEncoding(28591).GetString(PdfAttachmentFix.RepairBytes(Encoding.GetEncoding(28591).GetBytes(pdf.ToString())))
        Assert.Contains("/Names [ (b.xml) 3 0 R <FEFF03A9> 4 0 R ]", repaired)
        Assert.Contains("/AF [ 3 0 R 4 0 R ]", repaired)
    End Sub
End Class
