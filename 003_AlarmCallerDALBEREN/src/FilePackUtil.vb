' Stores strings in files packed by the native DPack and XPack routines. str2txtx adds two null
' characters, encodes with the system default code page, packs the bytes in place and writes them
' out. txtx2str reads all bytes, unpacks them in place, and decodes everything except the final
' two bytes. Those two bytes come from the null characters appended on write.
Option Strict Off
Option Explicit On
Class FilePackUtil
    Public Declare Function GetSystemDefaultLCID Lib "kernel32" () As Integer
    Public Declare Sub XPack Lib "AUX32.dll" (ByVal myByteAry() As Byte, ByVal StringLen As Integer)
    Public Declare Sub DPack Lib "AUX32.dll" (ByVal myByteAry() As Byte, ByVal StringLen As Integer)

    Public Shared Function txtx2str(ByVal tmpFilePath As String) As String
        If Not System.IO.File.Exists(tmpFilePath) Then
            Return Space(0)
        End If

        Dim BinFileS As System.IO.FileStream
        Dim BinFileR As System.IO.BinaryReader
        Dim myByteAry() As Byte

        BinFileS = New System.IO.FileStream(tmpFilePath, IO.FileMode.Open, IO.FileAccess.Read)
        BinFileR = New System.IO.BinaryReader(BinFileS)
        ' Reads the whole file at once; the Long length is narrowed to Integer by implicit
        ' conversion.
        myByteAry = BinFileR.ReadBytes(BinFileS.Length)

        BinFileS.Close()
        ' DPack works on the array in place, and the unpacked bytes are what get decoded below.
        FilePackUtil.DPack(myByteAry, myByteAry.Length)
        Dim tmpstr As String
        ' Dropping the last two bytes removes the two null characters added by str2txtx; a file
        ' shorter than two bytes gives a negative count and throws.
        tmpstr = System.Text.Encoding.Default.GetString(myByteAry, 0, myByteAry.Length - 2)
        Return tmpstr

    End Function

    Public Shared Function str2txtx(ByVal tmpFileContent As String, ByVal tmpFilePath As String) As Boolean
        '如果檔案存在先刪除.
        If System.IO.File.Exists(tmpFilePath) Then
            FileIODNetUtil.RemoveFile(tmpFilePath)
        End If

        Dim myByteAry() As Byte
        Dim myByteAry2() As Byte
        ' The two trailing nulls are the bytes txtx2str trims off after unpacking.
        myByteAry2 = System.Text.Encoding.Default.GetBytes(tmpFileContent & vbNullChar & vbNullChar)
        XPack(myByteAry2, myByteAry2.Length)
        myByteAry = myByteAry2

        Dim BinFileS As System.IO.FileStream
        Dim BinFileW As System.IO.BinaryWriter

        ' OpenOrCreate does not truncate, so this write relies on RemoveFile having already
        ' removed any earlier file.
        BinFileS = New System.IO.FileStream(tmpFilePath, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
        BinFileW = New System.IO.BinaryWriter(BinFileS, System.Text.Encoding.ASCII)
        BinFileW.Write(myByteAry)
        BinFileW.Close()

        Return True
    End Function
End Class
