Imports System.Threading

''' <summary>
''' MyStack keeps "key:value" strings in a list, with at most one entry per key. Keys are matched on
''' the text before the first colon, trimmed and lowercased. It also remembers the last string
''' added, so repeated writes and reads of the same key can skip the list scan.
''' </summary>
Public Class MyStack
Private MyList As New List(Of String)
''' <summary>
''' Holds the last string passed to AddToStack. FindInStack and GetFromStack check it first, and
''' RemoveFromStack and the delete of a bare key clear it.
''' </summary>
Private LastAdd As String = ""

''' <summary>
''' Always returns 1 and reads no state.
''' </summary>
Public Function info() As Integer
    On Error Resume Next
    info = 1
    Err.Clear()

End Function


''' <summary>
''' Colons inside the key are replaced by a marker sequence, so the first colon in a stored entry
''' always separates key from value. For example, key "a:b" with value "x" is stored as
''' "a&lt;marker&gt;b:x". Blank keys are ignored, and colons in the value are kept.
''' </summary>
Default Public WriteOnly Property SaveByID(ByVal IDStr As String) As String
    Set(ByVal Value As String)
        On Error Resume Next
        If Trim(IDStr) <> "" Then
            If InStr(IDStr, ":") > 0 Then
                IDStr = Replace(IDStr, ":", "<<<<@@@@@@|||||@@@@@@>>>>")
            End If
            Me.AddToStack(IDStr & ":" & Value)
        End If
    End Set

End Property

Public Sub AddToStack(ByVal para As String)
    On Error Resume Next
    Dim Key As String = ""
    ' The lookup runs before the guards, even for empty input. An existing entry with the same key
    ' is removed and the new string appended, so a rewritten key moves to the end of the list.
    Dim Found As String = Me.FindInStack(para)

    If para <> "" Then
        ' An exact repeat of the previous add is skipped entirely, without logging.
        If para <> LastAdd Then
            Key = Split(para, ":")(0)
            Logge.logge("Putting " & Key & " on stack")
            LastAdd = para
            If InStr(para, ":") > 0 Then
                If Found = "" Then
                    MyList.Add(para)
                Else
                    MyList.Remove(Found)
                    MyList.Add(para)
                End If
            Else
                ' A string with no colon is a bare key, so it deletes the matching entry instead
                ' of storing anything.
                Logge.logge("Removing " & Key & " from stack")
                MyList.Remove(Found)
                LastAdd = ""
            End If
        End If
    End If
    Err.Clear()
End Sub

Public Sub RemoveFromStack(ByVal para As String)
    On Error Resume Next
    Dim Key As String = ""

    If para <> "" Then
        ' LastAdd is cleared before the lookup. This means a later add of the same string is not
        ' skipped as a repeat.
        LastAdd = ""
        Key = Split(para, ":")(0)
        Dim Found As String = Me.FindInStack(para)

        If Found <> "" Then
            Logge.logge("Removing " & Key & " from stack")
            MyList.Remove(Found)
        End If
    End If
    Err.Clear()
End Sub


Public ReadOnly Property GetByID(ByVal IDStr As String) As String
    Get
        On Error Resume Next
        Dim retVal As String = ""

        If MyList.Count > 0 Then
            ' The key is escaped the same way SaveByID escapes it, so it matches the stored form.
            ' The marker in the result is turned back into colons. An empty list gives "".
            IDStr = Replace(IDStr, ":", "<<<<@@@@@@|||||@@@@@@>>>>")
            retVal = GetFromStack(IDStr)
            retVal = Replace(retVal, "<<<<@@@@@@|||||@@@@@@>>>>", ":")
            GetByID = retVal
            Exit Property
        Else
            GetByID = ""
            Exit Property
        End If
    End Get
End Property

Private Function FindInStack(ByVal para As String) As String
    On Error Resume Next
    Dim SearchKey As String = ""
    Dim EntryKey As String = ""
    Dim cnt As Integer = 0

    If MyList.Count > 0 Then
        ' The shortcut against LastAdd compares keys case-sensitively. The scan below trims and
        ' lowercases both keys, so "User:1" finds a stored "user:5".
        If Split(LastAdd, ":")(0) = Split(para, ":")(0) Then
            FindInStack = LastAdd
        Else
            If InStr(para, ":") > 0 Then
                SearchKey = Split(Trim(LCase(para)), ":")(0)
            Else
                SearchKey = Trim(LCase(para))
            End If

            If SearchKey <> "" Then
                If MyList.Count > 0 Then
                    For cnt = 0 To MyList.Count - 1
                        EntryKey = MyList(cnt)
                        If InStr(EntryKey, ":") > 0 Then
                            EntryKey = Split(Trim(LCase(EntryKey)), ":")(0)
                        Else
                            EntryKey = Trim(LCase(EntryKey))
                        End If
                        If EntryKey <> "" Then
                            If EntryKey = SearchKey Then
                                FindInStack = MyList(cnt)
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
        End If
    Else
        ' When the scan finds no match, no value is assigned, and the callers' comparisons with ""
        ' treat that as not found.
        FindInStack = ""
    End If
    Err.Clear()
End Function

Private Function GetFromStack(ByVal para As String) As String
    On Error Resume Next
    Dim Key As String = ""
    If para <> "" And MyList.Count > 0 Then
        If Split(LastAdd, ":")(0) = Split(para, ":")(0) Then
            If InStr(LastAdd, ":") > 0 Then
                Key = Split(LastAdd, ":")(0)
                ' The value is everything after the first colon, so "k:a:b" yields "a:b".
                GetFromStack = servicehelper.Right(LastAdd, Len(LastAdd) - Len(Key) - 1)
            Else
                GetFromStack = LastAdd
            End If
        Else
            Dim Found As String = FindInStack(para)
            If Found <> "" Then
                If InStr(Found, ":") > 0 Then
                    Key = Split(Found, ":")(0)
                    GetFromStack = servicehelper.Right(Found, Len(Found) - Len(Key) - 1)
                Else
                    GetFromStack = Found
                End If
            Else
                ' A key with no entry returns a run of spaces rather than an empty string, and
                ' GetByID passes it through unchanged.
                GetFromStack = "                      "
            End If
        End If
    End If
    Err.Clear()
End Function

End Class


''' <summary>
''' Carries the argument array from the constructor to run. Element 0 is a session id and element 1
''' is an action code.
''' </summary>
Public Class LogOffClass

    Private ParaCache() As String

    Public Sub New(ByVal Para() As String)
        ParaCache = Para
    End Sub

    Public Sub run()
        On Error Resume Next
        Dim SessionID As Integer = -1
        Dim ActionCode As Integer = 1
        ' If an element is missing or not numeric, the error is skipped and the defaults stay. A
        ' failed session id leaves -1, so run does nothing. A failed code leaves 1, which means
        ' disconnect.
        SessionID = CInt(ParaCache(0))
        ActionCode = CInt(ParaCache(1))

        If SessionID > -1 Then
            If ActionCode > 0 Then
                ' Codes 1 to 4 choose disconnect, log off, reboot or shutdown, after a one-second
                ' pause. Codes 2 to 4 first end the applications in the session.
                If ActionCode < 5 Then
                    Thread.Sleep(1000)
                    Select Case ActionCode
                        Case 1
                            Selravio.Library.WtsApi.DisconnectSession(SessionID, False)
                        Case 2
                            Selravio.Library.SelravioFunctions.KillAppsFromSession(SessionID)
                            Selravio.Library.WtsApi.LogoffSession(SessionID, False)
                        Case 3
                            Selravio.Library.SelravioFunctions.KillAppsFromSession(SessionID)
                            Selravio.Library.UserApi.ExitWindows(Selravio.Library.UserApi.ExitOptions.reboot)
                        Case 4
                            Selravio.Library.SelravioFunctions.KillAppsFromSession(SessionID)
                            Selravio.Library.UserApi.ExitWindows(Selravio.Library.UserApi.ExitOptions.shutdown)

                    End Select
                End If

            End If
            ' This check runs for any session id of 0 or more, even when the action code was
            ' outside 1 to 4.
            If OOPCache.ActionSub(SessionID) = "true" Then
                OOPCache.StopActionSub(SessionID) = "true"
                OOPCache.ActionSub(SessionID) = ""
            End If

        End If
        Err.Clear()
    End Sub

End Class
