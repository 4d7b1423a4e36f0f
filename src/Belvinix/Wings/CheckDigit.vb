' Computes barcode check characters and writes them into the caller's string, which each public
' routine takes ByRef together with a digit count. JAN, UPC, ITF and the Mod10 variants sum digit
' values split by position parity, weight one group, and take (10 - sum Mod 10) Mod 10 as the
' check digit. The Code 39 routine sums character indexes modulo 43 instead. Each routine exits
' and leaves src unchanged when the length or the characters do not fit.
Option Strict Off
Option Explicit On
Namespace Luna.Wings
Module CheckDigit
	
	''' <summary>
	''' Index in this string, starting at 0, is the Code 39 value of each character; the check sum
	''' and the result character both use it.
	''' </summary>
	Private Const C39CHAR As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ-. $/+%"
	
	Public Sub CheckDigitCode39(ByRef src As String, ByVal dig As Integer)
		
		Dim code As Integer
		Dim pBody As String
		Dim pBS As String
		Dim pBE As String
		Dim lng As Integer
		Dim i As Integer
		Dim pos As Integer
		Dim ch As String
		
		' Characters past dig are dropped from the result. Optional '*' start and stop marks are
		' set aside and put back around the body.
		pBody = Left(src, dig)
		If Left(pBody, 1) = "*" Then
			pBS = "*"
			pBody = Mid(pBody, 2)
		Else
			pBS = ""
		End If
		If Right(pBody, 1) = "*" Then
			pBE = "*"
			lng = Len(pBody) - 1
			If lng > 0 Then pBody = Left(pBody, lng)
		Else
			pBE = ""
		End If
		
		lng = Len(pBody)
		' The last body character is a placeholder that the computed check replaces. Example:
		' "AB?" gives 10+11=21, and index 21 is "L", so the result is "ABL".
		If lng < 2 Then Exit Sub
		pBody = Left(pBody, lng - 1)
		code = 0
		For i = 1 To lng - 1
			ch = Mid(pBody, i, 1)
			pos = InStr(C39CHAR, ch)
			' A character that is not in the table aborts the routine and leaves src as it was.
			If pos = 0 Then Exit Sub
			code = code + (pos - 1)
		Next 
		code = code Mod 43
		ch = Mid(C39CHAR, code + 1, 1)
		src = pBS & pBody & ch & pBE
		
	End Sub
	
	Public Sub CheckDigitJan(ByRef src As String, ByVal dig As Integer)
		
		Dim weight As Integer
		Dim code As Integer
		Dim i As Integer
		Dim pr As Integer
		Dim w0 As Integer
		Dim w1 As Integer
		
		' Either the length without the check digit or the length with it is accepted. The output
		' is always cut to 8 or 13 characters.
		pr = dig
		Select Case pr
			Case 7, 8 'JAN8
				pr = 8
			Case 12, 13 'JAN13
				pr = 13
			Case Else
				Exit Sub
		End Select
		w0 = 0
		w1 = 0
		For i = 1 To pr - 1
			code = Asc(Mid(src, i, 1))
			If code < 48 Or code > 57 Then Exit Sub
			code = code - 48
			If i And 1 Then
				w0 = w0 + code
			Else
				w1 = w1 + code
			End If
		Next 
		' In JAN13, even positions carry weight 3; in JAN8, odd positions do, so the digit just
		' left of the check is always tripled.
		If pr = 13 Then
			weight = w0 + w1 * 3
		Else
			weight = w0 * 3 + w1
		End If
		weight = ((10 - (weight Mod 10)) Mod 10) + 48
		src = Left(src, pr - 1) & Chr(weight)
		
	End Sub
	
	Public Sub CheckDigitUpc(ByRef src As String, ByVal dig As Integer)
		
		Dim weight As Integer
		Dim code As Integer
		Dim i As Integer
		Dim pr As Integer
		Dim w0 As Integer
		Dim w1 As Integer
		
		' UPC-E is treated as 8 and UPC-A as 12 characters. Both take the odd-position-times-3
		' weighting below.
		pr = dig
		Select Case pr
			Case 7, 8 'UPCE
				pr = 8
			Case 11, 12 'UPCA
				pr = 12
			Case Else
				Exit Sub
		End Select
		w0 = 0
		w1 = 0
		For i = 1 To pr - 1
			code = Asc(Mid(src, i, 1))
			If code < 48 Or code > 57 Then Exit Sub
			code = code - 48
			If i And 1 Then
				w0 = w0 + code
			Else
				w1 = w1 + code
			End If
		Next 
		If pr = 13 Then
			weight = w0 + w1 * 3
		Else
			weight = w0 * 3 + w1
		End If
		weight = ((10 - (weight Mod 10)) Mod 10) + 48
		src = Left(src, pr - 1) & Chr(weight)
		
	End Sub
	
	Public Sub CheckDigitItf(ByRef src As String, ByVal dig As Integer)
		
		Dim ch As String
		Dim code As Integer
		Dim i As Integer
		Dim w(1) As Integer
		
		' Only even total lengths are accepted. Non-digit characters are skipped rather than
		' rejected.
		If dig < 2 Or (dig And 1) <> 0 Then Exit Sub
		w(0) = 0 : w(1) = 0
		For i = 1 To dig - 1
			ch = Mid(src, i, 1)
			Select Case ch
				Case "0" To "9"
					code = Asc(ch) - 48
					w(i And 1) = w(i And 1) + code
			End Select
		Next 
		code = ((10 - ((w(1) * 3 + w(0)) Mod 10)) Mod 10) + 48
		' The check digit overwrites position dig in place, so src must already hold at least dig
		' characters.
		Mid(src, dig, 1) = Chr(code)
		
	End Sub
	
	Public Sub CheckDigitMod10(ByVal weight As Integer, ByRef src As String, ByVal dig As Integer)
		
		Dim ch As String
		Dim code As Integer
		Dim i As Integer
		Dim w(1) As Integer
		
		If dig < 2 Then Exit Sub
		w(0) = 0 : w(1) = 0
		For i = 1 To dig - 1
			ch = Mid(src, i, 1)
			Select Case ch
				Case "0" To "9"
					code = Asc(ch) - 48
					w(i And 1) = w(i And 1) + code
			End Select
		Next 
		' The weighted group is always the one in which dig - i is odd, meaning the digit next to
		' the check and every second digit leftward.
		If dig And 1 Then
			code = w(0) * weight + w(1)
		Else
			code = w(1) * weight + w(0)
		End If
		code = ((10 - (code Mod 10)) Mod 10) + 48
		Mid(src, dig, 1) = Chr(code)
		
	End Sub
	
	Public Sub CheckDigitM10w2Sp(ByRef src As String, ByVal dig As Integer)
		
		Dim ch As String
		Dim code As Integer
		Dim i As Integer
		Dim w(1) As Integer
		
		If dig < 2 Then Exit Sub
		w(0) = 0 : w(1) = 0
		For i = dig - 1 To 1 Step -1
			ch = Mid(src, i, 1)
			Select Case ch
				Case "0" To "9"
					code = Asc(ch) - 48
					' Luhn scheme: doubled digits contribute their digit sum. Example:
					' "7992739871?" sums to 67, which gives a check digit of 3.
					If ((dig - i) And 1) = 1 Then code = code * 2
					w(i And 1) = w(i And 1) + (code \ 10) + (code Mod 10)
			End Select
		Next 
		code = w(0) + w(1)
		code = ((10 - (code Mod 10)) Mod 10) + 48
		Mid(src, dig, 1) = Chr(code)
		
	End Sub
	
	Public Sub CheckDigitM10w3(ByRef src As String, ByVal dig As Integer)
		
		CheckDigitMod10(3, src, dig)
		
	End Sub
End Module
End Namespace
