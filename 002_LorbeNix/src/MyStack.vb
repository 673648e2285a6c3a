''' <summary>
''' Keeps one "key:value" string per key in a list, matching keys trimmed and case-insensitively,
''' and remembers the last write in LastAdd as a lookup shortcut. Writes go through the default
''' SaveByID indexer into AddToStack, and reads go through GetByID into GetFromStack. Both paths
''' locate entries with FindInStack. Colons inside keys are swapped for a marker on both write and
''' read, so only the first colon separates key from value.
''' </summary>
Public Class MyStack
    Private MyList As New List(Of String)
    ''' <summary>
    ''' Holds the full string of the most recent accepted write; new writes are compared against it,
    ''' and lookups consult it before scanning the list.
    ''' </summary>
    Private LastAdd As String = ""

    Public Function info() As Integer
        On Error Resume Next
        Err.Clear()
        Return 1
    End Function

    Default Public WriteOnly Property SaveByID(ByVal IDStr As String) As String
        Set(value As String)
            On Error Resume Next

            If Trim(IDStr) <> "" Then
                If InStr(IDStr, ":") > 0 Then
                    ' Escaping colons in the key makes the colon appended below the first one, so
                    ' a value may itself contain colons.
                    IDStr = Replace(IDStr, ":", "<<<<@@@@@@|||||@@@@@@>>>>")
                End If

                Call AddToStack(IDStr & ":" & value)
            End If
        End Set
    End Property

    Public Sub AddToStack(ByVal para As String)
        On Error Resume Next
        Dim key As String = ""
        Dim InsID As String = FindInStack(para)

        If para <> "" Then
            ' Writing the exact same key:value twice in a row is ignored, so repeated saves leave
            ' the list untouched.
            If para <> LastAdd Then
                key = Split(para, ":")(0)
                Call Logge.logge("Putting " + key + " on stack")
                LastAdd = para
                ' A string without a colon is treated as a request to remove its key rather than
                ' to store it.
                If InStr(para, ":") > 0 Then
                    If InsID = "" Then
                        MyList.Add(para)
                    Else
                        ' The old entry for the key is dropped and the new one appended, so each
                        ' key keeps one entry and the latest write sits at the end.
                        MyList.Remove(InsID)
                        MyList.Add(para)
                    End If
                Else
                    Call Logge.logge("Removing " + key + " from stack")
                    MyList.Remove(InsID)
                    LastAdd = ""
                End If
            End If
        End If
        Err.Clear()
    End Sub

    Public Sub RemoveFromStack(ByVal para As String)
        On Error Resume Next
        Dim key As String = ""
        Dim InsID As String = ""

        If para <> "" Then
            ' The shortcut is cleared first so later lookups cannot return the removed entry
            ' through LastAdd.
            LastAdd = ""
            key = Split(para, ":")(0)
            InsID = FindInStack(para)

            If InsID <> "" Then
                Call Logge.logge("Removing " + key + " from stack")
                MyList.Remove(InsID)
            End If
        End If
        Err.Clear()
    End Sub

    Public ReadOnly Property GetByID(ByVal IDStr As String) As String
        Get
            On Error Resume Next

            ' An empty list yields an empty string, while a missing key in a non-empty list yields
            ' GetFromStack's padding value.
            If MyList.Count > 0 Then
                IDStr = Replace(IDStr, ":", "<<<<@@@@@@|||||@@@@@@>>>>")

                Dim re As String = GetFromStack(IDStr)

                re = Replace(re, "<<<<@@@@@@|||||@@@@@@>>>>", ":")

                Return re
            Else
                Return ""
            End If
        End Get
    End Property

    Private Function FindInStack(ByVal para As String) As String
        On Error Resume Next
        Dim SearchKey As String = ""
        Dim ActString As String = ""
        Dim i As Integer = 0
        Dim StoreString As String = ""
        Dim ReturnString As String

        If MyList.Count > 0 Then
            ' This shortcut compares keys exactly, unlike the loop below, so a key differing only
            ' in case or spacing is looked up in the list instead.
            If Split(LastAdd, ":")(0) = Split(para, ":")(0) Then
                ReturnString = LastAdd
            Else
                If InStr(para, ":") > 0 Then
                    SearchKey = Split(Trim(LCase(para)), ":")(0)
                Else
                    SearchKey = Trim(LCase(para))
                End If

                If SearchKey <> "" Then
                    If MyList.Count > 0 Then
                        For i = 0 To MyList.Count - 1
                            StoreString = MyList(i)

                            If InStr(StoreString, ":") > 0 Then
                                ActString = Split(Trim(LCase(StoreString)), ":")(0)
                            Else
                                ActString = Trim(LCase(StoreString))
                            End If

                            If ActString <> "" Then
                                If ActString = SearchKey Then
                                    ReturnString = MyList(i)
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Else
            ReturnString = ""
        End If
        Err.Clear()

        ' When nothing matches, ReturnString stays Nothing, which VB string comparison treats as
        ' equal to "" in the callers.
        FindInStack = ReturnString
    End Function

    Private Function GetFromStack(ByVal para As String) As String
        On Error Resume Next
        Dim Key As String = ""
        Dim MyItem As String

        If Not para = "" And MyList.Count > 0 Then
            If Split(LastAdd, ":")(0) = Split(para, ":")(0) Then
                If InStr(LastAdd, ":") > 0 Then
                    Key = Split(LastAdd, ":")(0)
                    ' The length asked for is the total minus the key minus one colon; for
                    ' "pc1:on" that is 6 - 3 - 1 = 2, the length of the value after the first
                    ' colon.
                    MyItem = LorbeNix.servicehelper.Right(LastAdd, (Len(LastAdd) - Len(Key) - 1))
                Else
                    MyItem = LastAdd
                End If
            Else
                Dim TempItem As String = FindInStack(para)

                If TempItem <> "" Then
                    If InStr(TempItem, ":") > 0 Then
                        Key = Split(TempItem, ":")(0)
                        MyItem = LorbeNix.servicehelper.Right(TempItem, (Len(TempItem) - Len(Key) - 1))
                    Else
                        MyItem = TempItem
                    End If
                Else
                    ' An unknown key yields 22 spaces rather than an empty string.
                    MyItem = Space(22)
                End If
            End If
        End If
        Err.Clear()

        Return MyItem
    End Function

End Class
