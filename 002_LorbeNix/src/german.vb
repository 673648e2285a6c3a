''' <summary>
''' Translates the service's own prompt texts for ServiceClient. German is used when
''' servicehelper.get_language selects it (0); every other text or language comes back unchanged,
''' so an already translated text can be translated again.
''' </summary>
Public Module german
    Public Function TranslateIt(ByVal Text As String) As String
        If servicehelper.get_language() <> 0 Then Return Text
        Select Case Text
            Case "Locking Screen" : Return "Bildschirm wird gesperrt"
            Case "Logging Off" : Return "Abmeldung"
            Case "Powering Off" : Return "Ausschalten"
            Case "Shutting Down" : Return "Herunterfahren"
            Case "Rebooting" : Return "Neustart"
            Case "Attention!" : Return "Achtung!"
        End Select
        Return Text
    End Function
End Module
