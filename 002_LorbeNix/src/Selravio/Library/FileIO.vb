' Reads and writes whole files as byte arrays or text, catching exceptions and reporting failure
' as Nothing or False. The File property's setter writes only to a path that does not exist, so
' its Overwrite flag deletes the old file first. Merge2Files2Disk joins both halves of that
' property: it reads two files through the getter, concatenates them in memory, and writes the
' result through the setter with Overwrite set.
Imports LorbeNix
Namespace Global.Selravio.Library
Friend Module FileIO
    Public Property File(ByVal FilePath As String, Optional ByVal Overwrite As Boolean = False) As Byte()
        Get
            Try
                If IO.File.Exists(FilePath) Then
                    Dim f As New IO.FileInfo(FilePath)
                    Dim F_Size As Long = f.Length
                    Using FileStream As New IO.FileStream(FilePath, IO.FileMode.Open, IO.FileAccess.Read)
                        Dim reader As New IO.BinaryReader(FileStream)
                        ' CInt throws for a length above Integer.MaxValue; the Catch below
                        ' swallows it, so such a file reads as Nothing.
                        Dim B() As Byte = reader.ReadBytes(CInt(F_Size))
                        reader.Close()
                        FileStream.Close()
                        Return B
                    End Using
                End If
            Catch ex As Exception
            End Try
            ' A missing file and a read error both end here, so callers cannot tell them apart.
            Return Nothing
        End Get
        Set(ByVal value As Byte())
            If Overwrite Then
                If IO.File.Exists(FilePath) Then
                    IO.File.Delete(FilePath)
                End If
            End If
            Try
                ' Without Overwrite, an existing file is left as it is and the assignment does
                ' nothing.
                If IO.File.Exists(FilePath) = False Then
                    Using fs As New IO.FileStream(FilePath, IO.FileMode.Create)
                        fs.Write(value, 0, value.Length)
                        fs.Flush()
                        fs.Close()
                    End Using
                End If
            Catch ex As Exception
                ' A write that fails partway leaves no truncated file behind.
                IO.File.Delete(FilePath)
            End Try
        End Set
    End Property

    Public ReadOnly Property FileSTR(ByVal FilePath As String) As String
        Get
            Try
                ' FileShare.ReadWrite lets this read a file that another process still holds open
                ' for writing.
                Dim fs As New IO.FileStream(FilePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                Dim sr As New IO.StreamReader(fs)
                Dim r As String = sr.ReadToEnd()
                sr.Close()
                fs.Close()
                Return r
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property


	Public Function AppendByteToFileOnDisk(ByVal FilepathToAppendTo As String, ByRef Content() As Byte) As Boolean
		AppendByteToFileOnDisk = False
        ' Unlike the File setter, appending never creates the file: a missing path returns False.
        If IO.File.Exists(FilepathToAppendTo) Then
            Try
                Using fs As New IO.FileStream(FilepathToAppendTo, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.ReadWrite)
                    fs.Write(Content, 0, Content.Length)
                    fs.Flush()
                    fs.Close()
                End Using
                AppendByteToFileOnDisk = True
            Catch ex As Exception
                AppendByteToFileOnDisk = False
            End Try
        Else
            Return False
        End If
	End Function

    Public Function Merge2Files2Disk(ByVal File1 As String, ByVal file2 As String, ByVal OutputFile As String) As Boolean
        Merge2Files2Disk = False
        Try
            Dim B1() As Byte = File(File1)
            Dim B2() As Byte = File(file2)
            ' For example, inputs of 3 and 5 bytes give an upper bound of 7, so B3 holds 8 bytes
            ' and B2 starts at index 3. If either input is missing, its array is Nothing, .Length
            ' throws, and the result stays False.
            Dim B3(B1.Length + B2.Length - 1) As Byte
            B1.CopyTo(B3, 0)
            B2.CopyTo(B3, B1.Length)
            File(OutputFile, True) = B3
            ' Success means that the output file exists after the write; a failed write leaves none.
            Merge2Files2Disk = IO.File.Exists(OutputFile)
        Catch ex As Exception

        End Try
        Err.Clear()
    End Function
End Module
End Namespace
