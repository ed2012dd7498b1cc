' Locates an installation file or folder by name, searching outward from the folder that holds the
' calling assembly, and raises InstallationException when nothing matches. The two public
' properties share one search and differ only in the existence test they pass to it.
Imports System.IO
Imports System.Reflection

''' <summary>
''' When the installation was found to be incorrect
''' </summary>
Public Class InstallationException
    Inherits Exception
    Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub
End Class


Public Module Installation

    ''' <summary>
    ''' Generates the full path and file name of an installation file relative to the program installation folder
    ''' </summary>
    ''' <value>The relative path and file name of an installation file relative to the program installation folder</value>
    ''' <remarks>The search is performed first in all folders (non-recursive) on the level of the assembly path,
    ''' then, if not found, on the level above and so on up to the installation folder (the drive's root folder).
    ''' </remarks>
    Public ReadOnly Property FullPathToFile(ByVal fileName As String) As String
        Get
            Return fullPathTo(fileName, AddressOf fileExists)
        End Get
    End Property
    ''' <summary>
    ''' Generates the full path to an installation directory relative to the program installation folder
    ''' </summary>
    ''' <value>The whole path to an installation directory relative to the program installation folder</value>
    ''' <remarks>The search is performed first in all folders (non-recursive) on the level of the assembly path,
    ''' then, if not found, on the level above and so on up to the installation folder (the drive's root folder).
    ''' </remarks>
    Public ReadOnly Property FullPathToDirectory(ByVal dirName As String) As String
        Get
            Return fullPathTo(dirName, AddressOf directoryExists)
        End Get
    End Property

    Private Function fileExists(ByVal str As String) As Boolean
        Return File.Exists(str)
    End Function

    Private Function directoryExists(ByVal str As String) As Boolean
        Return Directory.Exists(str)
    End Function

    Private Delegate Function StringPredicate(ByVal str As String) As Boolean

    ''' <summary>
    ''' At each level, every immediate subfolder is checked first and then the folder itself,
    ''' before the search moves to the parent; it stops when GetParent returns Nothing above the
    ''' root. Example: for an assembly in Setup\bin, tool.xsl is tried in each Setup\bin\*\
    ''' folder, then in Setup\bin, then in each Setup\*\ folder, then in Setup, and so on
    ''' upward.
    ''' </summary>
    Private ReadOnly Property fullPathTo(ByVal fileName As String, ByVal crit As StringPredicate) As String
        Get
            ' The start folder comes from the calling assembly's location, so results depend
            ' on where that assembly file sits, not on the current directory.
            Dim _
                assemblyPath As String = Assembly.GetCallingAssembly.Location, _
                guessedPath As String, _
                folderGuess As String, _
                dirEntry As DirectoryInfo
            Dim dirInfo As DirectoryInfo = Directory.GetParent(assemblyPath)
            Do Until dirInfo Is Nothing
                ' The first match wins, in the order GetDirectories returns the subfolders;
                ' fileName may itself hold a relative subpath, since it is simply joined with
                ' a backslash.
                For Each dirEntry In dirInfo.GetDirectories
                    folderGuess = dirEntry.FullName & "\" & fileName
                    If crit(folderGuess) Then Return folderGuess
                Next
                guessedPath = dirInfo.FullName & "\" & fileName
                If crit(guessedPath) Then Return guessedPath
                dirInfo = Directory.GetParent(dirInfo.FullName)
            Loop
            Throw New InstallationException(fileName & " could not be found relative to the application's location")
        End Get
    End Property
End Module
