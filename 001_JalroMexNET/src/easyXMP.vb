' Adds ZUGFeRD metadata to XMP bytes through AloPDFLib's XMP.XMP_AddZUGFeRD. When the data is
' wrapped in an xpacket, only the x:xmpmeta element is cut out and processed, and the result is
' spliced back between the unchanged bytes before and after it. Any input that does not fit that
' layout is processed whole instead. The constructor hooks an unhandled-exception handler that
' only clears Err.
Option Explicit On
Imports AloPDFLib.XMP
Imports System.Text
Public Class easyXMP
    Public Enum ZUGFeRDProfile
        basic
        comfort
        extended
    End Enum

    ''' <summary>
    ''' Returns an empty array for Nothing or for 10 bytes or fewer; SearchByteArray offsets are
    ''' used as 0-based indexes. For example, with 100 bytes, "&lt;x:xmpmeta" at 20,
    ''' "&lt;/x:xmpmeta" at 80 and the next "&gt;" at 90, the element is 90-20+1 = 71 bytes, the
    ''' prefix is 20 bytes and the suffix is 100-90-1 = 9 bytes.
    ''' </summary>
    Public Shared Function XMP_AddZUGFeRD(ByVal XMPData() As Byte, Optional ByVal ZProfile As ZUGFeRDProfile = ZUGFeRDProfile.comfort, Optional ByVal VersionSTR As String = "1p0", Optional ByRef ZugObject As Object = Nothing) As Byte()
        On Error Resume Next
        Dim prefixXMP() As Byte = {}
        Dim resultXMP() As Byte = {}
        Dim elementXMP() As Byte = {}
        Dim suffixXMP() As Byte = {}, newElementXMP() As Byte = {}
        Dim sFrom() As Byte, sTo() As Byte, sTo2() As Byte
        Dim lFrompos As Long = 0, lBytes2Remove As Long = 0, lTopos As Long = 0
        Dim sXMP As String = System.Text.Encoding.UTF8.GetString(XMPData)
        sFrom = System.Text.Encoding.UTF8.GetBytes("<x:xmpmeta")
        sTo = System.Text.Encoding.UTF8.GetBytes("</x:xmpmeta")
        sTo2 = System.Text.Encoding.UTF8.GetBytes(">")

        XMP_AddZUGFeRD = {}
        If XMPData Is Nothing Then
            Exit Function
        End If
        Err.Clear()
        If XMPData.Length <= 10 Then Exit Function
        If Err.Number Then Exit Function
        ' Text with none of "<?", "?>" or "xpacket begin" is taken as a bare element and handed
        ' over whole.
        If InStr(LCase(sXMP), "<?") = 0 And InStr(LCase(sXMP), "?>") = 0 And InStr(LCase(sXMP), "xpacket begin") = 0 Then
            XMP_AddZUGFeRD = XMP.XMP_AddZUGFeRD(XMPData, ZProfile, VersionSTR, ZugObject)
            Exit Function
        End If
        lFrompos = PlainHelper.SearchByteArray(XMPData, sFrom, -1, -1, False)
        lTopos = PlainHelper.SearchByteArray(XMPData, sTo, -1, -1, False)
        ' A start offset below 1, including 0, also means there is no wrapper to preserve.
        If lFrompos < 1 Then
            XMP_AddZUGFeRD = XMP.XMP_AddZUGFeRD(XMPData, ZProfile, VersionSTR, ZugObject)
            Exit Function
        End If
        If lTopos <= lFrompos Then
            XMP_AddZUGFeRD = XMP.XMP_AddZUGFeRD(XMPData, ZProfile, VersionSTR, ZugObject)
            Exit Function
        End If
        ' The element ends at the first ">" after the start of the closing tag.
        lTopos = PlainHelper.SearchByteArray(XMPData, sTo2, lTopos + 1, -1, False)
        lBytes2Remove = lTopos - lFrompos + 1
        If lBytes2Remove < 1 Then
            XMP_AddZUGFeRD = XMP.XMP_AddZUGFeRD(XMPData, ZProfile, VersionSTR, ZugObject)
            Exit Function
        End If
        Array.Resize(prefixXMP, lFrompos)
        Array.Copy(XMPData, 0, prefixXMP, 0, lFrompos)
        Array.Resize(elementXMP, lBytes2Remove)
        Array.Copy(XMPData, lFrompos, elementXMP, 0, lBytes2Remove)
        Array.Resize(suffixXMP, XMPData.Length - lTopos - 1)
        Array.Copy(XMPData, lFrompos + lBytes2Remove, suffixXMP, 0, XMPData.Length - lTopos - 1)
        newElementXMP = XMP.XMP_AddZUGFeRD(elementXMP, ZProfile, VersionSTR, ZugObject)
        If newElementXMP Is Nothing Then
            XMP_AddZUGFeRD = XMP.XMP_AddZUGFeRD(XMPData, ZProfile, VersionSTR, ZugObject)
            Exit Function
        End If
        Err.Clear()
        ' The spliced result is used only when the processed element grew; otherwise the whole
        ' buffer is processed instead.
        If newElementXMP.Length <= elementXMP.Length Then
            XMP_AddZUGFeRD = XMP.XMP_AddZUGFeRD(XMPData, ZProfile, VersionSTR, ZugObject)
            Exit Function
        End If
        If Err.Number Then
            XMP_AddZUGFeRD = XMP.XMP_AddZUGFeRD(XMPData, ZProfile, VersionSTR, ZugObject)
            Exit Function
        End If
        Array.Resize(resultXMP, prefixXMP.Length + newElementXMP.Length + suffixXMP.Length)
        Array.Copy(prefixXMP, 0, resultXMP, 0, prefixXMP.Length)
        Array.Copy(newElementXMP, 0, resultXMP, prefixXMP.Length, newElementXMP.Length)
        Array.Copy(suffixXMP, 0, resultXMP, prefixXMP.Length + newElementXMP.Length, suffixXMP.Length)
        XMP_AddZUGFeRD = resultXMP
        Err.Clear()
    End Function
    Public Sub MyHandler(ByVal sender As Object, ByVal args As UnhandledExceptionEventArgs)
        Err.Clear()
    End Sub
    Public Sub New()
        On Error Resume Next
        ' Every new instance adds another subscription to the AppDomain event.
        AddHandler AppDomain.CurrentDomain.UnhandledException, New UnhandledExceptionEventHandler(AddressOf MyHandler)
        Err.Clear()
    End Sub
End Class
