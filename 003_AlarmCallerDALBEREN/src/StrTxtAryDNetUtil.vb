' Moves text between files, whole strings and line arrays. Files are read and written with
' Encoding.Default. Arrays are joined with a CRLF after every line, so a file passed through
' Txt2Ary and then ary2txt comes back with CRLF-terminated lines.
Imports System.IO
Imports System.Text

Module StrTxtAryDNetUtil

    Public Function txt2str(tmpTxtFilePath As String) As String

        Dim strWholeFile As String
        Dim myStreamReader As StreamReader

        ' A missing file reads as an empty string rather than raising an error.
        If File.Exists(tmpTxtFilePath) = False Then
            Return Space(0)

        Else
            myStreamReader = New StreamReader(tmpTxtFilePath, Encoding.Default)
            strWholeFile = myStreamReader.ReadToEnd()
            myStreamReader.Close()
            Return strWholeFile

        End If

    End Function

    Public Sub str2txt(tmpstrFileContent As String, tmpTxtFilePath As String)

        Dim myFile As FileStream
        Dim myStreamWriter As StreamWriter

        ' 检查数据文件是否已存在
        If File.Exists(tmpTxtFilePath) Then
            ' The FileMode.CreateNew open below throws if the file still exists, so the old file
            ' has to be removed first.
            FileIODNetUtil.RemoveFile(tmpTxtFilePath, 5)
        End If

        ' 如当前目录中不存在文件 C:\MyFile.txt，
        myFile = New FileStream(tmpTxtFilePath, FileMode.CreateNew)
        ' 则，new FileStream 将创建一个新的。
        myStreamWriter = New StreamWriter(myFile, Encoding.Default)

        myStreamWriter.Write(tmpstrFileContent)
        ' 刷新缓冲区
        myStreamWriter.Flush()
        ' 关闭文件
        myStreamWriter.Close()
        myFile.Close()

    End Sub

    ''' <summary>
    ''' Splits on CR, LF or CRLF through StringReader.ReadLine. A final line break adds no empty
    ''' entry, so "a" CRLF CRLF "b" CRLF gives {"a", "", "b"}. Empty input returns Nothing, not an
    ''' empty array.
    ''' </summary>
    Public Function str2ary(tmpSourceString As String) As String()

        Dim ary() As String = Nothing
        Dim ary_i As Integer

        If Len(tmpSourceString) = 0 Then
            Return Nothing

        End If

        ' 创建一个 StringReader：
        Dim strMyReader As New System.IO.StringReader(tmpSourceString)

        Dim strReadLineTemp As String
        ary_i = 0
        strReadLineTemp = strMyReader.ReadLine()
        While Not strReadLineTemp Is Nothing
            ' The array grows by one element per line, and the existing elements are copied each
            ' time.
            ReDim Preserve ary(ary_i)
            ary(ary_i) = strReadLineTemp
            ary_i += 1
            strReadLineTemp = strMyReader.ReadLine()

        End While

        ' 关闭 StringReader：
        strMyReader.Close()

        Return ary

    End Function

    Public Function ary2str(tmpAryLineText() As String) As String

        If tmpAryLineText Is Nothing Then
            Return Space(0)

        Else
            Dim strLine As String
            Dim strTotalText As String = Space(0)
            For Each strLine In tmpAryLineText
                ' Every line gets a CRLF, including the last. A Nothing array gives an empty
                ' string.
                strTotalText &= strLine & vbCrLf

            Next strLine
            Return strTotalText

        End If

    End Function

    Public Function Txt2Ary(tmpTxtFilePath As String) As String()

        Dim str As String

        If File.Exists(tmpTxtFilePath) = False Then
            Return Nothing

        Else
            str = txt2str(tmpTxtFilePath)
            ' An empty file gives Nothing, just as a missing one does.
            If Len(str) = 0 Then
                Return Nothing

            Else
                Return str2ary(str)

            End If
        End If

    End Function

    Public Sub ary2txt(tmparyLineText() As String, tmpTxtFilePath As String)

        Dim str As String

        If File.Exists(tmpTxtFilePath) Then
            FileIODNetUtil.RemoveFile(tmpTxtFilePath, 5)
        End If

        str = ary2str(tmparyLineText)
        str2txt(str, tmpTxtFilePath)

    End Sub

End Module
