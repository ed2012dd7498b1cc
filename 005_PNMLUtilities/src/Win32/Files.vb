' Opens a file with whatever program Windows associates with it. When that launch throws, it falls
' back to the shell's Open With dialog for the same file.
Namespace Win32

    Public Module Files

        ''' <summary>
        ''' Represents the exception thrown when a file cannot be opened by the associated application.
        ''' </summary>
        Public Class OpenWithException
            Inherits ApplicationException
            ''' <summary>
            ''' Initializes an instance
            ''' </summary>
            ''' <param name="fileName">The file that could not be opened</param>
            ''' <param name="innerException">The cause of the exception</param>
            Sub New(ByVal fileName As String, ByVal innerException As Exception)
                MyBase.New(fileName, innerException)
            End Sub
        End Class

        ''' <summary>
        ''' Opens a given fileName with its associated application in Windows
        ''' </summary>
        ''' <param name="fileName">The fileName to open with the associated application in Windows.</param>
        ''' <remarks>No known exception protection.</remarks>
        Public Sub OpenWith(ByVal fileName As String)
            Try
                ' Starting a document name rather than an executable lets the shell pick the
                ' associated program; any exception here, such as a missing association, sends
                ' control to the fallback.
                Process.Start(fileName)
            Catch ex As Exception
                ' An exception from this second start is not caught and reaches the caller.
                Dim psi As New ProcessStartInfo("rundll32.exe", _
                    "shell32.dll,OpenAs_RunDLL " + fileName)
                Process.Start(psi)
            End Try
        End Sub
    End Module
End Namespace
