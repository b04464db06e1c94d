''' <summary>
''' Reads and writes keys in INI-style text held in a string, made of "[Section]" headers and
''' "key=value // remark" lines. Both public functions split the text with StrTxtAryDNetUtil.str2ary
''' and parse each candidate line with SplitSettingLine. A section is matched by comparing the
''' trimmed text between a line's first "[" and the following "]" without regard to case.
''' WriteSettingString changes the caller's string through ByRef, and when the section exists it
''' rebuilds the string with ary2str, so every line then ends in CRLF.
''' </summary>
Module SettingDNetUtil

    ''' <summary>
    ''' Returns the value of the first matching key in the first matching section, with keys also
    ''' compared without regard to case. An empty text, a missing section or a missing key all give
    ''' tmpDefaultValue.
    ''' </summary>
    Public Function ReadSettingString(tmpSettingString As String, tmpSection As String, tmpKey As String, Optional tmpDefaultValue As String = Nothing) As String

        Dim aryLineText() As String
        Dim blnKeyFound As Boolean
        Dim blnSectionFound As Boolean
        Dim strKey As String = Space(0)
        Dim strLine As String
        Dim strValue As String = Space(0)
        Dim strTmp2 As String
        Dim strTmp3 As String

        strTmp3 = Space(0)
        If Len(tmpSettingString) = 0 Then
            ReadSettingString = tmpDefaultValue
            Exit Function
        End If
        
        aryLineText = StrTxtAryDNetUtil.str2ary(tmpSettingString)
        If aryLineText Is Nothing Then
            ReadSettingString = tmpDefaultValue
            Exit Function
        End If

        blnKeyFound = False
        blnSectionFound = False
        For Each strLine In aryLineText
            If Len(strLine) > 0 Then

                If blnSectionFound = False Then
                    ' Lines before the header are skipped without being parsed.
                    strTmp2 = StrDNetUtil.GetQuotedString(strLine, "[", "]")
                    If (Len(strTmp2) > 0) And (UCase$(Trim$(strTmp2)) = UCase$(tmpSection)) Then
                        blnSectionFound = True
                    End If
                Else
                    ' A line starting with "[", after any indent, ends the section, so a same-named
                    ' key in a later section is never read.
                    If Trim(strLine).StartsWith("[") Then
                        Exit For

                    End If
                    ' SplitSettingLine returns False for lines without "=" or with nothing before
                    ' it, and those lines are passed over.
                    If SplitSettingLine(strLine, strKey, strValue, strTmp3) Then
                        If UCase$(tmpKey) = UCase$(strKey) Then
                            blnKeyFound = True
                            Exit For

                        End If
                    End If

                End If
            End If
        Next strLine

        If blnKeyFound Then
            ReadSettingString = strValue

        Else
            ReadSettingString = tmpDefaultValue

        End If

    End Function

    ''' <summary>
    ''' Sets tmpKey to tmpValue inside tmpSection by editing tmpSettingString. It returns the
    ''' previous value when an existing key was replaced, and Nothing when the key or the whole
    ''' section had to be added.
    ''' </summary>
    Public Function WriteSettingString(ByRef tmpSettingString As String, tmpSection As String, tmpKey As String, tmpValue As String) As String

        Dim aryLineText() As String
        Dim i As Integer
        Dim blnKeyFound As Boolean
        Dim blnSectionFound As Boolean
        Dim oldstrValue As String
        Dim strKey As String = Space(0)
        Dim strLine As String
        Dim strValue As String = Space(0)
        Dim strTmp2 As String
        Dim strRemark As String = Space(0)

        If Len(tmpSettingString) = 0 Then
            tmpSettingString = tmpSettingString & "[" & tmpSection & "]" & vbCrLf
            tmpSettingString = tmpSettingString & tmpKey & "=" & tmpValue & vbCrLf
            Return Nothing
        End If

        aryLineText = StrTxtAryDNetUtil.str2ary(tmpSettingString)
        If aryLineText Is Nothing Then
            tmpSettingString = tmpSettingString & "[" & tmpSection & "]" & vbCrLf
            tmpSettingString = tmpSettingString & tmpKey & "=" & tmpValue & vbCrLf
            Return Nothing
        End If

        blnKeyFound = False
        blnSectionFound = False
        oldstrValue = Nothing
        For i = aryLineText.GetLowerBound(0) To aryLineText.GetUpperBound(0)
            strLine = aryLineText(i)
            ' Trimming spaces lets indented headers and keys match, while the array keeps the
            ' original untrimmed lines.
            strLine = Trim(strLine)
            If Len(strLine) > 0 Then

                If blnSectionFound = False Then
                    strTmp2 = StrDNetUtil.GetQuotedString(strLine, "[", "]")
                    If (Len(strTmp2) > 0) And (UCase$(Trim$(strTmp2)) = UCase$(tmpSection)) Then
                        blnSectionFound = True
                    End If
                End If
                ' The header line also goes through this block, so the insertion check below can
                ' place a new key directly after the header of an empty section.
                If blnSectionFound Then
                    If SplitSettingLine(strLine, strKey, strValue, strRemark) Then
                        If UCase$(tmpKey) = UCase$(strKey) Then
                            ' For example, "Port = 8080 // serial" splits with remark " serial",
                            ' so writing 9090 gives "Port=9090 // serial". The caller's spelling
                            ' of the key replaces the old one, and any indentation is dropped.
                            If Len(strRemark) > 0 Then
                                aryLineText(i) = tmpKey & "=" & tmpValue & " //" & strRemark
                            Else

                                aryLineText(i) = tmpKey & "=" & tmpValue

                            End If
                            oldstrValue = strValue
                            blnKeyFound = True
                            Exit For

                        End If
                    End If

                    ' This is the section's header or a non-matching line in it. If it is the last
                    ' line of the text, the new key is appended after it, and ary2str turns the
                    ' embedded CRLF into a separate line.
                    If i = aryLineText.GetUpperBound(0) Then
                        aryLineText(i) = aryLineText(i) & vbCrLf & tmpKey & "=" & tmpValue
                        blnKeyFound = True

                    Else
                        ' Looks ahead past blank lines. If the next non-blank line is a header,
                        ' this line is the section's last entry and the key is appended to it. If
                        ' it is an ordinary line, the loop exits with j still in bounds and the
                        ' outer scan moves on.
                        Dim j As Integer
                        For j = (i + 1) To aryLineText.GetUpperBound(0)
                            If Len(Trim(aryLineText(j))) > 0 Then
                                If Trim(aryLineText(j)).StartsWith("[") Then
                                    aryLineText(i) = aryLineText(i) & vbCrLf & tmpKey & "=" & tmpValue
                                    blnKeyFound = True

                                End If
                                Exit For

                            End If
                        Next j
                        ' j passes the upper bound only when every following line was blank, so
                        ' the key goes after the section's last non-blank line.
                        If j > aryLineText.GetUpperBound(0) Then
                            aryLineText(i) = aryLineText(i) & vbCrLf & tmpKey & "=" & tmpValue
                            blnKeyFound = True

                        End If
                        ' Stopping here keeps the write inside the section, so a same-named key in
                        ' a later section is never matched.
                        If blnKeyFound Then
                            Exit For

                        End If

                    End If
                End If
            End If
        Next i

        If blnKeyFound Then
            tmpSettingString = StrTxtAryDNetUtil.ary2str(aryLineText)
            WriteSettingString = oldstrValue

        Else
            ' When the section is missing, a new section is appended after the unchanged text. The
            ' extra CRLF leaves a blank line if the text already ended in one.
            tmpSettingString = tmpSettingString & vbCrLf
            tmpSettingString = tmpSettingString & "[" & tmpSection & "]" & vbCrLf
            tmpSettingString = tmpSettingString & tmpKey & "=" & tmpValue & vbCrLf
            WriteSettingString = Nothing

        End If

    End Function

    ''' <summary>
    ''' The key is the text before the first "=", the value runs from there to the first "//", and
    ''' the remark is whatever follows "//", left untrimmed. Tabs are removed anywhere in the key
    ''' and value, then end spaces are trimmed. An empty line, a line with no "=", or an empty key
    ''' gives False with all three outputs empty.
    ''' </summary>
    Public Function SplitSettingLine(tmpSettingLine As String, ByRef tmpKey As String, ByRef tmpValue As String, ByRef tmpRemark As String) As Boolean

        Dim strTmp As String = Space(0)
        Dim strRemark As String = Space(0)

        If Len(tmpSettingLine) = 0 Then
            tmpKey = Space(0)
            tmpValue = Space(0)
            tmpRemark = Space(0)
            SplitSettingLine = False
            Exit Function
        End If

        If StrDNetUtil.Split2(tmpSettingLine, "=", strTmp, strRemark) = False Then
            tmpKey = Space(0)
            tmpValue = Space(0)
            tmpRemark = Space(0)
            ' The result is never assigned here, so the function returns the Boolean default
            ' False.
            Exit Function

        Else
            strTmp = strTmp.Replace(vbTab, Space(0))
            strTmp = Trim(strTmp)
            If Len(strTmp) > 0 Then
                tmpKey = strTmp
            Else

                tmpKey = Space(0)
                tmpValue = Space(0)
                tmpRemark = Space(0)
                SplitSettingLine = False
                Exit Function

            End If

            ' Without "//", Split2 leaves the whole remainder in strTmp and an empty remark, so
            ' the value is all the text after "=".
            StrDNetUtil.Split2(strRemark, "//", strTmp, strRemark)
            strTmp = strTmp.Replace(vbTab, Space(0))
            strTmp = Trim(strTmp)
            tmpValue = strTmp
            tmpRemark = strRemark
            SplitSettingLine = True

        End If
    End Function

End Module
