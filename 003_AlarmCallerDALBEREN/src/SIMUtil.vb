Namespace Global.AlarmCallerSCFCSharp

    ''' <summary>
    ''' Byte and text helpers for modem replies: nibbles, the ASCII check, and the GSM 03.38 default
    ''' alphabet to ASCII and back.
    ''' </summary>
    Friend Module SIMUtil

        ''' <summary>
        ''' The GSM 03.38 default alphabet: the character at position n is the one of GSM code n.
        ''' </summary>
        Private Const GSMAlphabet As String = "@£$¥èéùìòÇ" & vbLf & "Øø" & vbCr & "ÅåΔ_ΦΓΛΩΠΨΣΘΞ" & ChrW(27) & "ÆæßÉ !""#¤%&'()*+,-./0123456789:;<=>?¡ABCDEFGHIJKLMNOPQRSTUVWXYZÄÖÑÜ§¿abcdefghijklmnopqrstuvwxyzäöñüà"
        ''' <summary>
        ''' The escape pairs: ESC (27), then the code at the same position in GSMExtensionCodes.
        ''' </summary>
        Private Const GSMExtensionChars As String = vbFormFeed & "^{}\[~]|€"
        Private ReadOnly GSMExtensionCodes As Byte() = {&HA, &H14, &H28, &H29, &H2F, &H3C, &H3D, &H3E, &H40, &H65}
        Private Const QuestionMark As Byte = 63

        Public Function GetLowNibble(ByVal Value As Byte) As Integer
            Return Value And &HF
        End Function

        Public Function GetHighNibble(ByVal Value As Byte) As Integer
            Return (Value >> 4) And &HF
        End Function

        ''' <summary>
        ''' True when every character is below 128.
        ''' </summary>
        Public Function IsAsciiText(ByVal Text As String) As Boolean
            For Each character As Char In Text
                If AscW(character) >= 128 Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Converts GSM codes, escape pairs included, to ASCII; a character ASCII lacks becomes "?".
        ''' ASCIIBytes is always set. Returns the count of bytes written, 0 when nothing was converted.
        ''' </summary>
        Public Function GSMToASCIIBytes(ByVal GSMBytes() As Byte, ByRef ASCIIBytes() As Byte) As Integer
            Dim result As New List(Of Byte)
            Dim count As Integer = If(GSMBytes Is Nothing, 0, GSMBytes.Length)
            Dim index As Integer = 0
            Do While index < count
                Dim character As Char = "?"c
                Dim extension As Integer = -1
                If GSMBytes(index) = 27 AndAlso index + 1 < count Then
                    ' An escape code with no extension character stands for its default-alphabet one.
                    index += 1
                    extension = Array.IndexOf(GSMExtensionCodes, GSMBytes(index))
                End If
                If extension >= 0 Then
                    character = GSMExtensionChars(extension)
                ElseIf GSMBytes(index) < 128 Then
                    character = GSMAlphabet(GSMBytes(index))
                End If
                result.Add(If(AscW(character) < 128, CByte(AscW(character)), QuestionMark))
                index += 1
            Loop
            ASCIIBytes = result.ToArray()
            Return ASCIIBytes.Length
        End Function

        ''' <summary>
        ''' Converts ASCII to GSM codes, using escape pairs for the extension characters; a character
        ''' the GSM alphabet lacks becomes "?". GSMBytes is always set. Returns the count of bytes
        ''' written, 0 when nothing was converted.
        ''' </summary>
        Public Function ASCIIToGSMBytes(ByVal ASCIIBytes() As Byte, ByRef GSMBytes() As Byte) As Integer
            Dim result As New List(Of Byte)
            If ASCIIBytes IsNot Nothing Then
                For Each code As Byte In ASCIIBytes
                    Dim position As Integer = If(code < 128 AndAlso code <> 27, GSMAlphabet.IndexOf(ChrW(code)), -1)
                    Dim extension As Integer = If(code < 128, GSMExtensionChars.IndexOf(ChrW(code)), -1)
                    If position >= 0 Then
                        result.Add(CByte(position))
                    ElseIf extension >= 0 Then
                        result.Add(27)
                        result.Add(GSMExtensionCodes(extension))
                    Else
                        result.Add(QuestionMark)
                    End If
                Next
            End If
            GSMBytes = result.ToArray()
            Return GSMBytes.Length
        End Function

    End Module

End Namespace
