Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Small wrapper over the ANSI functions of winscard.dll: reader names, inserted cards and the
''' card names and CSP provider names known for a card's ATR.
''' </summary>
Public Class ModWinscard
    Private Const SCARD_SCOPE_SYSTEM As Integer = 2
    Private Const SCARD_STATE_UNAWARE As Integer = 0
    Private Const SCARD_STATE_PRESENT As Integer = &H20
    Private Const SCARD_PROVIDER_CSP As Integer = 2

    ''' <summary>
    ''' Reader states from the latest CardsAvailable or CardReaderContent call, one per reader.
    ''' </summary>
    Public LastRdrState() As SCARD_READERSTATE

    Public Structure CardType
        Public CardName As String
        Public ProviderName As String
    End Structure

    Public Structure ReaderContent
        Public ReaderName As String
        Public CardInserted As Boolean
        Public CardHasName As Boolean
        Public ATRLength As Integer
        Public CardATR() As Byte
        Public Card_Type() As CardType
    End Structure

    Private Delegate Function MultiCall(buf() As Byte, ByRef n As Integer) As Integer

    <DllImport("winscard.dll")> Private Shared Function SCardEstablishContext(dwScope As Integer, pvReserved1 As IntPtr, pvReserved2 As IntPtr, ByRef phContext As IntPtr) As Integer
    End Function
    <DllImport("winscard.dll")> Private Shared Function SCardReleaseContext(hContext As IntPtr) As Integer
    End Function
    <DllImport("winscard.dll", CharSet:=CharSet.Ansi)> Private Shared Function SCardListReadersA(hContext As IntPtr, mszGroups As String, <Out> mszReaders() As Byte, ByRef pcchReaders As Integer) As Integer
    End Function
    ''' <summary>
    ''' SCARD_READERSTATE holds a string and a fixed array, so the array is not blittable and needs
    ''' In and Out to get the event states back. It is passed ByVal (a pointer to the first element).
    ''' </summary>
    <DllImport("winscard.dll", CharSet:=CharSet.Ansi)> Private Shared Function SCardGetStatusChangeA(hContext As IntPtr, dwTimeout As Integer, <[In], Out> rgReaderStates() As SCARD_READERSTATE, cReaders As Integer) As Integer
    End Function
    <DllImport("winscard.dll", CharSet:=CharSet.Ansi)> Private Shared Function SCardListCardsA(hContext As IntPtr, pbAtr() As Byte, rgguidInterfaces As IntPtr, cguidInterfaceCount As Integer, <Out> mszCards() As Byte, ByRef pcchCards As Integer) As Integer
    End Function
    <DllImport("winscard.dll", CharSet:=CharSet.Ansi)> Private Shared Function SCardGetCardTypeProviderNameA(hContext As IntPtr, szCardName As String, dwProviderId As Integer, <Out> szProvider() As Byte, ByRef pcchProvider As Integer) As Integer
    End Function

    ''' <summary>
    ''' Names of all readers. Empty array on failure or when there are no readers.
    ''' </summary>
    Public ReadOnly Property ReaderList As String()
        Get
            Dim ctx As IntPtr = IntPtr.Zero
            If Not OpenContext(ctx) Then Return New String() {}
            ReaderList = ListReaders(ctx)
            CloseContext(ctx)
        End Get
    End Property

    ''' <summary>
    ''' Number of readers with a card present. Fills LastRdrState.
    ''' </summary>
    Public ReadOnly Property CardsAvailable As Integer
        Get
            On Error Resume Next
            CardsAvailable = 0
            Dim ctx As IntPtr = IntPtr.Zero
            If Not OpenContext(ctx) Then Exit Property
            For Each s As SCARD_READERSTATE In ReadStates(ctx, ListReaders(ctx))
                If (s.RdrEventState And SCARD_STATE_PRESENT) <> 0 Then CardsAvailable += 1
            Next
            CloseContext(ctx)
        End Get
    End Property

    ''' <summary>
    ''' One entry per reader with the ATR and, for an inserted card, the known card names with
    ''' their CSP. Empty array on failure.
    ''' </summary>
    Public Function CardReaderContent() As ReaderContent()
        Dim list As New List(Of ReaderContent)
        Dim ctx As IntPtr = IntPtr.Zero
        If Not OpenContext(ctx) Then Return list.ToArray()
        Try
            For Each s As SCARD_READERSTATE In ReadStates(ctx, ListReaders(ctx))
                Dim rc As New ReaderContent
                rc.ReaderName = s.RdrName
                rc.CardInserted = (s.RdrEventState And SCARD_STATE_PRESENT) <> 0
                rc.ATRLength = s.ATRLength
                rc.CardATR = New Byte(s.ATRLength - 1) {}
                Array.Copy(s.ATRValue, rc.CardATR, s.ATRLength)
                Dim types As New List(Of CardType)
                If rc.CardInserted Then
                    Dim atr() As Byte = s.ATRValue
                    For Each name As String In CallStrings(Function(b() As Byte, ByRef n As Integer) SCardListCardsA(ctx, atr, IntPtr.Zero, 0, b, n))
                        Dim prov() As String = CallStrings(Function(b() As Byte, ByRef n As Integer) SCardGetCardTypeProviderNameA(ctx, name, SCARD_PROVIDER_CSP, b, n), 260)
                        types.Add(New CardType With {.CardName = name, .ProviderName = If(prov.Length > 0, prov(0), "")})
                    Next
                End If
                rc.Card_Type = types.ToArray()
                rc.CardHasName = rc.Card_Type.Length > 0
                list.Add(rc)
            Next
        Catch
            list.Clear()
        Finally
            CloseContext(ctx)
        End Try
        Return list.ToArray()
    End Function

    ''' <summary>
    ''' Current state of each reader (timeout 0, from SCARD_STATE_UNAWARE), asked one reader at a time.
    ''' </summary>
    Private Function ReadStates(ctx As IntPtr, readers() As String) As SCARD_READERSTATE()
        Dim st(readers.Length - 1) As SCARD_READERSTATE
        For i As Integer = 0 To readers.Length - 1
            Dim one(0) As SCARD_READERSTATE
            one(0).RdrName = readers(i)
            one(0).RdrCurrState = SCARD_STATE_UNAWARE
            one(0).ATRValue = New Byte(35) {}
            SCardGetStatusChangeA(ctx, 0, one, 1)
            st(i) = one(0)
        Next
        LastRdrState = st
        Return st
    End Function

    Private Shared Function ListReaders(ctx As IntPtr) As String()
        Return CallStrings(Function(b() As Byte, ByRef n As Integer) SCardListReadersA(ctx, Nothing, b, n))
    End Function

    ''' <summary>
    ''' Runs an ANSI multi-string call (length query first unless Size is given) and splits the
    ''' result at the NULs. Empty array on failure.
    ''' </summary>
    Private Shared Function CallStrings(f As MultiCall, Optional Size As Integer = 0) As String()
        Try
            Dim n As Integer = Size
            If n = 0 AndAlso (f(Nothing, n) <> 0 OrElse n <= 0) Then Return New String() {}
            Dim buf(n - 1) As Byte
            If f(buf, n) <> 0 Then Return New String() {}
            Return Encoding.Default.GetString(buf, 0, Math.Min(n, buf.Length)).Split(New Char() {ChrW(0)}, StringSplitOptions.RemoveEmptyEntries)
        Catch
            Return New String() {}
        End Try
    End Function

    Private Shared Function OpenContext(ByRef ctx As IntPtr) As Boolean
        On Error Resume Next
        OpenContext = False
        OpenContext = (SCardEstablishContext(SCARD_SCOPE_SYSTEM, IntPtr.Zero, IntPtr.Zero, ctx) = 0)
    End Function

    Private Shared Sub CloseContext(ctx As IntPtr)
        On Error Resume Next
        SCardReleaseContext(ctx)
    End Sub
End Class
