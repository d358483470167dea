' Converts each character of a string to the initial letter of its pinyin reading. It does this by
' comparing the character's two-byte ANSI code against fixed code ranges, one range per letter.
' Characters outside every range are copied through unchanged. Two optional flags choose lowercase
' output and a space after each character. Option Compare Text makes string comparisons in this
' file case-insensitive.
Option Compare Text

Partial Public Class ChineseTextConverter
   ''' <summary>
   ''' 汉字转拼音（声母）
   ''' </summary>
   ''' <param name="汉字所在单元格">要转换的单元格地址，如A1,注意不要有标题行</param>
   Public Function GetPinyinInitials(ByVal 汉字所在单元格 As String, Optional ByVal _0大写_1小写 As Integer = 0, Optional ByVal _0无空格_1加空格 As Integer = 0) As String
      ' Any runtime error is skipped, so a failing character adds nothing or falls through instead
      ' of aborting the whole conversion.
      On Error Resume Next
      Dim code As Object, text As String, i As Object, length As Object
      ' The argument is used as the text itself, not resolved as a cell reference. Empty input
      ' skips the loop and returns an empty string.
      text = Trim(汉字所在单元格)
      length = Len(Trim(text))
      Dim initials As String = "" : Dim separator As String
      ' Any value other than 1 means no separator. When it is 1, the space is also appended after
      ' the last character, leaving a trailing space.
      If _0无空格_1加空格 = 1 Then separator = " " Else separator = ""
      For i = 1 To length
         ' For a double-byte character, Asc returns a negative Integer, and Hex prints it as eight
         ' digits. For example, -20319 becomes "&HFFFFB0A1".
         code = "&H" & Hex(Asc(Mid(text, i, 1)))
         ' Removing the FFFF sign-extension leaves "&HB0A1". Case then converts this late-bound to
         ' 45217, which falls in the first range and gives "a" or "A". A single-byte character
         ' such as "A" gives "&H41" (65), matches no range, and is kept.
         code = Replace(code, "FFFF", "", 1, , vbTextCompare)
         If _0大写_1小写 = 1 Then '转为小写字母
            Select Case code
               Case 45217 To 45252 : initials = initials & "a" & separator
               Case 45253 To 45760 : initials = initials & "b" & separator
               Case 45761 To 46317 : initials = initials & "c" & separator
               Case 46318 To 46825 : initials = initials & "d" & separator
               Case 46826 To 47009 : initials = initials & "e" & separator
               Case 47010 To 47296 : initials = initials & "f" & separator

               Case 47297 To 47613 : initials = initials & "g" & separator
               Case 47614 To 48118 : initials = initials & "h" & separator
               Case 48119 To 49061 : initials = initials & "j" & separator

               Case 49062 To 49323 : initials = initials & "k" & separator
               Case 49324 To 49895 : initials = initials & "l" & separator
               Case 49896 To 50370 : initials = initials & "m" & separator

               Case 50371 To 50613 : initials = initials & "n" & separator
               Case 50614 To 50621 : initials = initials & "o" & separator
               Case 50622 To 50905 : initials = initials & "p" & separator

               Case 50906 To 51386 : initials = initials & "q" & separator
               Case 51387 To 51445 : initials = initials & "r" & separator
               Case 51446 To 52217 : initials = initials & "s" & separator

               ' The extra code 60869 lies outside all the contiguous ranges and is mapped
               ' separately to t. No ranges exist for i, u or v.
               Case 52218 To 52697 : initials = initials & "t" & separator : Case 60869 : initials = initials & "t" & separator
               Case 52698 To 52979 : initials = initials & "w" & separator

               Case 52980 To 53688 : initials = initials & "x" & separator
               Case 53689 To 54480 : initials = initials & "y" & separator
               Case 54481 To 55289 : initials = initials & "z" & separator
               Case Else : initials = initials & Mid(text, i, 1) & separator
            End Select
         Else '否则转为大写字母
            Select Case code
               Case 45217 To 45252 : initials = initials & "A" & separator
               Case 45253 To 45760 : initials = initials & "B" & separator
               Case 45761 To 46317 : initials = initials & "C" & separator
               Case 46318 To 46825 : initials = initials & "D" & separator
               Case 46826 To 47009 : initials = initials & "E" & separator
               Case 47010 To 47296 : initials = initials & "F" & separator

               Case 47297 To 47613 : initials = initials & "G" & separator
               Case 47614 To 48118 : initials = initials & "H" & separator
               Case 48119 To 49061 : initials = initials & "J" & separator

               Case 49062 To 49323 : initials = initials & "K" & separator
               Case 49324 To 49895 : initials = initials & "L" & separator
               Case 49896 To 50370 : initials = initials & "M" & separator

               Case 50371 To 50613 : initials = initials & "N" & separator
               Case 50614 To 50621 : initials = initials & "O" & separator
               Case 50622 To 50905 : initials = initials & "P" & separator

               Case 50906 To 51386 : initials = initials & "Q" & separator
               Case 51387 To 51445 : initials = initials & "R" & separator
               Case 51446 To 52217 : initials = initials & "S" & separator

               Case 52218 To 52697 : initials = initials & "T" & separator : Case 60869 : initials = initials & "T" & separator

               Case 52698 To 52979 : initials = initials & "W" & separator

               Case 52980 To 53688 : initials = initials & "X" & separator
               Case 53689 To 54480 : initials = initials & "Y" & separator
               Case 54481 To 55289 : initials = initials & "Z" & separator
               Case Else : initials = initials & Mid(text, i, 1) & separator
            End Select
         End If
      Next
      ' Each input character contributes exactly one output character plus the separator, whether
      ' it matched a range or not.
      Return initials
   End Function



End Class
