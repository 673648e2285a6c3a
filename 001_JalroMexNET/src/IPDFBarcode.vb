Imports System.Runtime.InteropServices

<Serializable()> Public Module Win32Functions
    ''' <summary>
    ''' A False return leaves its cause for Marshal.GetLastWin32Error. Both paths must be on the
    ''' same NTFS volume, and lpSecurityAttributes should be IntPtr.Zero.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> Function CreateHardLink(ByVal lpFileName As String, ByVal lpExistingFileName As String, ByVal lpSecurityAttributes As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' With bFailIfExists True the call fails rather than overwrite an existing target.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> Function CopyFile(ByVal lpExistingFileName As String, ByVal lpNewFileName As String, ByVal bFailIfExists As Boolean) As Boolean
    End Function
    ''' <summary>
    ''' Returns -1 on failure, because the Win32 failure value 0xFFFFFFFF is read as a signed
    ''' Integer, so check for -1 before testing attribute bits.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> Function GetFileAttributes(ByVal lpFileName As String) As Integer
    End Function

End Module

''' <summary>
''' BarCodeImageBA takes X and Y ByRef, so an implementation may change the caller's variables.
''' </summary>
Public Interface iPDFBarcode

    ''' <summary>
    ''' Opzione: Crea una pagina nel nuovo documento e scrive un BarCode sulla base di un documento importato
    ''' </summary>
    ''' <value>[IDDocImportato], [IDPagina], coordinate del codice</value>
    ''' <returns>Documento PDF rappresentatno il BarCode</returns>
    ''' <remarks>Il BarCode é estratto da un documento PDF importato. 
    ''' I documenti devono essere identificati con un intero positivo
    ''' </remarks>
    ReadOnly Property NewDocumentBA(Optional ByVal X As Single = 0.0, Optional ByVal Y As Single = 0.0) As Byte()

    ''' <summary>
    ''' Versione della dll di gestione del barcode
    ''' </summary>
    ''' <returns>Un intero esadecimale esadecimale nella forma 0x0814 => versione 0.8, maggio 2014</returns>
    Function info() As Integer

    ''' <summary>
    ''' Opzione: Crea una pagina nel nuovo documento e scrive un nuovo BarCode
    ''' </summary>
    ''' <param name="Content">STRING. Contenuto del BarCode</param>
    ''' <param name="X">Margine sinistro del codice. Default=0</param>
    ''' <param name="Y">Margine inferiore del codice. Default=0</param>
    ''' <returns>Documento PDF rappresentatno il BarCode</returns>
    ''' <remarks>the caller should dispose the stream object.</remarks>
    Function BarCodeImageBA(Optional ByVal Content As String = "Selravio", Optional ByRef X As Single = 0.0, Optional ByRef Y As Single = 0.0, Optional DoUTF As Boolean = True) As Byte()

End Interface
