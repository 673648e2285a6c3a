''' <summary>
''' Adds ZUGFeRD metadata to the XMP file named on the command line and prints the result.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim bOut() As Byte = JalroMex.NET.easyXMP.XMP_AddZUGFeRD(IO.File.ReadAllBytes(args(0)))
        Console.WriteLine(Text.Encoding.UTF8.GetString(bOut))
    End Sub
End Module
