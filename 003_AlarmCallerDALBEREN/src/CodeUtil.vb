' Converts text to and from a hex form in which each UTF-16 code unit is written as four hex
' digits, high byte first. UnicodeHex2Str reads the digits in groups of four and rebuilds the
' little-endian byte array that Encoding.Unicode decodes. Str2UnicodeHex walks the string one code
' unit at a time and writes its two bytes in the reverse order.
Option Strict Off
Option Explicit On

Imports AlarmCallerSCFCSharp

Module CodeUtil
	
	'function to translate unicode text stored in a string to an appropriate unicode string
	Public Function UnicodeHex2Str(ByVal tmpSourceHexCode As String) As String
		Dim n As Integer
		Dim counter As Integer
		Dim bytetotalinit() As Byte
		Dim fcode As String
        Dim bytehigh As Byte
        Dim bytelow As Byte
        Dim fcodehigh As String

        If Len(tmpSourceHexCode) = 0 Then
            UnicodeHex2Str = Space(0)
        Else
            UnicodeHex2Str = Space(0)
            n = 1
            counter = 0
            ' Each pass reads four hex digits and adds two bytes, so counter is always twice the
            ' number of groups read.
            Do While n <= Len(tmpSourceHexCode)
                fcodehigh = "&H" & Mid(tmpSourceHexCode, n + 2, 2)
                fcode = "&H" & Mid(tmpSourceHexCode, n + 0, 2)
                bytehigh = CByte(Val(fcodehigh))
                bytelow = CByte(Val(fcode))

                ' The array grows by two each pass. A group's second digit pair goes to the even
                ' index and its first pair to the odd one, so "0041" becomes bytes 41 00, which
                ' Encoding.Unicode reads as "A".
                ReDim Preserve bytetotalinit(counter + 1)
                bytetotalinit(counter) = bytehigh
                bytetotalinit(counter + 1) = bytelow
                n = n + 4
                counter = counter + 2
            Loop
			UnicodeHex2Str = System.Text.Encoding.Unicode.GetString(bytetotalinit)
		End If
		
	End Function
	
	'function to translate unicode string into hex for communication
	Public Function Str2UnicodeHex(ByVal tmpSourceString As String) As String
		Dim nonasciibyte() As Byte
		Dim n As Integer
		Dim temp As String
		Dim fourEbyte1 As Integer
		Dim fourEbyte2 As Integer
		Dim fourEbyte3 As Integer
		Dim fourEbyte4 As Integer
		
		If Len(tmpSourceString) = 0 Then
			Str2UnicodeHex = Space(0)
		Else
			Str2UnicodeHex = Space(0)
			For n = 1 To Len(tmpSourceString)
				temp = Mid(tmpSourceString, n, 1)
                ' Mid returns one UTF-16 code unit, so GetBytes yields a two-byte little-endian
                ' pair, for example 41 00 for "A".
                nonasciibyte = System.Text.Encoding.Unicode.GetBytes(temp)

                fourEbyte4 = SIMUtil.GetLowNibble(nonasciibyte(1))
                fourEbyte3 = SIMUtil.GetHighNibble(nonasciibyte(1))
                fourEbyte2 = SIMUtil.GetLowNibble(nonasciibyte(0))
                fourEbyte1 = SIMUtil.GetHighNibble(nonasciibyte(0))
				' The nibbles of byte 1 are written before those of byte 0, so "A" becomes "0041",
				' the high-byte-first layout that UnicodeHex2Str reads back.
				Str2UnicodeHex = Str2UnicodeHex & Hex(fourEbyte3) & Hex(fourEbyte4) & Hex(fourEbyte1) & Hex(fourEbyte2)
			Next 
		End If
	End Function
End Module
