Imports System
Imports System.IO
Imports System.Security.Permissions
Imports System.Security.Cryptography

Module FileIO
    ''' <summary>
    ''' The getter returns the whole file as bytes, or Nothing when the file is missing or cannot be
    ''' read. The setter writes only when no file exists at the path, unless Overwrite deletes the
    ''' existing file first.
    ''' </summary>
    Property File(ByVal FilePath As String, Optional ByVal Overwrite As Boolean = False) As Byte()
        Get
            ' Open file to be read
            Dim fileContent() As Byte = Nothing

            Try
                If System.IO.File.Exists(FilePath) Then
                    Dim fInfo As New FileInfo(FilePath)
                    Dim numBytes As Long = fInfo.Length
                    Using fStream As New FileStream(FilePath, FileMode.Open, FileAccess.Read)

                        Dim br As New BinaryReader(fStream)
                        ' A length above Integer.MaxValue makes CType throw; the exception is caught
                        ' and the getter returns Nothing.
                        Dim data As Byte() = br.ReadBytes(CType(numBytes, Integer))

                        br.Close()
                        fStream.Close()
                    End Using

                    fileContent = data
                End If
            Catch ex As Exception
            End Try

            Return fileContent
        End Get
        Set(ByVal value() As Byte)
            ' Create or over-write file with byte array
            ' This can also be used to create an empty file
            If Overwrite = True AndAlso IO.File.Exists(FilePath) Then
                ' The delete sits outside the Try, so a failure here reaches the caller.
                System.IO.File.Delete(FilePath)
            End If

            Try
                ' Verify a file by the same name doesn't already exist
                If Not System.IO.File.Exists(FilePath) Then
                    Using fStream As New FileStream(FilePath, FileMode.Create)

                        ' Without Overwrite an existing file is kept and the value is dropped
                        ' silently.
                        fStream.Write(value, 0, value.Length)
                        fStream.Flush()

                        fStream.Close()
                    End Using
                End If
            Catch ex As Exception
                ' A write that fails partway leaves no truncated file behind.
                System.IO.File.Delete(FilePath)
            End Try
        End Set
    End Property

    ReadOnly Property FileSTR(ByVal FilePath As String) As String
        Get
            Dim fileContent As String

            Try
                Dim fs As FileStream
                ' FileShare.ReadWrite allows reading a file that another process holds open for
                ' writing; any failure makes the getter return Nothing.
                fs = New FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim sr As StreamReader
                sr = New StreamReader(fs)
                fileContent = sr.ReadToEnd()

                sr.Close()
                fs.Close()

                Return fileContent
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Appends only to a file that already exists and returns False when the file is missing or the
    ''' write fails; Content is never reassigned despite ByRef.
    ''' </summary>
    Function AppendByteToFileOnDisk(ByVal FilepathToAppendTo As String, ByRef Content As Byte()) As Boolean
        Dim success As Boolean = False

        If System.IO.File.Exists(FilepathToAppendTo) Then

            Try
                Using fStream As New FileStream(FilepathToAppendTo, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                    fStream.Write(Content, 0, Content.Length)
                    fStream.Flush()

                    fStream.Close()
                End Using

                success = True
            Catch ex As Exception
                success = False
            End Try
        Else
            Return False
        End If

        Return success
    End Function

    Function Merge2Files2Disk(ByVal File1 As String, ByVal file2 As String, ByVal OutputFile As String) As Boolean

        Dim success As Boolean = False

        Try

            ' A missing input gives Nothing, so the Length below throws, the exception is caught,
            ' and the function returns False.
            Dim Filecontent() As Byte = File(File1, False)
            Dim Filecontent2() As Byte = File(file2, False)

            ' The upper bound is the total length minus one: 3 and 4 bytes give MergedBytes(6),
            ' which is 7 elements.
            Dim MergedBytes(Filecontent.Length + Filecontent2.Length - 1) As Byte

            Filecontent.CopyTo(MergedBytes, 0)
            Filecontent2.CopyTo(MergedBytes, Filecontent.Length)


            ' Overwrite True replaces any existing output, and success only reflects whether the
            ' output file exists afterwards.
            File(OutputFile, True) = MergedBytes

            success = System.IO.File.Exists(OutputFile)
        Catch ex As Exception

        End Try

        Err.Clear()

        Return success
    End Function


End Module
