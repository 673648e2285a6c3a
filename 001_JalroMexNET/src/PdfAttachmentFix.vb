Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Post-processing fix for attachment related validation errors of libpdf.
''' 
''' libpdf leaves some constructs that are structurally consistent (parsers
''' don't complain) but violate the semantic rules of various
''' validators (PDF/A-3 / ZUGFeRD). This class repairs
''' them in place after saving, by rewriting existing dictionaries with
''' whitespace filler so the file length and every byte offset stay valid.
''' </summary>
Friend NotInheritable Class PdfAttachmentFix

    Private Sub New()
        ' no instances - only the shared Repair(path) entry point
    End Sub

    ''' <summary>
    ''' -1 marks a length or size that could not be determined, and an empty string marks an
    ''' entry that is absent.
    ''' </summary>
    Private Class FileSpecInfo
        Public ObjNum As Integer = 0
        Public FileName As String = ""
        Public Relationship As String = ""
        Public DescRaw As String = ""
        Public EFFRef As String = ""
        Public EFUFRef As String = ""
        Public StreamLength As Long = -1
        Public ParamSize As Long = -1
    End Class

    ''' <summary>
    ''' Group 1 is the key, either a literal string with backslash escapes or a hex string;
    ''' groups 2 and 3 are the object and generation numbers. For example, "(factur-x.xml) 12 0
    ''' R" gives 12 and 0.
    ''' </summary>
    Private Const NamePairPattern As String = "(\((?:\\.|[^\\)])*\)|<[0-9A-Fa-f\s]*>)\s*(\d+)\s+(\d+)\s+R"
    Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)


    ''' <summary>
    ''' Returns True only when the file was actually replaced with a repaired copy; any failure
    ''' or unsupported layout returns False.
    ''' </summary>
    Friend Shared Function Repair(PdfPath As String) As Boolean
        Repair = False
        Try
            If PdfPath Is Nothing Then
                Return False
            ElseIf Not File.Exists(PdfPath) Then
                Return False
            End If

            Dim data As Byte() = File.ReadAllBytes(PdfPath)
            Dim repaired As Byte() = RepairBytes(data)
            ' The replacement is written only if it has exactly the original length, which
            ' preserves every offset.
            If repaired IsNot Nothing AndAlso repaired.Length = data.Length Then
                ' The original file is overwritten only after the full result has been written
                ' to a temporary file and its size checked.
                Dim tmp As String = PdfPath & ".affix.tmp"
                File.WriteAllBytes(tmp, repaired)

                If File.Exists(tmp) Then
                    If New FileInfo(tmp).Length = repaired.Length Then
                        File.Copy(tmp, PdfPath, True)
                        Repair = True
                    End If
                    File.Delete(tmp)
                End If
            End If
        Catch ex As Exception
            ' errors must never interrupt the caller: just do our best effort
            Repair = False
        End Try
        ' Removes a leftover temporary file, also after an exception in the block above.
        Try
            If PdfPath IsNot Nothing Then
                If File.Exists(PdfPath & ".affix.tmp") Then
                    File.Delete(PdfPath & ".affix.tmp")
                End If
            End If
        Catch ex As Exception
        End Try
    End Function


    ''' <summary>
    ''' Returns the patched bytes, always the same length as the input, or Nothing when the
    ''' layout is unsupported or nothing needs changing.
    ''' </summary>
    Friend Shared Function RepairBytes(data As Byte()) As Byte()
        RepairBytes = Nothing
        Try
            If data Is Nothing Then
                Return Nothing
            ElseIf data.Length < 100 Then
                Return Nothing
            End If

            Dim s As String
            ' Latin-1 maps each byte to exactly one char and back, so string indices equal
            ' byte offsets. The xref offsets and the patch positions rely on that 1:1 mapping.
            s = Latin1.GetString(data)
            Dim offsets As New Dictionary(Of Integer, Long)
            Dim trailer As String = ""

            Dim idx As Integer
            idx = s.LastIndexOf("startxref")
            If idx < 0 Then
                Return Nothing ' "ERR: no xref section found"
            End If
            Dim mStart As Match = Regex.Match(s.Substring(idx), "^startxref\s+(\d+)")
            If Not mStart.Success Then
                Return Nothing
            End If
            Dim sectionOff As Long = CLng(mStart.Groups(1).Value)
            Dim i As Integer = 0
            ' The limit of 50 sections stops a /Prev chain that points back into itself. An
            ' offset of 0 or a trailer without /Prev ends the walk.
            Do While (sectionOff > 0 And i < 50) ' iterate previous xref sections
                i += 1
                If sectionOff >= s.Length Then
                    Return Nothing
                End If
                Dim sec As String = s.Substring(CInt(sectionOff))
                ' Only classic "xref" tables are supported. An offset that points anywhere
                ' else, such as a cross-reference stream, aborts the repair.
                If Not sec.StartsWith("xref") Then
                    Return Nothing ' "ERR: xref stream directory in trailer detected"
                End If
                Dim t As Integer = sec.IndexOf("trailer")
                If t < 0 Then
                    Return Nothing
                End If
                ' Parse the xref subsections
                Dim lines As String() = sec.Substring(4, t - 4).Split(New Char() {CChar(vbCr), CChar(vbLf)}, StringSplitOptions.RemoveEmptyEntries)
                Dim ob As Integer = 0
                For l As Integer = 0 To lines.Length - 1
                    Dim ln As String = lines(l).Trim()
                    If ln = "" Then
                        Continue For
                    End If
                    Dim q As String() = ln.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    If q.Length = 2 Then
                        ' A two-token line is a subsection header "first count"; the following
                        ' entries number objects upward from "first".
                        ob = CInt(q(0))
                    ElseIf q.Length = 3 Then
                        If q(2) = "n" Then
                            ' Sections are walked from newest to oldest, so the first offset
                            ' seen for an object wins and older sections never overwrite it.
                            If Not offsets.ContainsKey(ob) Then
                                offsets(ob) = CLng(q(0))
                            End If
                        Else
                            If Not offsets.ContainsKey(ob) Then
                                ' A free entry is stored as -1 so that an older section cannot
                                ' revive a stale offset. GetObjectDict treats -1 as
                                ' unresolvable.
                                offsets(ob) = -1
                            End If
                        End If
                        ob += 1
                    Else
                        ' Any line that is neither a two-token header nor a three-token entry
                        ' means an unreadable table.
                        Return Nothing ' "ERR: Malformed offset/count line within xref section detected"
                    End If
                Next

                Dim dict As String = ReadDict(sec, t + "trailer".Length)
                If dict = "" Then
                    Return Nothing ' "ERR: Malformed trailer section detected"
                End If
                ' The first trailer read belongs to the newest section, so its /Root and
                ' /Encrypt entries are the ones checked.
                If trailer = "" Then trailer = dict ' the most recent trailer is the most accurate one
                Dim pr As Match = Regex.Match(dict, "/Prev\s+(\d+)")
                If pr.Success Then
                    sectionOff = CLng(pr.Groups(1).Value)
                Else
                    sectionOff = 0
                End If
            Loop

            ' Encrypted strings cannot be read or rewritten as plain text, so encrypted files
            ' are left untouched.
            If trailer.Contains("/Encrypt") Then
                Return Nothing ' "ERR: Encryption / permission protection detected"
            End If
            If trailer.Contains("/XRefStm") Then
                Return Nothing ' "ERR: xref stream directory in trailer detected"
            ElseIf s.Contains("/ObjStm") Then
                Return Nothing ' "ERR: object stream definition detected"
            End If

            Dim rootMatch As Match = Regex.Match(trailer, "/Root\s+(\d+)\s+(\d+)\s+R")
            If Not rootMatch.Success Then
                Return Nothing ' "ERR: broken link chain in trailer detected"
            End If
            Dim catalogNum As Integer = CInt(rootMatch.Groups(1).Value)

            Dim catPos As Integer = 0
            Dim catLen As Integer = 0
            Dim catDict As String = GetObjectDict(s, offsets, catalogNum, catPos, catLen)
            If catDict = "" Then
                Return Nothing ' "ERR: catalog object not found or not resolvable (e.g. encrypted)"
            End If

            ' locate Names (direct or indirect)
            Dim namesNum As Integer = -1
            ' Matches an indirect "/Names N 0 R"; otherwise /Names is read as an inline
            ' dictionary.
            Dim nMatch As Match = Regex.Match(catDict, "/Names\s*(\d+)\s+\d+\s+R")
            Dim namesDict As String = ""
            Dim namesPos As Integer = 0
            Dim namesLen As Integer = 0
            If nMatch.Success Then
                namesNum = CInt(nMatch.Groups(1).Value)
                namesDict = GetObjectDict(s, offsets, namesNum, namesPos, namesLen)
            Else
                Dim p As Integer = IndexOfKey(catDict, "/Names")
                If p >= 0 Then
                    namesDict = ReadDict(catDict, p + "/Names".Length)
                End If
            End If

            ' locate EmbeddedFiles (direct or indirect, inside Names)
            Dim efNum As Integer = -1
            Dim efDict As String = ""
            Dim efPos As Integer = 0
            Dim efLen As Integer = 0
            If namesDict <> "" Then
                Dim fMatch As Match = Regex.Match(namesDict, "/EmbeddedFiles\s*(\d+)\s+\d+\s+R")
                If fMatch.Success Then
                    efNum = CInt(fMatch.Groups(1).Value)
                    efDict = GetObjectDict(s, offsets, efNum, efPos, efLen)
                Else
                    Dim p As Integer = IndexOfKey(namesDict, "/EmbeddedFiles")
                    If p >= 0 Then
                        efDict = ReadDict(namesDict, p + "/EmbeddedFiles".Length)
                    End If
                End If
            End If

            ' The name tree root must be flat
            If efDict.Contains("/Kids") Then
                Return Nothing ' "ERR: large embedded file structure (multiple leafes) detected or name tree too complex"
            End If

            ' catalog /AF
            Dim afrelations As New List(Of Integer)
            ' [^\]]* stops at the first closing bracket, so only flat arrays of references are
            ' captured.
            Dim afaMatch As Match = Regex.Match(catDict, "/AF\s*\[([^\]]*)\]")
            If afaMatch.Success Then
                For Each r As Match In Regex.Matches(afaMatch.Groups(1).Value, "(\d+)\s+(\d+)\s+R")
                    ' Group 2 is the generation number. Only generation 0 is accepted because
                    ' the rebuilt /AF array always writes "N 0 R".
                    If r.Groups(2).Value <> "0" Then
                        Return Nothing ' "ERR: indirect reference within global /AF array detected"
                    End If
                    afrelations.Add(CInt(r.Groups(1).Value))
                Next
            ElseIf IndexOfKey(catDict, "/AF") >= 0 Then
                Return Nothing ' "ERR: indirect or unexpected /AF in doc catalog detected"
            End If

            ' The EmbeddedFiles name tree: every value is a direct Filespec number
            Dim embeddedNums As New List(Of Integer)
            Dim namesTreeStr As String = ""
            If efDict <> "" Then
                Dim nKey As Integer = IndexOfKey(efDict, "/Names")
                If nKey >= 0 Then
                    Dim bracket As Integer = efDict.IndexOf("[", nKey)
                    If bracket < 0 Then
                        Return Nothing ' "ERR: malformed embedded name tree detected"
                    End If
                    Dim arrEnd As Integer = FindArrayEnd(efDict, bracket)
                    If arrEnd < 0 Then
                        Return Nothing ' "ERR: malformed embedded name tree detected"
                    End If
                    namesTreeStr = efDict.Substring(bracket, arrEnd - bracket + 1)
                    ' Every recognised name/reference pair is blanked out of the array body.
                    ' Anything left that is not whitespace is an entry of an unknown form, and
                    ' the tree is then not touched.
                    Dim treeDirect As String = namesTreeStr.Substring(1, namesTreeStr.Length - 2)
                    For Each nr As Match In Regex.Matches(namesTreeStr, NamePairPattern)
                        ' Only generation 0 is accepted, as the rebuilt tree writes "N 0 R".
                        If nr.Groups(3).Value <> "0" Then
                            Return Nothing ' "ERR: malformed embedded name tree detected"
                        End If
                        embeddedNums.Add(CInt(nr.Groups(2).Value))
                        treeDirect = treeDirect.Replace(nr.Value, " ")
                    Next
                    If treeDirect.Trim() <> "" Then
                        Return Nothing ' "ERR: malformed embedded name tree detected" - unexpected entries in Names tree array
                    End If
                End If
            End If

            If afrelations.Count = 0 And embeddedNums.Count = 0 Then
                ' nothing to do
                Return Nothing ' "ERR: no embedded files or catalog attachment entries detected"
            End If

            ' ---------------------------------------------------------------- now we do the business:
            ' Even if a file is referenced twice (/AF and name tree) only one Filespec must exist
            ' This Filespec object is taken as THE one and the other is eventually a no_longer_exists 

            ' ------------------------------------------- Phase 1: parse all Filespec objects
            Dim fileSpecByNum As New Dictionary(Of Integer, FileSpecInfo)
            Dim orderedNums As New List(Of Integer)
            ' /AF entries come first, then the name tree. This order fixes the group order and
            ' which candidate with a relationship is taken first.
            orderedNums.AddRange(afrelations)
            orderedNums.AddRange(embeddedNums)
            For Each num As Integer In orderedNums
                ' An object listed in both /AF and the name tree is parsed only once.
                If fileSpecByNum.ContainsKey(num) Then
                    Continue For
                End If
                Dim pos As Integer = 0
                Dim len As Integer = 0
                Dim d As String = GetObjectDict(s, offsets, num, pos, len)
                If d = "" Then
                    Return Nothing ' "ERR: unresolvable or encrypted Filespec object reference"
                End If
                If Not d.Contains("/Filespec") Then
                    Return Nothing ' "ERR: unexpected object not being a Filespec detected"
                End If

                Dim fs As New FileSpecInfo()
                fs.ObjNum = num
                ' /UF is preferred; /F is only the fallback name.
                Dim fn As String = ReadStringValue(d, "/UF")
                If fn = "" Then
                    fn = ReadStringValue(d, "/F") ' Fallback where only /F exists
                End If
                ' Any path part is dropped, so "dir/factur-x.xml" and "factur-x.xml" fall into
                ' the same group.
                fs.FileName = BaseName(fn)

                Dim ar As Match = Regex.Match(d, "/AFRelationship\s*/([A-Za-z]+)")
                If ar.Success Then
                    fs.Relationship = ar.Groups(1).Value
                End If
                fs.DescRaw = ReadRawStringToken(d, "/Desc")

                Dim eIdx As Integer = IndexOfKey(d, "/EF")
                If eIdx < 0 Then
                    Return Nothing ' "ERR: unexpected EF missing in Filespec detected"
                End If
                Dim efDict2 As String = ReadDict(d, eIdx + "/EF".Length)
                ' Only generation 0 references are captured. The text is kept verbatim as "N 0
                ' R" and written back unchanged.
                Dim fRef As Match = Regex.Match(efDict2, "/F\s+(\d+\s+0\s+R)")
                If fRef.Success Then
                    fs.EFFRef = fRef.Groups(1).Value
                End If
                Dim ufRef As Match = Regex.Match(efDict2, "/UF\s+(\d+\s+0\s+R)")
                If ufRef.Success Then
                    fs.EFUFRef = ufRef.Groups(1).Value
                End If
                If fs.EFFRef = "" Then
                    Return Nothing ' "ERR: unexpected EF/F missing in Filespec detected"
                End If
                fs.StreamLength = GetStreamLength(s, offsets, CInt(fs.EFFRef.Split(New Char() {" "c})(0)))
                fs.ParamSize = GetParamSize(s, offsets, CInt(fs.EFFRef.Split(New Char() {" "c})(0)))
                fileSpecByNum(num) = fs
            Next

            ' --------------------------------------- Phase 2: group by name and resolve duplicates
            Dim groups As New Dictionary(Of String, List(Of FileSpecInfo))
            Dim groupOrder As New List(Of String)
            For Each num As Integer In orderedNums
                Dim fs As FileSpecInfo = fileSpecByNum(num)
                ' Grouping ignores case, so "Factur-X.xml" and "factur-x.xml" are treated as
                ' one attachment.
                Dim lname As String = fs.FileName.ToLowerInvariant()
                ' Name of a Filespec must exist
                If lname = "" Then
                    Return Nothing ' "ERR: unexpected empty Filespec name detected"
                End If
                If Not groups.ContainsKey(lname) Then
                    groups(lname) = New List(Of FileSpecInfo)
                    groupOrder.Add(lname)
                End If
                ' Contains compares by reference. Each object number has exactly one
                ' FileSpecInfo instance, so a number that is listed twice is added once.
                If Not groups(lname).Contains(fs) Then
                    groups(lname).Add(fs)
                End If
            Next

            Dim canonicalByName As New Dictionary(Of String, FileSpecInfo)
            Dim patches As New List(Of KeyValuePair(Of Integer, String))
            Dim rewriteCatalog As Boolean = False

            For Each lname As String In groupOrder
                Dim candidates As List(Of FileSpecInfo) = groups(lname)

                ' Find canonical = the one with a stream, preferring an entry of the embedded file list
                Dim nameFs As FileSpecInfo = Nothing
                Dim relFs As FileSpecInfo = Nothing
                For Each cand As FileSpecInfo In candidates
                    ' A length of 0 or -1 counts as no content; such a candidate can only be
                    ' merged into one that has a stream.
                    If cand.StreamLength > 0 Then
                        If nameFs Is Nothing Then
                            nameFs = cand
                        End If
                        ' Among candidates with content, one listed in the EmbeddedFiles tree
                        ' beats one found only in /AF. nameFs is already set at this point, so
                        ' its ObjNum is available.
                        If embeddedNums.Contains(cand.ObjNum) And Not embeddedNums.Contains(nameFs.ObjNum) Then
                            nameFs = cand
                        End If
                    End If
                    ' The first candidate in /AF-then-tree order that has any /AFRelationship
                    ' supplies the relationship, even if it has no stream.
                    If Not cand.Relationship = "" And relFs Is Nothing Then
                        relFs = cand
                    End If
                Next
                If nameFs Is Nothing Then
                    Return Nothing ' "ERR: multiple or invalid Filespec definitions detected"
                End If

                ' Check for ambiguous candidates (stream/paramsize check)
                Dim streamCount As Integer = 0
                For Each cand As FileSpecInfo In candidates
                    If cand.StreamLength > 0 Then streamCount += 1
                Next
                ' Two candidates with non-empty streams under one name cannot be merged
                ' without dropping data, so the file is left untouched.
                If streamCount > 1 Then
                    Return Nothing ' "ERR: ambiguous file that has multiple streams detected"
                End If

                For Each cand As FileSpecInfo In candidates
                    ' A Params/Size of -1 means unknown and is not compared; two known sizes
                    ' that differ mean different files under the same name.
                    If cand IsNot nameFs AndAlso cand.ParamSize >= 0 AndAlso nameFs.ParamSize >= 0 AndAlso cand.ParamSize <> nameFs.ParamSize Then
                        Return Nothing ' "ERR: multiple different file definitions of the same attachment name detected"
                    End If
                Next

                canonicalByName(lname) = nameFs

                ' Create new Filespec
                Dim relationship As String = nameFs.Relationship
                If relFs IsNot Nothing Then
                    relationship = relFs.Relationship
                End If
                If relationship = "" Then
                    ' acquire a default relationship
                    If IsInvoiceName(lname) Then
                        relationship = "Alternative"
                    Else
                        relationship = "Unspecified"
                    End If
                End If
                Dim descriptionRaw As String = nameFs.DescRaw
                If relFs IsNot Nothing AndAlso relFs.DescRaw <> "" Then
                    descriptionRaw = relFs.DescRaw
                End If
                ' Only the three invoice file names get a default description. Any other
                ' attachment without /Desc is written without one.
                If descriptionRaw = "" Then
                    ' Acquire a fitting default description
                    If lname = "xrechnung.xml" Then
                        descriptionRaw = "(XRechnung Rechnung)"
                    End If
                    If lname = "factur-x.xml" Or lname = "zugferd-invoice.xml" Then
                        descriptionRaw = "(Factur-x Rechnung)"
                    End If
                End If

                Dim objStart As Integer = 0 ' Location
                Dim objLen As Integer = 0

                Dim nameFsDict As String = GetObjectDict(s, offsets, nameFs.ObjNum, objStart, objLen)
                Dim stringF As String = ReadStringValue(nameFsDict, "/F")
                Dim stringUF As String = ReadStringValue(nameFsDict, "/UF")
                ' The Filespec is rewritten only when duplicates are merged, the relationship
                ' is missing, or /F or /UF still contains a path.
                If candidates.Count > 1 Or nameFs.Relationship = "" Or stringF <> BaseName(stringF) Or stringUF <> BaseName(stringUF) Then

                    ' Bare LF line ends keep the new dictionary as short as possible, leaving
                    ' more room inside the old length.
                    Dim eol As String = vbLf
                    Dim sb As New StringBuilder()
                    sb.Append("<<" & eol & "/Type /Filespec" & eol)
                    sb.Append("/AFRelationship /" & relationship & eol)
                    If descriptionRaw <> "" Then
                        sb.Append("/Desc " & descriptionRaw & eol)
                    End If
                    Dim pdfName As String = PdfString(nameFs.FileName)
                    sb.Append("/UF " & pdfName & eol)
                    sb.Append("/F " & pdfName & eol)
                    sb.Append("/EF <<" & eol & "/F " & nameFs.EFFRef & eol)
                    If nameFs.EFUFRef <> "" Then
                        sb.Append("/UF " & nameFs.EFUFRef & eol)
                    End If
                    sb.Append(">>" & eol & ">>")

                    Dim replace As String = sb.ToString()
                    ' The new dictionary must fit into the old one's bytes. For example, a
                    ' 300-byte slot cannot take a 320-byte replacement.
                    If replace.Length > objLen Then
                        Return Nothing ' "ERR: increased file size detected after replacement of Filespec definition"
                    End If

                    ' The replacement is padded with spaces to exactly objLen, so every byte
                    ' after it keeps its offset and the xref table stays valid. For example,
                    ' objLen 300 and a 240-character dictionary give 60 trailing spaces.
                    patches.Add(New KeyValuePair(Of Integer, String)(objStart, replace & New String(" "c, objLen - replace.Length)))

                End If
                If candidates.Count > 1 Then
                    rewriteCatalog = True
                End If
            Next

            ' The new /AF lists the canonical Filespec of every existing /AF entry in its old
            ' order, then every remaining group. For example, /AF [7 0 R] plus a tree entry 9
            ' for the same name, where only 9 has a stream, gives /AF [9 0 R].
            Dim repairedAfOrd As New List(Of Integer)
            ' canonical Filespecs beginning with the catalog /AF, then the EmbeddedFiles
            For Each afNum As Integer In afrelations
                Dim fc As FileSpecInfo = canonicalByName(fileSpecByNum(afNum).FileName.ToLowerInvariant())
                If Not repairedAfOrd.Contains(fc.ObjNum) Then
                    repairedAfOrd.Add(fc.ObjNum)
                End If
            Next
            For Each lname As String In groupOrder
                If Not repairedAfOrd.Contains(canonicalByName(lname).ObjNum) Then
                    repairedAfOrd.Add(canonicalByName(lname).ObjNum)
                End If
            Next
            ' The /AF array counts as unchanged only if the same numbers appear in the same
            ' order.
            Dim afOrderUnchanged As Boolean = (repairedAfOrd.Count = afrelations.Count)
            If afOrderUnchanged Then
                ' equal count
                For i = 0 To repairedAfOrd.Count - 1
                    If repairedAfOrd(i) <> afrelations(i) Then afOrderUnchanged = False
                Next
            End If
            If Not afOrderUnchanged Then rewriteCatalog = True

            Dim repairedNamesTree As String = namesTreeStr
            If namesTreeStr <> "" Then
                Dim sb As New StringBuilder()
                sb.Append("[ ")
                Dim usedNameTreeItems As New List(Of Integer)
                Dim nameTreeMatches As MatchCollection = Regex.Matches(namesTreeStr, NamePairPattern)
                Dim newTreeFilesNames As New List(Of String)
                Dim namesTreeFileNamesByPdfName As New Dictionary(Of String, String)
                For Each m As Match In nameTreeMatches
                    Dim numEmbedded As Integer = CInt(m.Groups(2).Value)
                    Dim canonical As FileSpecInfo = canonicalByName(fileSpecByNum(numEmbedded).FileName.ToLowerInvariant())
                    If Not usedNameTreeItems.Contains(canonical.ObjNum) Then
                        usedNameTreeItems.Add(canonical.ObjNum)
                        ' the byte sequence in the pdf file: FE FF, then BIGENDIAN UNICODE (UTF-16 BE), each byte encoded as Latin1 character in the string
                        Dim nameTreeString As String = ChrW(&HFE) & ChrW(&HFF) & Latin1.GetString(Encoding.BigEndianUnicode.GetBytes(canonical.FileName))
                        ' A name written as a literal string sorts by its own Latin-1 chars,
                        ' which are the same bytes as the written string.
                        If PdfString(canonical.FileName).StartsWith("(") Then
                            nameTreeString = canonical.FileName ' As Latin Char otherwise
                        End If
                        ' Two canonical Filespecs producing the same key would give a tree
                        ' with duplicate keys, so the repair is abandoned.
                        If namesTreeFileNamesByPdfName.ContainsKey(nameTreeString) Then
                            Return Nothing ' "ERR: conflicting parallel names (UTF-8 translation accidents) detected"
                        End If
                        newTreeFilesNames.Add(nameTreeString)
                        ' Each entry ends with a space, so the concatenated pairs stay
                        ' separated inside the brackets.
                        namesTreeFileNamesByPdfName(nameTreeString) = PdfString(canonical.FileName) & " " & canonical.ObjNum & " 0 R "
                    End If
                Next
                ' String sorting is done in a culture neutral way - ordinal (byte based) comparison
                newTreeFilesNames.Sort(StringComparer.Ordinal)
                For Each nameTreeObj As String In newTreeFilesNames
                    sb.Append(namesTreeFileNamesByPdfName(nameTreeObj))
                Next
                sb.Append("]")
                If nameTreeMatches.Count <> embeddedNums.Count Then
                    Return Nothing ' "ERR: conflicting parallel names (UTF-8 translation accidents) detected"
                End If
                repairedNamesTree = sb.ToString()
                ' A difference only in whitespace does not force a rewrite.
                If NormalizeWs(repairedNamesTree) <> NormalizeWs(namesTreeStr) Then rewriteCatalog = True
            End If

            If rewriteCatalog Then
                ' Only if something will be changed
                Dim newAf As String = "/AF [ "
                For Each N As Integer In repairedAfOrd
                    newAf &= N & " 0 R "
                Next
                newAf &= "]"
                Dim a As String = catDict
                If afaMatch.Success Then
                    a = a.Replace(afaMatch.Value, newAf)
                Else
                    ' ReadDict always returns text starting with "<<", so the new /AF goes
                    ' directly after the opening delimiter.
                    a = a.Insert(a.IndexOf("<<") + 2, vbLf & newAf)
                End If

                ' A name tree written inline in the catalog is replaced inside the catalog
                ' text itself, within the same patch.
                If namesTreeStr <> "" And namesNum = -1 And efNum = -1 Then
                    If Not a.Contains(namesTreeStr) Then Return Nothing ' "ERR: inline structure error - inline /Names cannot be treated"
                    a = a.Replace(namesTreeStr, repairedNamesTree)
                End If

                ' The catalog must fit into its old length. Growth from inserting a new /AF
                ' array has to be offset by bytes freed elsewhere in the same dictionary, such
                ' as a shorter inline name tree.
                If a.Length > catLen Then
                    Return Nothing ' "ERR: increased file size detected after replacement of catalog dict"
                End If
                patches.Add(New KeyValuePair(Of Integer, String)(catPos, a & New String(" "c, catLen - a.Length)))

                ' A name tree held in its own object is patched there. It goes in the
                ' EmbeddedFiles object when that is indirect, otherwise in the Names object.
                If namesTreeStr <> "" And (namesNum <> -1 Or efNum <> -1) Then
                    If efNum <> -1 Then
                        Dim b As String = efDict.Replace(namesTreeStr, repairedNamesTree)
                        If b.Length > efLen Then
                            Return Nothing ' "ERR: increased file size detected after replacement of Names dict in /EF"
                        End If
                        patches.Add(New KeyValuePair(Of Integer, String)(efPos, b & New String(" "c, efLen - b.Length)))
                    Else
                        Dim b As String = namesDict.Replace(namesTreeStr, repairedNamesTree)
                        If b.Length > namesLen Then
                            Return Nothing ' "ERR: increased file size detected after replacement of Names dict in /EF"
                        End If
                        patches.Add(New KeyValuePair(Of Integer, String)(namesPos, b & New String(" "c, namesLen - b.Length)))
                    End If
                End If
            End If
            If rewriteCatalog Then
                ' Prune unreferenced Filespecs after our pdf repair because they are orphans at this stage
                ' so will become a no_longer_exists object

                For Each lname As String In groupOrder
                    For Each cand As FileSpecInfo In groups(lname)
                        If cand IsNot canonicalByName(lname) Then
                            ' The lookbehind stops object 12 from matching inside "112 0 R";
                            ' only whole object numbers are counted.
                            Dim pat As String = "(?<![0-9])" & cand.ObjNum & "\s+\d+\s+R"
                            Dim totalRefs As Integer = Regex.Matches(s, pat).Count
                            Dim shippedRefs As Integer = Regex.Matches(catDict, pat).Count
                            If namesNum <> -1 Then
                                shippedRefs += Regex.Matches(namesDict, pat).Count
                            End If
                            If efNum <> -1 Then
                                shippedRefs += Regex.Matches(efDict, pat).Count
                            End If
                            ' The object is nulled only when every reference to it in the file
                            ' lies in the catalog, Names or EmbeddedFiles dictionaries,
                            ' because those are being rewritten to point at the canonical
                            ' Filespec. Any reference elsewhere keeps the object alive.
                            If totalRefs = shippedRefs Then
                                ' Remove the block from the output file
                                Dim ofs2 As Integer = 0
                                Dim len2 As Integer = 0
                                Dim d2 As String = GetObjectDict(s, offsets, cand.ObjNum, ofs2, len2)
                                If d2 <> "" And len2 >= 4 Then
                                    ' The orphaned Filespec dictionary is overwritten by the
                                    ' object "null" plus spaces of the same total length. The
                                    ' object number and its xref entry stay, but the object no
                                    ' longer carries a Filespec. The len2 >= 4 check
                                    ' guarantees room for the word itself.
                                    patches.Add(New KeyValuePair(Of Integer, String)(ofs2, "null" & New String(" "c, len2 - 4)))
                                End If
                            End If
                        End If
                    Next
                Next
            End If

            ' No patch means nothing to repair; Repair then leaves the file as it is and
            ' returns False.
            If patches.Count = 0 Then
                Return Nothing
            End If

            ' The input array is never modified; patches go into a copy of the same length.
            Dim result As Byte() = CType(data.Clone(), Byte())
            For Each p As KeyValuePair(Of Integer, String) In patches
                ' Latin-1 turns the patch text back into the same number of bytes. Chars above
                ' 255 cannot occur, because PdfString hex-encodes them.
                Dim fill As Byte() = Latin1.GetBytes(p.Value)
                Buffer.BlockCopy(fill, 0, result, p.Key, fill.Length)
            Next

            Return result
        Catch ex As Exception
            ' errors must never interrupt the caller: just do our best effort
            Return Nothing
        End Try
    End Function


    '------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Finds the terminating <c>]</c> of a PDF array that starts at <i>pos</i>.
    ''' Strings are skipped (so that <c>]</c> characters in literal strings or
    ''' hex strings are not mistaken for the array end).
    ''' </summary>
    ''' <param name="t">PDF Dictionary</param>
    ''' <param name="pos">Starting position of the array</param>
    ''' <returns>End position of the array</returns>
    Private Shared Function FindArrayEnd(t As String, pos As Integer) As Integer
        ' Returns -1 for nested arrays or dictionaries, so only a flat array of strings and
        ' references is accepted.
        Dim i As Integer = pos + 1
        Do While i < t.Length
            Select Case t.Chars(i)
                Case "("c
                    i = SkipLiteral(t, i)
                Case "<"c
                    If i + 1 < t.Length AndAlso t.Chars(i + 1) = "<"c Then
                        Return -1 ' "ERR: unsupported array structure detected"
                    End If
                    ' A hex string is skipped whole so that a "]" inside it is not taken for
                    ' the array end.
                    Dim gt As Integer = t.IndexOf(">"c, i + 1)
                    If gt < 0 Then
                        Return -1 ' "ERR: malformed dictionary structure detected"
                    Else
                        i = gt + 1
                    End If
                Case "["c
                    Return -1 ' "ERR: unsupported nested array detected"
                Case "]"c
                    Return i ' array end
                Case Else
                    i += 1
            End Select
        Loop
        Return -1 ' "ERR: malformed array structure detected"
    End Function


    '--------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Extracts the /Length of a stream object, resolving an indirect /Length N 0 R
    ''' reference to the number stored in the referenced object.
    ''' </summary>
    ''' <param name="s">entire file string</param>
    ''' <param name="offsets">Object offsets</param>
    ''' <param name="n">Object number</param>
    ''' <returns></returns>
    Private Shared Function GetStreamLength(s As String, offsets As Dictionary(Of Integer, Long), n As Integer) As Long
        Dim p As Integer = 0
        Dim l As Integer = 0
        Dim d As String = GetObjectDict(s, offsets, n, p, l)
        If d = "" Then
            Return -1 ' "ERR: stream object is malformed - indirect reference is broken"
        End If

        Dim m As Match = Regex.Match(d, "/Length\s+(\d+)\s+(\d+)\s+R")
        If m.Success Then
            Dim lp As Long = -1 ' offset of the indirect /Length object
            If offsets.ContainsKey(CInt(m.Groups(1).Value)) Then
                lp = offsets(CInt(m.Groups(1).Value))
            End If
            If lp < 0 Then
                Return -1 ' "ERR: stream object is malformed - indirect reference is broken"
            End If
            ' The value is read as the first number after "obj" within 80 chars of the
            ' referenced object's offset.
            Dim mm As Match = Regex.Match(s.Substring(CInt(lp), Math.Min(80, s.Length - CInt(lp))), "^\s*\d+\s+\d+\s+obj\s*(\d+)")
            If mm.Success Then ' object start and the numeric length value
                Return CLng(mm.Groups(1).Value)
            Else
                Return -1 ' "ERR: unexpected malformed indirect /Length"
            End If

        Else
            Dim lm As Match = Regex.Match(d, "/Length\s+(\d+)")
            If lm.Success Then
                Return CLng(lm.Groups(1).Value)
            Else
                Return -1 ' "ERR: stream object is malformed - missing /Length"
            End If
        End If
    End Function


    '-----------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Get the Params/Size of an embedded file stream as it is required for the test for identical file dictionaries 
    ''' </summary>
    ''' <param name="s">entire file string</param>
    ''' <param name="offsets">Object offset dictionary</param>
    ''' <param name="n">Reference number</param>
    ''' <returns></returns>
    Private Shared Function GetParamSize(s As String, offsets As Dictionary(Of Integer, Long), n As Integer) As Long
        Dim p As Integer = 0
        Dim l As Integer = 0
        Dim d As String = GetObjectDict(s, offsets, n, p, l)
        If d = "" Then Return -1
        Dim pIdx As Integer = IndexOfKey(d, "/Params")
        If pIdx < 0 Then Return -1
        ' Returns -1 when /Params or /Size is missing; callers treat -1 as unknown.
        Dim m As Match = Regex.Match(ReadDict(d, pIdx + "/Params".Length), "/Size\s+(\d+)")
        If m.Success Then Return CLng(m.Groups(1).Value) Else Return -1
    End Function



    ''' <summary>
    ''' Check whether the name is an invoice standard file name that takes the
    ''' relationship /Alternative
    ''' </summary>
    ''' <param name="lname"></param>
    ''' <returns>True for an invoice standard file name</returns>
    Private Shared Function IsInvoiceName(ByVal lname As String) As Boolean
        Return lname = "xrechnung.xml" Or lname = "factur-x.xml" Or lname = "zugferd-invoice.xml"
    End Function

    ''' <summary>
    ''' Whitespace is no big matter
    ''' </summary>
    ''' <param name="t"></param>
    ''' <returns></returns>
    Private Shared Function NormalizeWs(ByVal t As String) As String
        Return Regex.Replace(t, "\s+", " ").Trim()
    End Function

    ''' <summary>
    ''' Finds the index of a PDF dictionary key (such as <c>/AF</c>) while not matching a longer key that merely starts with the same 
    ''' letters (such as <c>/AFx</c>). A key match must not be followed by another letter or digit.
    ''' </summary>
    ''' <param name="d">PDF Dictionary</param>
    ''' <param name="key">dictionary key</param>
    ''' <returns>Index of the key</returns>
    Private Shared Function IndexOfKey(d As String, key As String) As Integer
        ' For example, the key "/F" is not found inside "/Filespec". The first match anywhere
        ' in the text counts, including inside nested dictionaries.
        Dim m As Match = Regex.Match(d, Regex.Escape(key) & "(?![A-Za-z0-9])")
        If m.Success Then Return m.Index Else Return -1
    End Function


    ''' <summary>
    ''' Reads a complete PDF dictionary <c><<...>></c> that starts at (or after whitespace 
    ''' following) <i>pos</i>. Strings and nested dictionaries are skipped / handled 
    ''' so that delimiters inside them do not disturb the balance count.
    ''' </summary>
    ''' <param name="t">The text containing the dictionary</param>
    ''' <param name="pos">The start position inside the text</param>
    ''' <returns>The whole dictionary or an empty string if a malform is detected</returns>
    Private Shared Function ReadDict(t As String, pos As Integer) As String
        Dim i As Integer = pos
        Do While i < t.Length AndAlso Char.IsWhiteSpace(t.Chars(i))
            i += 1
        Loop
        ' Returns an empty string when the text at pos, after whitespace, does not start with
        ' "<<".
        If i + 1 >= t.Length OrElse Not (t.Chars(i) = "<"c AndAlso t.Chars(i + 1) = "<"c) Then
            Return ""
        End If
        Dim startPos As Integer = i
        Dim depth As Integer = 0
        Do While i < t.Length
            Select Case t.Chars(i)
                Case "("c
                    i = SkipLiteral(t, i)
                Case "<"c
                    If i + 1 < t.Length AndAlso t.Chars(i + 1) = "<"c Then
                        depth += 1
                        i += 2
                    Else
                        Dim gt As Integer = t.IndexOf(">"c, i + 1)
                        If gt < 0 Then
                            Return ""
                        End If
                        i = gt + 1
                    End If
                ' A single ">" is skipped; only ">>" lowers the nesting depth.
                Case ">"c
                    If i + 1 < t.Length AndAlso t.Chars(i + 1) = ">"c Then
                        depth -= 1
                        i += 2
                        If depth = 0 Then
                            Return t.Substring(startPos, i - startPos)
                        End If
                    Else
                        i += 1
                    End If
                Case Else
                    i += 1
            End Select
        Loop
        Return ""
    End Function

    ''' <summary>
    ''' Skips a PDF literal string <c>(...)</c> starting at <i>pos</i>; handles nested parentheses and 
    ''' backslash escapes. Returns the position just after the closing parenthesis.
    ''' </summary>
    ''' <param name="t">The text containing the literal string</param>
    ''' <param name="pos">The position of the opening parenthesis</param>
    ''' <returns>The new position</returns>
    Private Shared Function SkipLiteral(t As String, pos As Integer) As Integer
        Dim depth As Integer = 0, i As Integer = pos
        Do While i < t.Length
            Dim c As Char = t.Chars(i)
            If c = "\"c Then
                ' A backslash skips the next char, so an escaped parenthesis never changes the
                ' depth.
                i += 2
            Else
                If c = "("c Then
                    depth += 1
                End If
                If c = ")"c Then
                    depth -= 1
                    If depth = 0 Then Return i + 1
                End If
                i += 1
            End If
        Loop
        ' An unterminated string runs to the end of the text.
        Return t.Length
    End Function

    ''' <summary>
    ''' Locates the indirect object <i>n</i> and returns the dictionary that immediately 
    ''' follows its <c>obj</c> keyword together with its absolute position and its length.
    ''' </summary>
    ''' <param name="s">the entire input PDF file bytes as Latin-1 coded string</param>
    ''' <param name="offsets">Dictionary Object/offset</param>
    ''' <param name="n">Object number</param>
    ''' <param name="start">Absolute start position of the object's content dict</param>
    ''' <param name="len">Length of the object's content dictionary</param>
    ''' <returns>The object's content dictionary</returns>
    Private Shared Function GetObjectDict(s As String, offsets As Dictionary(Of Integer, Long), n As Integer, ByRef start As Integer, ByRef len As Integer) As String
        start = 0
        len = 0
        If Not offsets.ContainsKey(n) Then
            Return ""
        End If

        Dim ofs As Long = offsets(n)
        If ofs < 0 OrElse ofs >= s.Length Then
            Return ""
        End If

        ' The header must carry the requested object number. "\s+" after it keeps n = 1 from
        ' matching "12 0 obj".
        Dim m As Match = Regex.Match(s.Substring(CInt(ofs), Math.Min(64, s.Length - CInt(ofs))), "^\s*" & n & "\s+\d+\s+obj")
        If Not m.Success Then
            Return ""
        End If

        Dim cp As Integer = CInt(ofs) + m.Length
        Dim d As String = ReadDict(s, cp)
        If d = "" Then Return ""

        ' start points at "<<", not at the object header, so a patch replaces only the
        ' dictionary; "obj", any stream data and "endobj" stay in place.
        start = s.IndexOf("<<", cp)
        len = d.Length
        Return d
    End Function

    ''' <summary>
    ''' Reads a PDF string-valued entry (e.g. <c>/F</c>, <c>/UF</c> or <c>/Desc</c>) and
    ''' returns the unescaped text. Handles literal strings (with escapes and nested
    ''' parentheses) and hex-encoded strings; a UTF-16BE BOM is decoded to real Unicode,
    ''' otherwise the bytes are read as Latin-1.
    ''' </summary>
    ''' <param name="d">The dictionary string to be examined</param>
    ''' <param name="key">Requested key</param>
    ''' <returns>Content string</returns>
    Private Shared Function ReadStringValue(d As String, key As String) As String
        Dim raw As String = ReadRawStringToken(d, key)
        If raw = "" Then
            Return ""
        End If
        ' raw is either
        '    a) "(...)" with escapes inside the parenthesis
        '    b) <hex code>
        ' acc is the accumulator of the decoded bytes

        Dim acc As New List(Of Byte)()
        If raw.StartsWith("(") Then
            Dim i As Integer = 1
            Do While i < raw.Length - 1
                Dim c As Char = raw.Chars(i)
                If c = "\"c AndAlso i + 1 < raw.Length - 1 Then
                    ' backslash inside literal is an escape or a line continuation
                    Dim e As Char = raw.Chars(i + 1)
                    Select Case e
                        Case "n"c
                            acc.Add(10) : i += 2
                        Case "r"c
                            acc.Add(13) : i += 2
                        Case "t"c
                            acc.Add(9) : i += 2
                        Case "b"c
                            acc.Add(8) : i += 2
                        Case "f"c
                            acc.Add(12) : i += 2
                        Case "0"c To "7"c
                            Dim j As Integer = i + 1
                            Dim oct As String = ""
                            ' At most three octal digits are read; for example, "\101" gives
                            ' byte 65.
                            Do While j < raw.Length - 1 AndAlso oct.Length < 3 AndAlso raw.Chars(j) >= "0"c AndAlso raw.Chars(j) <= "7"c
                                oct &= raw.Chars(j)
                                j += 1
                            Loop
                            acc.Add(CByte(Convert.ToInt32(oct, 8) And &HFF))
                            i = j
                        Case CChar(vbCr), CChar(vbLf)
                            ' line continuation; a CR LF pair counts as one line end
                            i += If(e = vbCr AndAlso i + 2 < raw.Length - 1 AndAlso raw.Chars(i + 2) = vbLf, 3, 2)
                        Case Else
                            ' unknown escape: keep the escaped character
                            acc.Add(CByte(AscW(e) And &HFF))
                            i += 2
                    End Select
                Else
                    ' plain character
                    acc.Add(CByte(AscW(c) And &HFF))
                    i += 1
                End If
            Loop
        Else
            ' For an odd number of digits a 0 is appended, so "414" is read as the bytes 0x41
            ' and 0x40.
            Dim hex As String = Regex.Replace(raw.Substring(1, raw.Length - 2), "\s", "")
            If hex.Length Mod 2 = 1 Then ' odd length: pad with 0
                hex += "0"
            End If
            For i As Integer = 0 To hex.Length - 2 Step 2
                acc.Add(Convert.ToByte(hex.Substring(i, 2), 16))
            Next
        End If

        Dim bytes As Byte() = acc.ToArray()
        ' A leading FE FF marks UTF-16BE text; those two bytes are not part of the name.
        If bytes.Length >= 2 AndAlso bytes(0) = &HFE AndAlso bytes(1) = &HFF Then
            ' BOM detected -- decode as BIGENDIAN UNICODE (UTF-16-BE)
            Return Encoding.BigEndianUnicode.GetString(bytes, 2, bytes.Length - 2)
        Else
            ' BOM not detected -- interpret byte values as Latin-1
            Return Latin1.GetString(bytes)
        End If
    End Function

    ''' <summary>
    ''' Locates the raw string token (literal <c>(...)</c> or hex <c><...></c>) that follows 
    ''' <i>key</i> in the dictionary <i>d</i> and returns it verbatim (delimiters included).
    ''' </summary>
    ''' <param name="d">The content string</param>
    ''' <param name="key">Required key</param>
    ''' <returns>The String</returns>
    Private Shared Function ReadRawStringToken(d As String, key As String) As String
        Dim i As Integer = IndexOfKey(d, key)
        If i < 0 Then
            Return ""
        End If
        Dim j As Integer = i + key.Length
        Do While j < d.Length AndAlso Char.IsWhiteSpace(d.Chars(j))
            j += 1
        Loop
        If j >= d.Length Then
            Return ""
        End If
        If d.Chars(j) = "("c Then
            Dim e As Integer = SkipLiteral(d, j)
            Return d.Substring(j, e - j)
        ElseIf d.Chars(j) = "<"c AndAlso j + 1 < d.Length AndAlso d.Chars(j + 1) <> "<"c Then
            Dim gt As Integer = d.IndexOf(">", j)
            If gt > j Then
                Return d.Substring(j, gt - j + 1)
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns the final path segment of a file path (after the last "/" or "\" separator)
    ''' without changing any character case.
    ''' </summary>
    ''' <param name="p">Input string</param>
    ''' <returns>Base name of path</returns>
    Private Shared Function BaseName(p As String) As String
        If p Is Nothing Then Return ""
        ' For example, "C:\in\a.xml" and "in/a.xml" both give "a.xml"; letter case is kept.
        Dim i As Integer = Math.Max(p.LastIndexOf("\"c), p.LastIndexOf("/"c))
        If i >= 0 Then
            Return p.Substring(i + 1)
        Else
            Return p
        End If
    End Function

    ''' <summary>
    ''' Encodes a text as a PDF string.
    ''' If the text contains only printable Latin-1 characters it is written as a 
    ''' literal string in parentheses, escaping backslashes and parentheses. 
    ''' Any other character causes the text to be emitted as a 
    ''' UTF-16BE hex string with BOM.
    ''' </summary>
    ''' <param name="t"></param>
    ''' <returns></returns>
    Private Shared Function PdfString(t As String) As String
        Dim plain As Boolean = True
        For Each c As Char In t
            ' Only 0x20-0x7E and 0xA0-0xFF stay literal. For example, "Rechnung.xml" becomes
            ' "(Rechnung.xml)", while a name containing a control char or a char above 255
            ' becomes a <FEFF...> hex string.
            If c < " "c OrElse (c > "~"c AndAlso c < ChrW(160)) OrElse c > ChrW(255) Then plain = False
        Next
        If plain Then
            Return "(" & t.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ")"
        End If
        Dim hex As New StringBuilder("<FEFF")
        For Each b As Byte In Encoding.BigEndianUnicode.GetBytes(t)
            hex.Append(b.ToString("X2"))
        Next
        hex.Append(">")
        Return hex.ToString()
    End Function


End Class
