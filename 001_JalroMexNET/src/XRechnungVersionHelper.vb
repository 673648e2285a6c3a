' Finds the XRechnung version carried by the invoice XML attached to a PDF.
' XRechnungVersionOfAttachments walks file-name suffixes in priority order and, for each existing
' matching attachment, reads the file and passes its text to XRechnungVersionOfXml, which locates
' the guideline ID and returns its "major.minor" part. Both functions return an empty string
' instead of throwing when nothing is found.
Imports System.Text.RegularExpressions

Module XRechnungVersionHelper

    Friend Function XRechnungVersionOfAttachments(files() As PDF.FileAttachment) As String
        Try
            If files Is Nothing Then Return ""
            ' The order sets priority: the generic ".xml" comes last, so any other XML is tried
            ' only after the specifically named files.
            Dim candidates As String() = {"xrechnung.xml", "factur-x.xml", "zugferd-invoice.xml", ".xml"}
            For Each cand In candidates
                For Each foundFile In files
                    If foundFile.FileCompletePath IsNot Nothing _
                        AndAlso foundFile.FileCompletePath.ToLowerInvariant.EndsWith(cand) _
                        AndAlso IO.File.Exists(foundFile.FileCompletePath) _
                    Then
                        ' Only a non-empty version stops the search, so a non-XRechnung XML lets
                        ' later candidates be tried.
                        ' A file that cannot be read is skipped, so later attachments are still tried.
                        Dim ver As String = ""
                        Try
                            ver = XRechnungVersionOfXml(IO.File.ReadAllText(foundFile.FileCompletePath))
                        Catch ex As Exception
                        End Try
                        If ver <> "" Then Return ver
                    End If
                Next
            Next
        Catch ex As Exception
        End Try
        Return ""
    End Function

    Friend Function XRechnungVersionOfXml(xml As String) As String
        Try
            If xml Is Nothing Then Return ""
            ' Captures the text of the first ID element, with or without a namespace prefix or
            ' attributes, that directly follows the GuidelineSpecifiedDocumentContextParameter
            ' tag.
            Dim m As Match = Regex.Match(xml, "GuidelineSpecifiedDocumentContextParameter\s*>\s*<(?:[A-Za-z0-9_]+:)?ID[^>]*>([^<]+)<", RegexOptions.IgnoreCase)
            If Not m.Success Then Return ""
            Dim id As String = m.Groups(1).Value
            ' One or two digits per part; an ID ending in "xrechnung_3.0" returns "3.0".
            Dim mv As Match = Regex.Match(id, "xrechnung_([0-9]{1,2})\.([0-9]{1,2})", RegexOptions.IgnoreCase)
            If Not mv.Success Then Return ""
            Return mv.Groups(1).Value & "." & mv.Groups(2).Value
        Catch ex As Exception
        End Try
        Return ""
    End Function

End Module
