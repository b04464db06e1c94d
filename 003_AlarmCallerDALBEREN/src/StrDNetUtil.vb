Module StrDNetUtil

    ''' <summary>
    ''' InStr matches the whole delimiter and only its first occurrence, so Split2("a=b=c", "=")
    ''' gives "a" and "b=c". When the delimiter is absent the result is False and tmpString1
    ''' receives the whole source.
    ''' </summary>
    Public Function Split2(tmpSourceString As String, tmpDelimiter As String, ByRef tmpString1 As String, ByRef tmpString2 As String) As Boolean
        '函数功能：
        'string1,delimiter,string2
        'find the first character of the delimiter in the string1,
        'mstring1 will receive string to the left of the delimiter in string1
        'mstring2 will receive string to the right of the delimiter in string1
        'first try to find the delimiter
        'if found, see which part of the string has the delimiter in it
        'if the delimiter is at the beginning of the string,
        'mstring1 will get a null string
        'mstring2 will get the rest of the source string
        'if the delimiter is the last part of the string,
        'mstring1 will get all but the delimiter
        'mstring2 will get a null string
        'if the delimiter is in the middle of the string,
        'this function will work as delimiter indicates
        'return 0 if delimiter was not found
        'return 1 if delimiter was found

        Dim intStrLen As Integer = Len(tmpSourceString)
        Dim intCharLocation As Integer

        If intStrLen = 0 Then
            tmpString1 = Space(0)
            tmpString2 = Space(0)
            Split2 = False
            Exit Function

        Else
            intCharLocation = InStr(1, tmpSourceString, tmpDelimiter)
            If intCharLocation > 0 Then
                Split2 = True
                ' If the source starts with the delimiter, "=" alone gives two empty parts and
                ' "=x" gives "" and "x".
                If intCharLocation = 1 Then
                    ' Quotes found in beginning of string
                    If intStrLen = 1 Then
                        ' if the string length is 1, then we had an EOS
                        tmpString1 = Space(0)
                        tmpString2 = Space(0)
                    Else
                        ' otherwise, return an EOS and the rest of the string
                        tmpString1 = Space(0)
                        tmpString2 = Mid(tmpSourceString, Len(tmpDelimiter) + 1)
                    End If

                ElseIf (intCharLocation + Len(tmpDelimiter) - 1) >= intStrLen Then
                    ' Quotes found in end of string
                    tmpString1 = Mid(tmpSourceString, 1, intCharLocation - 1)
                    tmpString2 = Space(0)
                Else
                    ' Quotes found in the middle of the string
                    tmpString1 = Mid(tmpSourceString, 1, intCharLocation - 1)
                    tmpString2 = Mid(tmpSourceString, intCharLocation + Len(tmpDelimiter))
                End If
                Exit Function

            Else
                Split2 = False
                tmpString1 = tmpSourceString
                tmpString2 = Space(0)
                Exit Function

            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the text between the first left delimiter and the first right delimiter after it.
    ''' For example, "x[Main]y" gives "Main" and "[]" gives an empty string. Returns Nothing when
    ''' the source is empty or either delimiter is missing.
    ''' </summary>
    Public Function GetQuotedString(tmpSourceString As String, tmpLeftDelimiter As String, tmpRightDelimiter As String) As String

        Dim param1 As String = Space(0)
        Dim param2 As String = Space(0)

        If Len(tmpSourceString) = 0 Then
            Return Nothing

        ElseIf Split2(tmpSourceString, tmpLeftDelimiter, param1, param2) = False Then
            ' 先用左定界符切分一次，得到母串右侧的子串。
            Return Nothing

        ElseIf Split2(param2, tmpRightDelimiter, param1, param2) = False Then
            Return Nothing

        Else
            Return param1

        End If

    End Function

End Module
