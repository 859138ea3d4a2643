' Decides whether a relation between two integers holds, given an operator token in symbol or
' letter form (=, EQ, <>, NE, !=, >, GT and so on) and a CompareOptions mode. Equal values are
' settled first. Otherwise the mode picks a path: numeric comparison, comparison of text lengths,
' a text comparison with an optional dot-separated suffix, or a walk through comma-separated
' levels. Each path starts from False and sets True only when the requested operator matches, so
' an unrecognised token yields False.
Imports Microsoft.VisualBasic.Constants
Imports System.Globalization
Imports System.Security
Imports System.Data.Common
Partial Module Common
	
	''' <summary>
	''' CompareType and CompareMethod are passed ByRef but are only read here, so callers' variables
	''' are left unchanged.
	''' </summary>
	Public Function CompareValues(ByVal Value1 As Integer, ByVal Value2 As Integer, ByRef CompareType As String, ByRef CompareMethod As CompareOptions) As Boolean
		
		' Equality is resolved before any mode is considered, so "<>" on equal values is False in
		' every mode.
		If Value1 = Value2 Then
			If (CompareType = "=" Or CompareType = ">=" Or CompareType = "<=" Or CompareType = "EQ" Or CompareType = "GE" Or CompareType = "LE") Then
				CompareValues = True
			Else
				CompareValues = False
			End If
		ElseIf (IsNumericPlus(CStr(Value1)) And IsNumericPlus(CStr(Value2))) And (CompareMethod = CompareOptions.LongThenString) Or (CompareMethod = CompareOptions.StringLength) Then
			If CompareMethod = CompareOptions.StringLength Then
				' StringLength compares the lengths of the decimal text, sign included: 999
				' against 1000 becomes 3 against 4, so "<" is True, and -12 against 5 becomes 3
				' against 1.
				Value1 = Len(CStr(Value1))
				Value2 = Len(CStr(Value2))
			Else
				Value1 = CInt(Value1)
				Value2 = CInt(Value2)
			End If
			
			' Each check below exits on the first match; falling past all six leaves False.
			CompareValues = False
			If (CompareType = ">=" Or CompareType = "GE") And Value1 >= Value2 Then CompareValues = True : Exit Function
			If (CompareType = ">" Or CompareType = "GT") And Value1 > Value2 Then CompareValues = True : Exit Function
			If (CompareType = "<=" Or CompareType = "LE") And Value1 <= Value2 Then CompareValues = True : Exit Function
			If (CompareType = "<" Or CompareType = "LT") And Value1 < Value2 Then CompareValues = True : Exit Function
			If (CompareType = "=" Or CompareType = "EQ") And Value1 = Value2 Then CompareValues = True : Exit Function
			If (CompareType = "<>" Or CompareType = "NE" Or CompareType = "!=") And Not (Value1 = Value2) Then CompareValues = True : Exit Function
		ElseIf CompareMethod = CompareOptions.LongThenString Then
			Dim Item1 As String
			Dim Item2 As String
			Dim Value1Main As Integer = 0
			Dim Value2Main As Integer = 0
			Dim CompareResult As Integer
			
			If IsNothing(Value1) Or IsNothing(Value2) Then
				' StrComp is called with Value2 first, so -1 means Value1 sorts after Value2 as
				' text: for 9 and 10, StrComp("10", "9") is -1, so "9" > "10" is True.
				CompareResult = StrComp(CStr(Value2), CStr(Value1), 0)
			Else
				If Not (Value2.ToString.IndexOf(".") = -1) And Not (Value1.ToString.IndexOf(".") = -1) Then
					Item1 = Value1.ToString.Substring(0, Value1.ToString.IndexOf("."))
					Item2 = Value2.ToString.Substring(0, Value2.ToString.IndexOf("."))
					
					' When the parts before the dot match case-insensitively, the numbers after
					' the dot decide the result.
					If Item1.ToUpper = Item2.ToUpper Then
						Value1Main = CInt(Value1.ToString.Substring(Value1.ToString.IndexOf(".") + 1))
						Value2Main = CInt(Value2.ToString.Substring(Value2.ToString.IndexOf(".") + 1))
						
						' Compare the Levels
						CompareValues = False
						If (CompareType = ">=" Or CompareType = "GE") And Value1Main >= Value2Main Then CompareValues = True
						If (CompareType = ">" Or CompareType = "GT") And Value1Main > Value2Main Then CompareValues = True
						If (CompareType = "<=" Or CompareType = "LE") And Value1Main <= Value2Main Then CompareValues = True
						If (CompareType = "<" Or CompareType = "LT") And Value1Main < Value2Main Then CompareValues = True
						If (CompareType = "=" Or CompareType = "EQ") And Value1Main = Value2Main Then CompareValues = True
						If (CompareType = "<>" Or CompareType = "NE" Or CompareType = "!=") And Not (Value1Main = Value2Main) Then CompareValues = True
					Else
						CompareResult = StrComp(CStr(Value2), CStr(Value1), 0)
					End If
				Else
					CompareResult = StrComp(CStr(Value2), CStr(Value1), 0)
				End If
			End If
			
			' The text result is applied only when neither suffix was parsed to a non-zero number,
			' so a suffix comparison made above is kept.
			If Value1Main = 0 And Value2Main = 0 Then
				
				CompareValues = False
				If (CompareType = ">=" Or CompareType = "GE") And CompareResult <= 0 Then CompareValues = True : Exit Function
				If (CompareType = ">" Or CompareType = "GT") And CompareResult = -1 Then CompareValues = True : Exit Function
				If (CompareType = "<=" Or CompareType = "LE") And CompareResult >= 0 Then CompareValues = True : Exit Function
				If (CompareType = "<" Or CompareType = "LT") And CompareResult = 1 Then CompareValues = True : Exit Function
				If (CompareType = "=" Or CompareType = "EQ") And CompareResult = 0 Then CompareValues = True : Exit Function
				If (CompareType = "<>" Or CompareType = "NE" Or CompareType = "!=") And Not CompareResult = 0 Then CompareValues = True : Exit Function
				
			End If
		ElseIf CompareMethod = CompareOptions.CommaSeparatedHeirarchy Then
			Dim Value1Level As Integer
			Dim Value2Level As Integer
			Dim Value1Main As Object
			Dim Value2Main As Object
			Dim LevelIndex As Integer
			
			' The ByRef level argument is used below as the number of parsed parts, and the parts
			' are indexed from zero.
			Value1Main = ParseString(CStr(Value1), ",", Value1Level, True)
			Value2Main = ParseString(CStr(Value2), ",", Value2Level, True)
			
			' Only levels present in both values are walked; the first level that differs decides
			' the result.
			For LevelIndex = 1 To IIf(Value1Level > Value2Level, Value2Level, Value1Level)
				Value1 = CInt(Value1Main(LevelIndex - 1))
				Value2 = CInt(Value2Main(LevelIndex - 1))
				
				If Not (Value1 = Value2) Then
					' Compare the Levels
					CompareValues = False
					If (CompareType = ">=" Or CompareType = "GE") And Value1 >= Value2 Then CompareValues = True : Exit Function
					If (CompareType = ">" Or CompareType = "GT") And Value1 > Value2 Then CompareValues = True : Exit Function
					If (CompareType = "<=" Or CompareType = "LE") And Value1 <= Value2 Then CompareValues = True : Exit Function
					If (CompareType = "<" Or CompareType = "LT") And Value1 < Value2 Then CompareValues = True : Exit Function
					If (CompareType = "=" Or CompareType = "EQ") And Value1 = Value2 Then CompareValues = True : Exit Function
					If (CompareType = "<>" Or CompareType = "NE" Or CompareType = "!=") And Not (Value1 = Value2) Then CompareValues = True : Exit Function
					' A differing level that matches none of the operators, such as with "=", ends
					' with False.
					Exit Function
				End If
			Next
			
			' With all shared levels equal, a Value1 that has more levels gives False, otherwise
			' True; for "1,2" against "1,2,3", ">" is True.
			CompareValues = IIf(Value1Level > Value2Level, False, True)
			' Any token containing "<", "<>" included, inverts that outcome.
			If CompareType Like "*<*" Then CompareValues = Not CompareValues
		End If
	End Function
	
End Module
