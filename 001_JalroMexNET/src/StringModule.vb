Option Explicit On
''' <summary>
''' Conversions of standard Base64 text. Invalid input throws.
''' </summary>
Public Module StringModule
    ''' <summary>
    ''' The decoded bytes as uppercase hex with no separators, e.g. "AQI=" gives "0102".
    ''' </summary>
    Public Function Base64ToHEX(ByVal Base64Number As String) As String
        Return BitConverter.ToString(Base64ToBA(Base64Number)).Replace("-", "")
    End Function

    Public Function Base64ToBA(ByVal Base64Number As String) As Byte()
        Return Convert.FromBase64String(Base64Number)
    End Function

    ''' <summary>
    ''' The decoded bytes as one big-endian unsigned number, e.g. "AQI=" gives 258. More than 8
    ''' bytes throw an OverflowException.
    ''' </summary>
    Public Function Base64ToInteger(ByVal Base64Number As String) As Long
        Dim ba() As Byte = Base64ToBA(Base64Number)
        If ba.Length > 8 Then Throw New OverflowException("More than 8 bytes.")
        Dim lRet As Long = 0
        For Each b As Byte In ba
            lRet = (lRet << 8) Or b
        Next
        Return lRet
    End Function
End Module
