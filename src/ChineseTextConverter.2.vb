Option Compare Text

Partial Public Class ChineseTextConverter
   ''' <summary>
   ''' 汉字转拼音（声母）
   ''' </summary>
   ''' <param name="汉字所在单元格">要转换的单元格地址，如A1,注意不要有标题行</param>
   Public Function GetPinyinInitials(ByVal 汉字所在单元格 As String, Optional ByVal _0大写_1小写 As Integer = 0, Optional ByVal _0无空格_1加空格 As Integer = 0) As String
      ' An error in any step is skipped rather than raised, so a partial result can still be
      ' returned.
      On Error Resume Next
      Dim aa As Object, ccc As String, i As Object, p As Integer, lg As Object
      ccc = Trim(汉字所在单元格)
      ' Empty input skips the loop and returns "".
      lg = Len(Trim(ccc))
      Dim sp As String = "" : Dim sp1 As String
      ' The separator follows every character, so with spaces on the result ends in a space.
      If _0无空格_1加空格 = 1 Then sp1 = " " Else sp1 = ""
      ' Any value other than 1 gives upper case.
      p = _0大写_1小写
      For i = 1 To lg
         ' Asc gives the character's code in the system ANSI code page. For a double-byte
         ' character the value can be negative, so Hex then has leading FFFF digits.
         aa = "&H" & Hex(Asc(Mid(ccc, i, 1)))
         ' Dropping FFFF leaves the 16-bit code, e.g. "&HB0A1" = 45217, the first value of the "a"
         ' range. Select Case converts the "&H" string to a number.
         aa = Replace(aa, "FFFF", "", 1, , vbTextCompare)
         If p = 1 Then '转为小写字母
            ' The ranges ascend by code value, and none of them produces i, u or v.
            Select Case aa
               Case 45217 To 45252 : sp = sp & "a" & sp1
               Case 45253 To 45760 : sp = sp & "b" & sp1
               Case 45761 To 46317 : sp = sp & "c" & sp1
               Case 46318 To 46825 : sp = sp & "d" & sp1
               Case 46826 To 47009 : sp = sp & "e" & sp1
               Case 47010 To 47296 : sp = sp & "f" & sp1

               Case 47297 To 47613 : sp = sp & "g" & sp1
               Case 47614 To 48118 : sp = sp & "h" & sp1
               Case 48119 To 49061 : sp = sp & "j" & sp1

               Case 49062 To 49323 : sp = sp & "k" & sp1
               Case 49324 To 49895 : sp = sp & "l" & sp1
               Case 49896 To 50370 : sp = sp & "m" & sp1

               Case 50371 To 50613 : sp = sp & "n" & sp1
               Case 50614 To 50621 : sp = sp & "o" & sp1
               Case 50622 To 50905 : sp = sp & "p" & sp1

               Case 50906 To 51386 : sp = sp & "q" & sp1
               Case 51387 To 51445 : sp = sp & "r" & sp1
               Case 51446 To 52217 : sp = sp & "s" & sp1

               ' One code outside the main ranges also maps to t.
               Case 52218 To 52697 : sp = sp & "t" & sp1 : Case 60869 : sp = sp & "t" & sp1
               Case 52698 To 52979 : sp = sp & "w" & sp1

               Case 52980 To 53688 : sp = sp & "x" & sp1
               Case 53689 To 54480 : sp = sp & "y" & sp1
               Case 54481 To 55289 : sp = sp & "z" & sp1
               ' Characters outside every range, such as ASCII letters and digits, pass through
               ' unchanged.
               Case Else : sp = sp & Mid(ccc, i, 1) & sp1
            End Select
         Else '否则转为大写字母
            Select Case aa
               Case 45217 To 45252 : sp = sp & "A" & sp1
               Case 45253 To 45760 : sp = sp & "B" & sp1
               Case 45761 To 46317 : sp = sp & "C" & sp1
               Case 46318 To 46825 : sp = sp & "D" & sp1
               Case 46826 To 47009 : sp = sp & "E" & sp1
               Case 47010 To 47296 : sp = sp & "F" & sp1

               Case 47297 To 47613 : sp = sp & "G" & sp1
               Case 47614 To 48118 : sp = sp & "H" & sp1
               Case 48119 To 49061 : sp = sp & "J" & sp1

               Case 49062 To 49323 : sp = sp & "K" & sp1
               Case 49324 To 49895 : sp = sp & "L" & sp1
               Case 49896 To 50370 : sp = sp & "M" & sp1

               Case 50371 To 50613 : sp = sp & "N" & sp1
               Case 50614 To 50621 : sp = sp & "O" & sp1
               Case 50622 To 50905 : sp = sp & "P" & sp1

               Case 50906 To 51386 : sp = sp & "Q" & sp1
               Case 51387 To 51445 : sp = sp & "R" & sp1
               Case 51446 To 52217 : sp = sp & "S" & sp1

               Case 52218 To 52697 : sp = sp & "T" & sp1 : Case 60869 : sp = sp & "T" & sp1

               Case 52698 To 52979 : sp = sp & "W" & sp1

               Case 52980 To 53688 : sp = sp & "X" & sp1
               Case 53689 To 54480 : sp = sp & "Y" & sp1
               Case 54481 To 55289 : sp = sp & "Z" & sp1
               Case Else : sp = sp & Mid(ccc, i, 1) & sp1
            End Select
         End If
      Next
      Return sp
   End Function



End Class
