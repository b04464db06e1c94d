' Replacement for the Scripting runtime (FileSystemObject, TextStream, IOMode), which can't be had
' here: the members that CommSMS, CommSMSMain and FileUtil call, over System.IO.
Namespace Scripting

    Public Enum IOMode
        ForAppending = 8
    End Enum

    Public Class FileSystemObject

        Public Function GetAbsolutePathName(ByVal Path As String) As String
            Return System.IO.Path.GetFullPath(Path)
        End Function

        ''' <summary>
        ''' The folder that holds Path; "" when Path names no folder.
        ''' </summary>
        Public Function GetParentFolderName(ByVal Path As String) As String
            Return If(System.IO.Path.GetDirectoryName(Path), "")
        End Function

        Public Function FolderExists(ByVal FolderSpec As String) As Boolean
            Return System.IO.Directory.Exists(FolderSpec)
        End Function

        ''' <summary>
        ''' Makes one folder; it fails when the folder is already there or its parent isn't.
        ''' </summary>
        Public Sub CreateFolder(ByVal Path As String)
            If System.IO.Directory.Exists(Path) OrElse Not System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(Path)) Then
                Throw New System.IO.IOException("Cannot create folder " & Path)
            End If
            System.IO.Directory.CreateDirectory(Path)
        End Sub

        ''' <summary>
        ''' Deletes the folder with all it holds.
        ''' </summary>
        Public Sub DeleteFolder(ByVal FolderSpec As String)
            System.IO.Directory.Delete(FolderSpec, True)
        End Sub

        ''' <summary>
        ''' Deletes a file; a path that names no file, a folder's included, fails.
        ''' </summary>
        Public Sub DeleteFile(ByVal FileSpec As String)
            If Not System.IO.File.Exists(FileSpec) Then Throw New System.IO.FileNotFoundException("File not found", FileSpec)
            System.IO.File.Delete(FileSpec)
        End Sub

        Public Function CreateTextFile(ByVal FileName As String) As TextStream
            Return New TextStream(New System.IO.StreamWriter(FileName, False))
        End Function

        Public Function OpenTextFile(ByVal FileName As String, ByVal Mode As IOMode) As TextStream
            Return New TextStream(New System.IO.StreamWriter(FileName, Mode = IOMode.ForAppending))
        End Function

    End Class

    Public Class TextStream

        Private ReadOnly m_Writer As System.IO.StreamWriter

        Friend Sub New(ByVal Writer As System.IO.StreamWriter)
            m_Writer = Writer
        End Sub

        Public Sub Write(ByVal Text As String)
            m_Writer.Write(Text)
        End Sub

        Public Sub WriteLine(ByVal Text As String)
            m_Writer.Write(Text & vbCrLf)
        End Sub

        Public Sub Close()
            m_Writer.Close()
        End Sub

    End Class

End Namespace
