' Replacement for the Scripting runtime (FileSystemObject, TextStream, IOMode), which can't be had
' here: the members that CommSMS and CommSMSMain call, over System.IO.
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
