''' <summary>
''' File and folder helpers built on a late-bound Scripting.FileSystemObject, which each function
''' creates for itself. Relative paths are made absolute with GetAbsolutePathName, so they resolve
''' against the current directory. CreateFolder and CreateFolderX replace a folder that already
''' exists by deleting it and its contents first. CreateFolderX also builds missing parent folders.
''' It finds the deepest existing ancestor and calls CreateFolder for each level below it.
''' </summary>
Module FileUtil
    Public Function CreateTempFile(Optional ByVal FileContent As String = Nothing) As String

        Dim FSO, NewFilename, fileobj, Folder
        FSO = CreateObject("Scripting.FileSystemObject")
        Folder = FSO.GetFolder(My.Application.Info.DirectoryPath)
        ' GetTempName gives a random name, and the file is created in the application's own
        ' folder.
        NewFilename = FSO.GetTempName() 'File name
        fileobj = Folder.CreateTextFile(NewFilename)

        ' A String argument is never DBNull, so this branch runs every time and the text stream is
        ' always closed here.
        If IsDBNull(FileContent) = False Then
            fileobj.Write(FileContent)
            fileobj.Close()
        End If

        CreateTempFile = Folder.Path & "\" & NewFilename
    End Function

    Public Function CreateFolder(ByVal DirPath As String) As Boolean
        Dim FSO
        FSO = CreateObject("Scripting.FileSystemObject")
        On Error GoTo Folder_Error
        DirPath = FSO.GetAbsolutePathName(DirPath)
        On Error GoTo 0
        If FSO.FolderExists(DirPath) Then
            ' Deleting first makes CreateFolder always leave an empty folder; errors from this
            ' delete are not trapped and go to the caller.
            FSO.DeleteFolder(DirPath)
        End If
        On Error GoTo Folder_Error
        FSO.CreateFolder(DirPath)
        On Error GoTo 0
        Return True
Folder_Error:

        Return False
    End Function
    Public Function CreateFolderX(ByVal DirPath As String) As Boolean
        Dim FSO
        Dim i As Integer
        Dim j As Integer
        Dim Path As String
        Dim PathX() As String
        Dim TmpPath(100) As String

        FSO = CreateObject("Scripting.FileSystemObject")

        On Error GoTo Folder_Error
        DirPath = FSO.GetAbsolutePathName(DirPath)
        On Error GoTo 0
        If FSO.FolderExists(DirPath) Then
            FSO.DeleteFolder(DirPath)
            On Error GoTo Folder_Error
            FSO.CreateFolder(DirPath)
            On Error GoTo 0
            Return True
        End If

        ' Example: "C:\a\b\c" splits into C:, a, b and c; going from deepest to shallowest, if
        ' "C:\a" is the first path found it creates "C:\a\b" and then "C:\a\b\c".
        PathX = Split(DirPath, "\")
        For i = UBound(PathX) To LBound(PathX) Step -1
            TmpPath(i) = ""
            For j = LBound(PathX) To i
                If Len(TmpPath(i)) = 0 Then
                    TmpPath(i) = PathX(j)
                Else
                    TmpPath(i) = TmpPath(i) & "\" & PathX(j)
                End If
            Next
            ' Prefixes deeper than i were already built by earlier passes of this downward loop,
            ' which is why TmpPath(j) can be used here.
            If IsFolderExist(TmpPath(i)) Then
                For j = i + 1 To UBound(PathX)
                    If CreateFolder(TmpPath(j)) = False Then
                        ' Exit Function returns the default False when a level cannot be created.
                        Exit Function
                    End If
                Next
                Exit For
            End If
        Next
        ' Also reached when no prefix exists, in which case nothing was created.
        Return True
Folder_Error:

        Return False
    End Function
    Public Sub DeleteFile(ByVal filepath As String)
        Dim FSO
        FSO = CreateObject("Scripting.FileSystemObject")

        filepath = FSO.GetAbsolutePathName(filepath)
        If FSO.FileExists(filepath) Then
            FSO.DeleteFile(filepath)
        End If
    End Sub
    Public Sub DeleteFolder(ByVal DirPath As String)
        Dim FSO
        FSO = CreateObject("Scripting.FileSystemObject")

        DirPath = FSO.GetAbsolutePathName(DirPath)
        If FSO.FolderExists(DirPath) Then
            FSO.DeleteFolder(DirPath)
        End If
    End Sub
    Public Function IsFileExist(ByVal filepath As String) As Boolean
        Dim FSO
        FSO = CreateObject("Scripting.FileSystemObject")
        filepath = FSO.GetAbsolutePathName(filepath)
        Return FSO.FileExists(filepath)
    End Function
    Public Function IsFolderExist(ByVal DirPath As String) As Boolean
        Dim FSO
        FSO = CreateObject("Scripting.FileSystemObject")
        DirPath = FSO.GetAbsolutePathName(DirPath)
        Return FSO.FolderExists(DirPath)
    End Function
End Module
