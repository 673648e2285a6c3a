Option Explicit On
Module FileIO

#Region " FileIO Functions "
    ''' <summary>
    ''' Gets the file from disk
    ''' </summary>
    ''' <param name="FilePath">The path of the file to find</param>
    ''' <value>The content of the file.</value>
    Public Property File(ByVal FilePath As String, Optional ByVal Overwrite As Boolean = False) As Byte()
        Get
            Try
                If System.IO.File.Exists(FilePath) Then
                    Dim fi As New System.IO.FileInfo(FilePath)
                    Dim FSize As Long = fi.Length
                    Using fileStream As New System.IO.FileStream(FilePath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                        Dim rawData() As Byte
                        Dim binaryReader As New System.IO.BinaryReader(fileStream)
                        ' The length is converted to Integer, so a file of 2 GB or more fails the
                        ' conversion and the getter returns Nothing.
                        rawData = binaryReader.ReadBytes(FSize)
                        binaryReader.Close()
                        fileStream.Close()
                        Return rawData
                    End Using
                End If
            Catch ex As Exception

            End Try
        End Get
        Set(ByVal value As Byte())
            ' Without Overwrite an existing file is kept and the value is dropped; the delete is
            ' outside the Try, so a failed delete reaches the caller.
            If Overwrite = True Then
                If System.IO.File.Exists(FilePath) Then
                    System.IO.File.Delete(FilePath)
                End If
            End If
            Try
                If Not System.IO.File.Exists(FilePath) Then
                    Using fileStream As New System.IO.FileStream(FilePath, System.IO.FileMode.Create)
                        fileStream.Write(value, 0, value.Length)
                        fileStream.Flush()
                        fileStream.Close()
                    End Using
                End If
            Catch ex As Exception
                ' A write that fails partway leaves no truncated file behind.
                System.IO.File.Delete(FilePath)
            End Try
        End Set
    End Property

    Public ReadOnly Property FileSTR(ByVal FilePath As String) As String
        Get
            Try
                ' FileShare.ReadWrite allows reading a file that another process holds open for
                ' writing.
                Dim fileStream As New System.IO.FileStream(FilePath, IO.FileMode.Open, System.IO.FileAccess.Read, IO.FileShare.ReadWrite)
                Dim strInput As New System.IO.StreamReader(fileStream)
                Dim dataASString As String = strInput.ReadToEnd()
                strInput.Close()
                fileStream.Close()
                Return dataASString
            Catch ex As Exception
                'Something wrong, return nothing
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Appends bytes to a file on disk
    ''' </summary>
    ''' <param name="FilepathToAppendTo">The path to the file that should be updated.</param>
    ''' <param name="Content">The content that should be appended</param>
    ''' <returns>True if update is successful or false otherwise.</returns>
    Public Function AppendByteToFileOnDisk(ByVal FilepathToAppendTo As String, ByRef Content As Byte()) As Boolean
        ' A missing file yields False; this never creates the file.
        AppendByteToFileOnDisk = False
        Dim UpdateWasSuccessful As Boolean = False
        If System.IO.File.Exists(FilepathToAppendTo) Then
            Try
                Using fls As New System.IO.FileStream(FilepathToAppendTo, IO.FileMode.Append, System.IO.FileAccess.Write, IO.FileShare.ReadWrite)
                    fls.Write(Content, 0, Content.Length)
                    fls.Flush()
                    fls.Close()
                End Using
                UpdateWasSuccessful = True
            Catch ex As Exception
                UpdateWasSuccessful = False
                'Something changed.
            End Try
        Else
            Return False
            'File does not exist
        End If
        Return UpdateWasSuccessful
    End Function

    ''' <summary>
    ''' Adds file 2 to file 1 and save it to a new file on the disk
    ''' </summary>
    ''' <param name="File1">Initial file to read from</param>
    ''' <param name="file2">Last file to read from (stick to the end)</param>
    ''' <param name="OutputFile">File to save content to</param>
    ''' <returns>True if the combining was successful, false otherwise</returns>
    Public Function Merge2Files2Disk(ByVal File1 As String, ByVal file2 As String, ByVal OutputFile As String) As Boolean
        Merge2Files2Disk = False
        Try

            ' A missing input returns Nothing, and taking its Length throws, which ends in False.
            Dim Content1 As Byte() = File(File1)
            Dim Content2 As Byte() = File(file2)
            ' The upper bound is the total length minus one, e.g. 10 and 5 bytes give bound 14 and
            ' 15 bytes; two empty files give an empty array.
            Dim MergedBytes(Content1.Length + Content2.Length - 1) As Byte
            Content1.CopyTo(MergedBytes, 0)
            Content2.CopyTo(MergedBytes, Content1.Length)
            File(OutputFile, True) = MergedBytes
            ' Success is judged only by the output file existing afterwards.
            Merge2Files2Disk = System.IO.File.Exists(OutputFile)
        Catch ex As Exception

        End Try
        Err.Clear()
    End Function

#End Region

End Module
