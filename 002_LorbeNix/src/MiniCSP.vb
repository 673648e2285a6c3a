' MiniCSP exposes smart-card reader data through shared read-only properties, each of which
' creates a fresh ModWinscard and reads reader names, the card count, an ATR or reader contents
' from it. Every getter runs under On Error Resume Next, so a failing call gives a default or
' partial result instead of an exception. CardsAvailable and ATR also copy the instance's reader
' states into the shared LastRdrState field.
Imports Microsoft.Win32

Public Class MiniCSP


    ''' <summary>
    ''' Holds the reader states from the latest CardsAvailable or ATR read, and is replaced as a
    ''' whole on each such read.
    ''' </summary>
    Public Shared LastRdrState() As SCARD_READERSTATE

    Private Shared Sub logge(ByVal Text As String)
        Global.LorbeNix.Logge.logge(Text)
    End Sub


    Public Shared ReadOnly Property ReaderList() As String()
        Get
            On Error Resume Next

            Dim MyWscard As New ModWinscard

            Return MyWscard.ReaderList

            MyWscard = Nothing

            Err.Clear()
        End Get
    End Property

    Public Shared ReadOnly Property CardsAvailable() As Integer
        Get
            On Error Resume Next
            Dim MyWscard As New ModWinscard
            Dim cnt As Integer
            cnt = 0
            ' If this call raises an error, Resume Next skips the assignment and cnt stays 0.
            cnt = MyWscard.CardsAvailable
            If cnt > 0 Then
                logge("Cards availabile: " & cnt)
            End If

            CardsAvailable = cnt
            LastRdrState = MyWscard.LastRdrState
            MyWscard = Nothing

            Err.Clear()
        End Get
    End Property

    Public Shared ReadOnly Property ATR(ByVal ReaderNo As Integer) As String
        Get
            On Error Resume Next
            Dim MyWscard As New ModWinscard
            Dim ret As String
            Dim cnt As Integer

            ret = ""
            cnt = MyWscard.CardsAvailable
            LastRdrState = MyWscard.LastRdrState

            If cnt > 0 Then
                If LastRdrState(ReaderNo).ATRLength > 0 Then
                    For i = 0 To LastRdrState(ReaderNo).ATRLength - 1
                        ' Each byte becomes two hex digits and a space, so byte 5 gives "05 ", and
                        ' bytes 3B and 8F build "3B 8F " before the trim.
                        ret = ret & Right("00" & Hex(LastRdrState(ReaderNo).ATRValue(i)), 2) & " "
                    Next
                    ret = UCase(Trim(ret))
                End If
            End If

            ATR = ret
            MyWscard = Nothing

            Err.Clear()
        End Get
    End Property

    Public Shared ReadOnly Property CardReaderContents() As ModWinscard.ReaderContent()
        Get
            On Error Resume Next
            Dim ret As ModWinscard.ReaderContent()
            Dim MyWscard As New ModWinscard
            ret = MyWscard.CardReaderContent


            MyWscard = Nothing

            Err.Clear()

            Return ret

        End Get
    End Property

    Public Shared ReadOnly Property CardReaderContents(ByVal ReaderNo As Integer) As ModWinscard.ReaderContent
        Get
            On Error Resume Next

            Dim MyWscard As New ModWinscard

            Dim ret As ModWinscard.ReaderContent

            ' If this lookup fails, ret keeps its default value and that is what the getter
            ' returns.
            ret = MyWscard.CardReaderContent()(ReaderNo)


            MyWscard = Nothing
            Err.Clear()

            Return ret
        End Get
    End Property

    Public Shared ReadOnly Property CardReaderContentsSTR(ByVal ReaderNo As Integer) As String
        Get
            On Error Resume Next
            Dim ret As ModWinscard.ReaderContent

            Dim MyWscard As New ModWinscard

            ret = MyWscard.CardReaderContent()(ReaderNo)

            ' "null" is the result whenever the checks below fail.
            CardReaderContentsSTR = "null"
            MyWscard = Nothing
            ' Clearing here drops any error from the lookup above, so the Err.Number test below
            ' only sees errors raised while evaluating the condition.
            Err.Clear()

            ' And does not short-circuit, so all four operands are evaluated.
            If ret.ATRLength > 0 And ret.CardHasName And ret.CardInserted And ret.ReaderName <> "" Then
                If Err.Number = 0 Then
                    CardReaderContentsSTR = Selravio.Library.SelravioFunctions.ByteArrayToString(ret.CardATR) & vbCrLf & ret.ReaderName & vbCrLf & ret.Card_Type(0).CardName & vbCrLf & ret.Card_Type(0).ProviderName
                    ' An error while building the four CRLF-separated lines yields an empty string
                    ' rather than "null".
                    If Err.Number <> 0 Then
                        CardReaderContentsSTR = ""
                    End If
                End If
            End If
            Err.Clear()

        End Get
    End Property

End Class
