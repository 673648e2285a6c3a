' A small working stand-in for the maker's PDF library AloPDFLib, which is not to be had. It holds
' only the members JalroMexNET calls.
Namespace AloPDFLib
    Public Class PDF
        Public Class FileAttachment
            Public FileCompletePath As String
        End Class
    End Class

    Public Class XMP
        ''' <summary>
        ''' Adds ZUGFeRD 1.0 metadata to an x:xmpmeta element, a whole packet or a bare rdf:RDF by
        ''' splicing text in before "&lt;/rdf:RDF&gt;", so every other byte stays as it was. The
        ''' extension schema goes into an existing pdfaExtension:schemas Bag if there is one. Input
        ''' without "&lt;/rdf:RDF&gt;" or already naming urn:ferd: (any case) comes back unchanged.
        ''' ZProfile 0, 1, 2 = BASIC, COMFORT, EXTENDED; VersionSTR "1p0" gives Version 1.0.
        ''' ZugObject is not used.
        ''' </summary>
        Public Shared Function XMP_AddZUGFeRD(ByVal XMPData As Byte(), ByVal ZProfile As Integer, ByVal VersionSTR As String, ByRef ZugObject As Object) As Byte()
            ' Latin-1 maps each byte to one char and back, so indexes are byte offsets.
            Dim Latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)
            Dim s As String = Latin1.GetString(XMPData)
            Dim iEnd As Integer = s.IndexOf("</rdf:RDF>")
            If iEnd < 0 OrElse s.IndexOf("urn:ferd:", StringComparison.OrdinalIgnoreCase) >= 0 Then Return XMPData
            Dim sNS As String = "urn:ferd:pdfa:CrossIndustryDocument:invoice:" & VersionSTR & "#"
            Dim sLi As String = "<rdf:li rdf:parseType=""Resource"" xmlns:pdfaSchema=""http://www.aiim.org/pdfa/ns/schema#"" xmlns:pdfaProperty=""http://www.aiim.org/pdfa/ns/property#"">" & vbLf &
                "<pdfaSchema:schema>ZUGFeRD PDFA Extension Schema</pdfaSchema:schema>" & vbLf &
                "<pdfaSchema:namespaceURI>" & sNS & "</pdfaSchema:namespaceURI>" & vbLf &
                "<pdfaSchema:prefix>zf</pdfaSchema:prefix>" & vbLf & "<pdfaSchema:property><rdf:Seq>" & vbLf
            For Each sProp In {"DocumentFileName|name of the embedded XML invoice file", "DocumentType|kind of document, INVOICE", "Version|version of the ZUGFeRD data", "ConformanceLevel|ZUGFeRD profile of the invoice data"}
                sLi &= "<rdf:li rdf:parseType=""Resource""><pdfaProperty:name>" & Split(sProp, "|")(0) & "</pdfaProperty:name><pdfaProperty:valueType>Text</pdfaProperty:valueType>" &
                    "<pdfaProperty:category>external</pdfaProperty:category><pdfaProperty:description>" & Split(sProp, "|")(1) & "</pdfaProperty:description></rdf:li>" & vbLf
            Next
            sLi &= "</rdf:Seq></pdfaSchema:property>" & vbLf & "</rdf:li>" & vbLf
            Dim sAdd As String = "<rdf:Description rdf:about="""" xmlns:zf=""" & sNS & """>" & vbLf &
                "<zf:DocumentType>INVOICE</zf:DocumentType>" & vbLf &
                "<zf:DocumentFileName>ZUGFeRD-invoice.xml</zf:DocumentFileName>" & vbLf &
                "<zf:Version>" & Replace(VersionSTR, "p", ".") & "</zf:Version>" & vbLf &
                "<zf:ConformanceLevel>" & {"BASIC", "COMFORT", "EXTENDED"}(ZProfile) & "</zf:ConformanceLevel>" & vbLf &
                "</rdf:Description>" & vbLf
            Dim iBag As Integer = s.IndexOf("<pdfaExtension:schemas")
            If iBag < 0 Then
                sAdd &= "<rdf:Description rdf:about="""" xmlns:pdfaExtension=""http://www.aiim.org/pdfa/ns/extension/"">" & vbLf &
                    "<pdfaExtension:schemas><rdf:Bag>" & vbLf & sLi & "</rdf:Bag></pdfaExtension:schemas>" & vbLf & "</rdf:Description>" & vbLf
            Else
                ' Right after the Bag's start tag, so the one Bag gets another schema.
                iBag = s.IndexOf(">", s.IndexOf("<rdf:Bag", iBag)) + 1
                s = s.Insert(iBag, vbLf & sLi)
                iEnd += sLi.Length + 1
            End If
            Return Latin1.GetBytes(s.Insert(iEnd, sAdd))
        End Function
    End Class
End Namespace
