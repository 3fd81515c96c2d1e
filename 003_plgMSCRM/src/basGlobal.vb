Option Strict Off
Option Explicit On
''' <summary>
''' The {Key=Value} string helpers that every part shares; each part supplies its own DealError.
''' </summary>
Module basGlobal
	Sub AddVar(ByRef Vars As String, ByVal Var As String, _
			   ByVal dta As String, Optional ByVal ForceBlanks As Boolean = False)
		On Error GoTo Error_Handler

		Dim typ As String
		Select Case VarType(dta)
			Case VariantType.Byte, VariantType.Currency, VariantType.Decimal, VariantType.Double, _
				 VariantType.Integer, VariantType.Long, VariantType.Single : typ = "N"
			Case VariantType.Date : typ = "D"
			Case Else : typ = "S"
		End Select
		Dim ps As Long : Dim lv As String = Var & ""
		If VarType(Var) = VariantType.Short Then
			Dim tt As Integer = CInt(Var)
			Dim colvl As Integer
			For ps = 1 To Len(Vars)
				If Mid(Vars, ps, 1) = "{" Then
					colvl += 1 : If colvl = 1 Then tt -= 1
					If tt <= 0 Then Exit For
				ElseIf Mid(Vars, ps, 1) = "{" Then
					colvl -= 1
				End If
			Next
			If ps > Len(Vars) Then Exit Sub
			lv = Mid(Vars, ps + 1, 60)
			lv = Left(lv, InStr(lv & "(", "(") - 1)
		End If

		If Len(lv) = 0 Then
			If Left(Vars, 7) = "{(S0)=}" Then Vars = Mid(Vars, 8)
			Exit Sub
		End If

		'Delete Existing Item if any
		ps = InStr(1, Vars, "{" & UCase(lv) & "(", CompareMethod.Text)
		If ps > 0 Then
			Dim lr As String = Left(Vars, ps - 1)
			' Skip "{", name, "(" and the one-letter type so Vars starts at the length digits. For
			' "{City(S6)=London}" this lands on "6)=London}".
			Vars = Mid(Vars, Len(lr) + Len(lv) + 4)
			' Cut by the declared length rather than at the next "}", so a value that contains "}"
			' is removed whole. Here 6 + 3 + 2 = 11 is just past the closing brace.
			Vars = lr & Mid(Vars, Val(Vars) + 3 + InStr(Vars & ")", ")"))
		Else
			' Entries in the untyped "{NAME=value}" form end at the first "}".
			ps = InStr(1, Vars, "{" & UCase(lv) & "=", CompareMethod.Text)
			If ps > 0 Then
				Dim lr As String = Left(Vars, ps - 1)
				Vars = Mid(Vars, Len(lr) + Len(lv) + 2)
				Vars = lr & Mid(Vars, InStr(Vars & "}", "}") + 1)
			End If
		End If

		' A replaced entry moves to the end. A blank value only deletes the entry unless
		' ForceBlanks is set.
		If Len(dta) > 0 Or ForceBlanks Then Vars &= "{" & lv & "(" & typ & Len(dta) & ")=" & dta & "}"

		Exit Sub
Error_Handler:
		DealError(Err.Description & " @ basGlobal.AddVar") : Resume Next
	End Sub

	Function GetVar(ByVal rd As String, ByVal Var As String, Optional ByVal DefOrName As String = "") As Object
		On Error GoTo Error_Handler

		Dim ps As Long, lx As Long, lt As String, typ As String
		Dim lv As String = Var & ""
		If VarType(Var) = VariantType.Integer Then
			Dim tt As Integer = CInt(Var)
			Dim colvl As Integer
			For ps = 1 To Len(rd)
				If Mid(rd, ps, 1) = "{" Then
					colvl += 1 : If colvl = 1 Then tt -= 1
					If tt <= 0 Then Exit For
				ElseIf Mid(rd, ps, 1) = "}" Then
					colvl -= 1
				End If
			Next
			If ps > Len(rd) Then GetVar = "" : DefOrName = "" : Exit Function
			lv = Mid(rd, ps + 1, 60)
			If InStr(lv & "(", "(") < InStr(lv & "=", "=") Then
				lv = Left(lv, InStr(lv & "(", "(") - 1)
			Else
				lv = Left(lv, InStr(lv & "=", "=") - 1)
			End If
			DefOrName = lv
		End If

		ps = InStr(1, rd, "{" & UCase(lv) & "(", CompareMethod.Text)
		If ps > 0 Then
			lt = Mid(rd, ps + Len(lv) + 2, 10)
			lx = Val(lt)
			' Leading digits mean the entry has no type letter, so it is read as text.
			If lx <> 0 Then
				typ = "S"
			Else
				typ = Left(lt, 1)
				lx = Val(Mid(lt, 2))
			End If
			' The value starts after "=". For "{City(S6)=London}" found at 1: 1 + 4 + 4 + 2 = 11,
			' and 6 characters give "London".
			lt = Mid(rd, ps + Len(lv) + InStr(lt & "=", "=") + 2, lx)
			Select Case typ
				Case "D" : GetVar = CDate(lt)
				Case "N" : GetVar = Val(lt)
				Case Else : GetVar = lt
			End Select
		Else
			ps = InStr(1, rd, "{" & UCase(lv) & "=", CompareMethod.Text)
			If ps > 0 Then
				lt = Mid(rd, ps + Len(lv) + 2)
				GetVar = Left(lt, InStr(lt & "}", "}") - 1)
			ElseIf VarType(Var) <> VariantType.Integer Then
				' The default is used only when the name is absent.
				If VarType(DefOrName) <> VariantType.Error Then GetVar = DefOrName
			End If
		End If

		Exit Function
Error_Handler:
		DealError(Err.Description & " @ basGlobal.GetVar") : Resume Next
	End Function

	Function MergeVars(ByVal Initial As String, ByVal Priority As String) As String
		On Error GoTo Error_Handler

		Dim rt As String = Initial

		While Len(Priority) > 0
			Dim nm As String = Mid(Priority, InStr(Priority & "{", "{") + 1)
			Priority = Mid(Priority, InStr(Priority & "=", "=") + 1)
			nm = Left(nm, InStr(nm & "=", "=") - 1)
			' This skips "(" and the type letter to read the length. Zero means the value runs to
			' the next "}".
			Dim lv As Integer = Val(Mid(nm, InStr(nm & "(", "(") + 2))
			nm = Left(nm, InStr(nm & "(", "(") - 1)
			Dim ls As String
			If lv > 0 Then
				ls = Left(Priority, lv)
				Priority = Mid(Priority, lv + 2)
			Else
				ls = Left(Priority, InStr(Priority & "}", "}") - 1)
				Priority = Mid(Priority, Len(ls) + 2)
			End If
			' Priority values overwrite Initial ones. A blank Priority value deletes that name
			' from the result.
			AddVar(rt, nm, ls)
		End While

		MergeVars = rt

		Exit Function
Error_Handler:
		DealError(Err.Description & " @ basGlobal.MergeVars") : Resume Next
	End Function

	Function DigitsOnly(ByVal txt As String, _
					Optional ByVal AllowSpace As Boolean = False)
		On Error GoTo Error_Handler

		Dim ot As String
		While Len(txt) <> 0
			If InStr("0123456789*#", Left(txt, 1)) Then ot &= Left(txt, 1)
			' With AllowSpace, ". ( ) +" are kept only before a digit. Spaces collapse to one and
			' a leading space is dropped. "+44 (0)20  7946" stays as "+44 (0)20 7946", and without
			' AllowSpace it gives "440207946".
			If AllowSpace And InStr(".()+", Left(txt, 1)) _
					And InStr("0123456789", Left(Trim(Mid(txt, 2, 10)) & "x", 1)) > 0 _
				Then ot &= Left(txt, 1)
			If AllowSpace And Left(txt, 1) = " " And Right(" " & ot, 1) <> " " Then ot &= " "
			txt = Mid(txt, 2)
		End While
		' When no character is kept this is Nothing, not an empty string.
		DigitsOnly = ot

		Exit Function
Error_Handler:
		DealError(Err.Description & "  @  basGlobal.DigitsOnly") : Resume Next
	End Function

	''' <summary>
	''' Runs of A-Z and 0-9 become comma-separated words, so "O'Neil &amp; Co." gives "O,NEIL,CO".
	''' </summary>
	Function WordsOnly(ByVal txt As String)
		On Error GoTo Error_Handler

		Dim ot As String
		txt = UCase(txt)
		Dim fl As Boolean = True
		While Len(txt) > 0
			If InStr("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890", Left(txt, 1)) Then
				If Not fl Then ot &= ","
				ot &= Left(txt, 1)
				fl = True
			Else
				fl = False
			End If
			txt = Mid(txt, 2)
		End While
		WordsOnly = ot

		Exit Function
Error_Handler:
		DealError(Err.Description & " @ basGlobal.WordsOnly") : Resume Next
	End Function

	Function ListSearch(ByVal Lst As Collection, ByVal txt As String, Optional ByVal MatchStartOnly As Boolean = False) As Integer
		On Error GoTo Error_Handler

		Dim ps As Integer
		For ps = 0 To Lst.Count - 1
			If MatchStartOnly Then
				If Left(UCase(Lst.Item(ps)), Len(txt)) = UCase(txt) Then
					ListSearch = ps : Exit Function
				End If
			Else
				If UCase(Lst.Item(ps)) = UCase(txt) Then
					ListSearch = ps : Exit Function
				End If
			End If
		Next ps
		ListSearch = -1	 'No item Found

		Exit Function
Error_Handler:
		DealError(Err.Description & " @ basGlobal.ListSearch") : Resume Next
	End Function
End Module
