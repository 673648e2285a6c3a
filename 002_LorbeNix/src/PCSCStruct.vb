''' <summary>
''' Sequential Ansi layout keeps the fields in declared order and marshals RdrName as an ANSI string
''' pointer. This matches the ANSI form of the WinSCard reader-state record.
''' </summary>
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
Public Structure SCARD_READERSTATE
    ''' <summary>
    ''' Reader Name
    ''' </summary>
    Public RdrName As String
    ''' <summary>
    ''' Not Used
    ''' </summary>
    Public UserData As System.IntPtr 'changed from 'Integer
    ''' <summary>
    ''' Current Reader Stset
    ''' </summary>
    Public RdrCurrState As Integer
    ''' <summary>
    ''' Current State
    ''' </summary>
    Public RdrEventState As Integer
    ''' <summary>
    ''' ATR Length
    ''' </summary>
    Public ATRLength As Integer
    ''' <summary>
    ''' 36 byte buffer
    ''' </summary>
    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=36)> Public ATRValue() As Byte
End Structure

''' <summary>
''' cbPciLength is the byte size of this record: 8 for the two Integers.
''' </summary>
Public Structure SCARD_IO_REQUEST
    Dim dwProtocol As Integer
    Dim cbPciLength As Integer
End Structure

Public Structure APDURec
    Dim bCLA As Byte
    Dim bINS As Byte
    Dim bP1 As Byte
    Dim bP2 As Byte
    Dim bP3 As Byte
    ''' <summary>
    ''' Data and SW are fixed 256-byte and 3-byte blocks placed after the five header bytes.
    ''' </summary>
    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=256)> Public Data() As Byte    'byval data() from vb6 )
    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=3)> Public SW() As Byte
    Dim IsSend As Boolean
End Structure
