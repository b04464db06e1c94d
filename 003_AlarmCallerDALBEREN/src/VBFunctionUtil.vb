''' <summary>
''' Byte-counted counterparts of Len, Left, Right and Mid. Each encodes the string with
''' Encoding.Default and measures or slices the byte array, so lengths and offsets count bytes, and
''' a cut can fall inside a multi-byte character.
''' </summary>
Module VBFunctionUtil

    Public Function LenB(tmpString As String) As Integer

        Dim bytBuffer() As Byte = System.Text.Encoding.Default.GetBytes(tmpString)
        Return bytBuffer.Length

    End Function

    Public Function LeftB(tmpString As String, tmpLength As Integer) As String

        '定义缓冲区
        Dim strTemp As String = Space(0)
        ' 将字符串编码成字节流，并为字节流申请存储空间 
        Dim bytBuffer() As Byte = System.Text.Encoding.Default.GetBytes(tmpString)
        strTemp = System.Text.Encoding.Default.GetString(bytBuffer, 0, tmpLength)
        Return strTemp

    End Function

    Public Function RightB(tmpString As String, tmpLength As Integer) As String

        '定义缓冲区
        Dim strTemp As String = Space(0)
        ' 将字符串编码成字节流，并为字节流申请存储空间 
        Dim bytBuffer() As Byte = System.Text.Encoding.Default.GetBytes(tmpString)
        ' The slice starts at Length - tmpLength, so 10 bytes with tmpLength 3 decodes offsets 7
        ' to 9. A length larger than the byte count makes GetString throw.
        strTemp = System.Text.Encoding.Default.GetString(bytBuffer, bytBuffer.Length - tmpLength, tmpLength)
        Return strTemp

    End Function

    Public Function MidB(tmpString As String, tmpStart As Integer, tmpLength As Integer) As String

        '定义缓冲区
        Dim strTemp As String = Space(0)
        ' 将字符串编码成字节流，并为字节流申请存储空间 
        Dim bytBuffer() As Byte = System.Text.Encoding.Default.GetBytes(tmpString)
        ' tmpStart is 1-based like Mid, so MidB(s, 3, 2) decodes the bytes at offsets 2 and 3.
        strTemp = System.Text.Encoding.Default.GetString(bytBuffer, tmpStart - 1, tmpLength)
        Return strTemp

    End Function

End Module
