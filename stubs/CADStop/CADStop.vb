' A plain stand-in for the Ctrl+Alt+Del interceptor component (CADStop), which is not part of these
' files and not to be had. It holds only the members servicehelper.InstallCadStop calls, and they
' do nothing.
Namespace Selravio.Library
    Public Class CADStop
        ''' <summary>
        ''' Would install the interceptor's files; the stand-in has none.
        ''' </summary>
        Public Sub InstallFiles()
        End Sub

        ''' <summary>
        ''' Would end the running interceptor so new files take effect; the stand-in runs none.
        ''' </summary>
        Public Sub KillInterceptor()
        End Sub
    End Class
End Namespace
