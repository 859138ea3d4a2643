' Compares two values held as text under a chosen mode and operator, and searches sorted arrays
' with that comparison. CompareValues takes an operator, either a symbol or a two-letter code such
' as "GE", and a CompareOptions mode. The mode decides whether the text is read as numbers, string
' lengths, dotted names with a numeric suffix, comma-separated levels, semicolon pairs or plain
' text. The three BinarySearch overloads probe a sorted Integer array, one column of a 2D Integer
' array, or a String array. At each probe they ask CompareValues for "<", ">" and "=", and return
' the matching index or -1. The arrays must be sorted ascending under the same mode that is passed
' to the search.
Option Strict Off
Option Explicit On

Partial Module Common

#Region "Compare Values"

    ''' <summary>
    ''' Returns whether Value1 CompareType Value2 holds. Value1 and Value2 are ByVal, so the
    ''' parenthesis stripping and reassignments below stay local to this call, and CompareType and
    ''' CompareMethod are only read. The result is only ever set to False, so any path that matches
    ''' no operator returns False, including an unrecognised CompareType.
    ''' </summary>
    Public Function CompareValues(ByVal Value1 As String, ByVal Value2 As String, ByRef CompareType As String, ByRef CompareMethod As CompareOptions) As Boolean
        Dim Compare1FirstIndex As Integer
        Dim Compare2FirstIndex As Integer
        Dim LenV1, LenV2 As Integer

        ' Identical text settles every mode: only the operators that include equality give True.
        ' This test runs before parentheses are removed, so "(5)" and "5" go on to the
        ' mode-specific branches.
        If Value1 = Value2 Then
            If CompareType = "=" Or CompareType = ">=" Or CompareType = "<=" Or CompareType = "EQ" Or CompareType = "GE" Or CompareType = "LE" Then
                Return True
            Else
                Return False
            End If
        End If

        On Error GoTo Quit

        ' Parentheses are dropped so that, for example, "(12)" and "12" are read alike by the
        ' numeric tests below.
        If Not IsNothing(Value1) Then Value1 = Value1.Replace(")", "").Replace("(", "")
        If Not IsNothing(Value2) Then Value2 = Value2.Replace(")", "").Replace("(", "")

        ' Values mode with two numbers compares them as Single. Values mode with a non-numeric
        ' side falls through to the final Else and is compared as binary text.
        If IsNumericPlus(Value1) And IsNumericPlus(Value2) And CompareMethod = CompareOptions.Values Then
            CompareValues = False
            If (CompareType = ">=" Or CompareType = "GE") And CSng(Value1) >= CSng(Value2) Then Return True
            If (CompareType = ">" Or CompareType = "GT") And CSng(Value1) > CSng(Value2) Then Return True

            If (CompareType = "<=" Or CompareType = "LE") And CSng(Value1) <= CSng(Value2) Then Return True
            If (CompareType = "<" Or CompareType = "LT") And CSng(Value1) < CSng(Value2) Then Return True

            If (CompareType = "=" Or CompareType = "EQ") And CSng(Value1) = CSng(Value2) Then Return True
            If (CompareType = "<>" Or CompareType = "NE" Or CompareType = "!=") And CSng(Value1) <> CSng(Value2) Then Return True

        ElseIf IsNumericPlus(Value1) And IsNumericPlus(Value2) And CompareMethod = CompareOptions.LongThenString Or CompareMethod = CompareOptions.StringLength Then

            ' And binds tighter than Or, so this branch takes every StringLength call, numeric or
            ' not, but takes LongThenString only when both sides are numeric. StringLength
            ' compares the Len of each side, so "abc" is greater than "de" (3 against 2).
            ' LongThenString rounds both sides with CInt, so "2.6" and "3" compare as equal (both
            ' become 3).
            If CompareMethod = CompareOptions.StringLength Then
                Value1 = Len(Value1)
                Value2 = Len(Value2)
            Else
                Value1 = CInt(Value1)
                Value2 = CInt(Value2)
            End If

            CompareValues = False
            'If compare1 >= compare2 then
            If (CompareType = ">=" Or CompareType = "GE") And CDbl(Value1) >= CDbl(Value2) Then Return True
            If (CompareType = ">" Or CompareType = "GT") And CDbl(Value1) > CDbl(Value2) Then Return True

            If (CompareType = "<=" Or CompareType = "LE") And CDbl(Value1) <= CDbl(Value2) Then Return True
            If (CompareType = "<" Or CompareType = "LT") And CDbl(Value1) < CDbl(Value2) Then Return True

            If (CompareType = "=" Or CompareType = "EQ") And CDbl(Value1) = CDbl(Value2) Then Return True
            If (CompareType = "<>" Or CompareType = "NE" Or CompareType = "!=") And CDbl(Value1) <> CDbl(Value2) Then Return True
        Else
            If CompareMethod = CompareOptions.LongThenString Then
                'Compare Long Before String
                Dim CompareResult As Integer

                Compare1FirstIndex = 0
                Compare2FirstIndex = 0
                ' When either side is Nothing, plain StrComp decides.
                If IsNothing(Value1) Or IsNothing(Value2) Then
                    ' StrComp gets its arguments reversed, Value2 first, so the operator mapping
                    ' further down reads a result of -1 as Value1 being the greater.
                    CompareResult = StrComp(Value2, Value1)
                Else
                    ' Text with a dot is split at its last dot. When the parts before it match
                    ' without regard to case, the parts after it are compared as integers, so
                    ' "GL.10" is greater than "GL.9" even though it sorts lower as text. A missing
                    ' suffix, as in "GL.", counts as 0.
                    If Not Value2.IndexOf(".") = -1 And Not Value1.IndexOf(".") = -1 Then
                        Dim NameLSV1, NameLSV2 As String
                        ' InStrRev gives the 1-based position of the last dot, which as a 0-based
                        ' length takes the text before it. For "GL.12" the position is 3, giving
                        ' "GL" here and "12" from Substring(3).
                        NameLSV1 = Value1.Substring(0, InStrRev(Value1, ".") - 1)
                        NameLSV2 = Value2.Substring(0, InStrRev(Value2, ".") - 1)
                        If NameLSV1.ToUpper = NameLSV2.ToUpper Then
                            If Value1.IndexOf(".") <> Value1.Length - 1 Then
                                ' CInt throws on a non-numeric suffix, as with "GL.x" against
                                ' "GL.y", and that sends control to Quit.
                                Compare1FirstIndex = CInt(Value1.Substring(InStrRev(Value1, ".")))
                            End If

                            If Value2.IndexOf(".") <> Value2.Length - 1 Then
                                Compare2FirstIndex = CInt(Value2.Substring(InStrRev(Value2, ".")))
                            End If

                            CompareValues = False
                            'If a >= b then
                            If (CompareType = ">=" Or CompareType = "GE") And Compare1FirstIndex >= Compare2FirstIndex Then Return True
                            If (CompareType = ">" Or CompareType = "GT") And Compare1FirstIndex > Compare2FirstIndex Then Return True

                            If (CompareType = "<=" Or CompareType = "LE") And Compare1FirstIndex <= Compare2FirstIndex Then Return True
                            If (CompareType = "<" Or CompareType = "LT") And Compare1FirstIndex < Compare2FirstIndex Then Return True

                            If (CompareType = "=" Or CompareType = "EQ") And Compare1FirstIndex = Compare2FirstIndex Then Return True
                            If (CompareType = "<>" Or CompareType = "NE" Or CompareType = "!=") And Not (Compare1FirstIndex = Compare2FirstIndex) Then Return True

                            Return CompareValues
                        Else
                            CompareResult = StrComp(Value2, Value1)
                        End If
                    Else
                        CompareResult = StrComp(Value2, Value1)
                    End If

                End If

                ' Both indexes are still zero on every path that reaches here, because the
                ' matching-name path returns above, so the StrComp result decides.
                If Compare1FirstIndex = 0 And Compare2FirstIndex = 0 Then
                    CompareValues = False
                    'If Compare Values >= 0 then
                    If (CompareType = ">=" Or CompareType = "GE") And CompareResult <= 0 Then Return True
                    If (CompareType = ">" Or CompareType = "GT") And CompareResult = -1 Then Return True

                    If (CompareType = "<=" Or CompareType = "LE") And CompareResult >= 0 Then Return True
                    If (CompareType = "<" Or CompareType = "LT") And CompareResult = 1 Then Return True

                    If (CompareType = "=" Or CompareType = "EQ") And CompareResult = 0 Then Return True
                    If (CompareType = "<>" Or CompareType = "NE" Or CompareType = "!=") And Not (CompareResult = 0) Then Return True
                End If
            ElseIf CompareMethod = CompareOptions.CommaSeparatedHeirarchy Then
                Dim i As Integer
                Dim v1, v2 As Object

                ' After these calls the code reads LenV1 and LenV2 as the level counts and reads
                ' each result from index 0.
                v1 = ParseString(Value1, ",", LenV1, True)
                v2 = ParseString(Value2, ",", LenV2, True)

                ' Levels are compared in order up to the shorter count, and the first unequal
                ' level decides. For "1,2,5" against "1,3", level 1 is equal and level 2 gives 2 <
                ' 3, so "<" is True.
                For i = 1 To CInt(IIf(LenV1 > LenV2, LenV2, LenV1))
                    ' Each level goes through CDbl, so a non-numeric level sends control to Quit.
                    ' The Double is stored back as text, and the equality test below compares that
                    ' text.
                    Value1 = CDbl(v1(i - 1))
                    Value2 = CDbl(v2(i - 1))

                    If Value1 = Value2 Then
                        CompareValues = False
                    Else
                        CompareValues = False
                        'If Compare Values >= 0 then
                        If (CompareType = ">=" Or CompareType = "GE") And CDbl(Value1) >= CDbl(Value2) Then Return True
                        If (CompareType = ">" Or CompareType = "GT") And CDbl(Value1) > CDbl(Value2) Then Return True

                        If (CompareType = "<=" Or CompareType = "LE") And CDbl(Value1) <= CDbl(Value2) Then Return True
                        If (CompareType = "<" Or CompareType = "LT") And CDbl(Value1) < CDbl(Value2) Then Return True

                        If (CompareType = "=" Or CompareType = "EQ") And CDbl(Value1) = CDbl(Value2) Then Return True
                        If (CompareType = "<>" Or CompareType = "NE" Or CompareType = "!=") And Not (CDbl(Value1) = CDbl(Value2)) Then Return True

                        Return CompareValues
                    End If
                Next i

                ' This is reached only when every shared level is equal. The value with fewer
                ' levels sorts as the greater, and equal level counts compare as equal. Example:
                ' "1,2" against "1,2,3" gives True for ">" and False for "<".
                Dim LevelResult As Integer = Math.Sign(LenV2 - LenV1)

                CompareValues = False
                If (CompareType = ">=" Or CompareType = "GE") And LevelResult >= 0 Then Return True
                If (CompareType = ">" Or CompareType = "GT") And LevelResult > 0 Then Return True

                If (CompareType = "<=" Or CompareType = "LE") And LevelResult <= 0 Then Return True
                If (CompareType = "<" Or CompareType = "LT") And LevelResult < 0 Then Return True

                If (CompareType = "=" Or CompareType = "EQ") And LevelResult = 0 Then Return True
                If (CompareType = "<>" Or CompareType = "NE" Or CompareType = "!=") And LevelResult <> 0 Then Return True
            ElseIf CompareMethod = CompareOptions.NodePair Then
                Dim arrNP1, arrNP2

                arrNP1 = ParseString(Value1, ";", LenV1, True)
                arrNP2 = ParseString(Value2, ";", LenV2, True)

                ' When the first parts match as text, the second parts decide; otherwise the first
                ' parts do, in both cases under LongThenString. For "A;GL.2" against "A;GL.10" the
                ' first parts match, and "GL.2" is less than "GL.10".
                If arrNP1(0) = arrNP2(0) Then
                    Value1 = arrNP1(1)
                    Value2 = arrNP2(1)
                Else
                    Value1 = arrNP1(0)
                    Value2 = arrNP2(0)
                End If

                Return CompareValues(Value1, Value2, CompareType, CompareOptions.LongThenString)
            ElseIf CompareMethod = CompareOptions.AbsoluteLongThenString Then
                ' As LongThenString on the names without a leading "-", so "-GL1" equals "GL1".
                Return CompareValues(If(Value1, "").TrimStart("-"c), If(Value2, "").TrimStart("-"c), CompareType, CompareOptions.LongThenString)
            Else
                ' StringOnly and Binary compare character codes, IgnoreCase compares text without
                ' case, and DoublePrecision compares two numbers as Double and anything else as
                ' StringOnly does.
                Dim CompareResult As Integer
                If CompareMethod = CompareOptions.DoublePrecision AndAlso IsNumericPlus(Value1) AndAlso IsNumericPlus(Value2) Then
                    ' CompareTo returns a negative, zero or positive value, so the Select below
                    ' reads it the same way as StrComp's -1, 0 or 1.
                    CompareResult = CDbl(Value1).CompareTo(CDbl(Value2))
                ElseIf CompareMethod = CompareOptions.IgnoreCase Then
                    CompareResult = StrComp(Value1, Value2, Microsoft.VisualBasic.CompareMethod.Text)
                Else
                    CompareResult = StrComp(Value1, Value2, Microsoft.VisualBasic.CompareMethod.Binary)
                End If
                Select Case CompareType
                    Case ">=", "GE" : Return CompareResult >= 0
                    Case ">", "GT" : Return CompareResult > 0
                    Case "<=", "LE" : Return CompareResult <= 0
                    Case "<", "LT" : Return CompareResult < 0
                    Case "=", "EQ" : Return CompareResult = 0
                    Case "<>", "NE", "!=" : Return CompareResult <> 0
                End Select
            End If
        End If
        Return CompareValues

Quit:
        ' Runtime errors in the branches above, such as a failed CInt or CDbl, land here. The
        ' message shows the values after any local changes, and the function returns False.
        MsgBox("Error in CompareValues (String)" & vbNewLine & Value1 & vbNewLine & Value2)
        Return CompareValues
    End Function


#End Region

#Region "Binary Search Functions"


    ''' <summary>
    ''' Returns the index of TestValue in LookupedArray, or -1 when no element matches. It searches
    ''' indexes 0 through MaxSearchIndex, or through the upper bound when MaxSearchIndex is 0. The
    ''' array must be sorted ascending under CompareMethod. Each element and TestValue reach
    ''' CompareValues as text through the implicit conversions that Option Strict Off allows.
    ''' </summary>
    Public Function BinarySearch(ByRef TestValue As Integer, ByRef LookupedArray() As Integer, Optional ByVal CompareMethod As CompareOptions = CompareOptions.LongThenString, Optional ByRef LookupIndexFor2D As Short = -1, Optional ByRef MaxSearchIndex As Integer = 0) As Integer
        Dim MaxLoc As Integer
        Dim NextIt As Integer
        Dim StepSize As Integer
        Dim newT As Integer
        Dim found As Boolean

        ' An empty array returns -1 before any indexing.
        If LookupedArray.GetUpperBound(0) = -1 Then Return -1
        On Error GoTo Quit

        ' A MaxSearchIndex of 0 means the whole array, so the search can't be limited to index 0
        ' alone.
        If MaxSearchIndex <> 0 Then
            MaxLoc = MaxSearchIndex
        Else
            MaxLoc = UBound(LookupedArray)
        End If

        ' newT ends as the smallest power of two greater than MaxLoc; for a MaxLoc of 5 it goes 1,
        ' 2, 4, 8.
        newT = 1

        ''double newT until newT>U
        Do While Not (MaxLoc < newT)
            newT = newT * 2
        Loop

        If MaxSearchIndex <> 0 Then
            MaxLoc = MaxSearchIndex
        Else
            MaxLoc = UBound(LookupedArray)
        End If

        'start in the middle
        NextIt = newT / 2
        ' The first probe is at newT/2, with a step of the same size, so for a MaxLoc of 5 that is
        ' index 4 with step 4. Each move is half the current step. "/" gives a Double that is
        ' rounded to even when stored, so a step of 1 halves to 0.
        StepSize = newT / 2

        'remove redundant search of array
        If LookupIndexFor2D = -1 Then
            ' Index 0 is checked here by plain equality because, when MaxLoc is 1 or more, the
            ' probes below land only on indexes of 1 or more.
            If LookupedArray(0) = TestValue Then
                NextIt = 0
                found = True
                Return 0
            End If

        End If

        Do
            If LookupIndexFor2D = -1 Then

                ' A probe past MaxLoc, which can happen since newT may exceed it, moves down
                ' without comparing. Trace on 10, 20, 30, 40, 50, 60 looking for 60: index 4 holds
                ' 50 < 60, so the search moves to 6 with step 2. Index 6 is past MaxLoc 5, so it
                ' moves to 5 with step 1, and index 5 matches.
                If NextIt > MaxLoc Then
                    NextIt = NextIt - (StepSize / 2)
                    StepSize = StepSize / 2
                Else
                    ' The element is the left operand, so "<" means it lies below TestValue and
                    ' the search moves up. Looking for 35 in the same array: 50 > 35 moves to 2,
                    ' 30 < 35 moves to 3, then 40 > 35 moves down with the step falling to 0, and
                    ' the search returns -1.
                    If CompareValues(LookupedArray(NextIt), TestValue, "<", CompareMethod) = True Then
                        NextIt = NextIt + (StepSize / 2)
                        StepSize = StepSize / 2

                    ElseIf CompareValues(LookupedArray(NextIt), TestValue, ">", CompareMethod) = True Then
                        NextIt = NextIt - (StepSize / 2)
                        StepSize = StepSize / 2

                    ElseIf CompareValues(LookupedArray(NextIt), TestValue, "=", CompareMethod) = True Then
                        Return NextIt
                    Else
                        ' If none of "<", ">" or "=" holds for the pair, the value is taken as
                        ' absent.
                        Return -1
                    End If
                End If
            Else
            End If

            ' A step of 0 means the probe made at step 1 has already been tried without a match.
            If StepSize <= 1 / 4 Then
                If found = False Then
                    Return -1
                    'STAMP: Issue with lookup
                Else

                    Debugger.Break()
                    Return Nothing
                    'STAMP: Issue with lookup
                End If

            End If
        Loop

' After the message the function returns -1, the same value as a search that finds nothing.
Quit:
        MsgBox("Error in BinarySearch" & vbNewLine & Err.Description & vbNewLine & "at line number " & Err.Erl & vbNewLine & "Please contact Contoso Engineering at support@contoso.example")
        Return -1
    End Function
    ''' <summary>
    ''' Searches column LookupIndexFor2D down the rows of a 2D array that is sorted ascending in
    ''' that column, and returns the matching row or -1. The probing is the same as in the 1D
    ''' Integer overload.
    ''' </summary>
    Public Function BinarySearch(ByRef TestValue As Integer, ByRef LookupedArray(,) As Integer, Optional ByVal CompareMethod As CompareOptions = CompareOptions.LongThenString, Optional ByRef LookupIndexFor2D As Short = -1) As Integer
        Dim MaxLoc As Integer
        Dim NextIt As Integer
        Dim StepSize As Integer
        Dim newT As Integer
        Dim found As Boolean

        On Error GoTo Quit

        ' UBound with no dimension argument gives the upper bound of the first dimension, so
        ' MaxLoc is the last row.
        MaxLoc = UBound(LookupedArray)
        newT = 1

        ''binary search on tall array to find row.
        ''double newT until newT>U
        Do While Not (MaxLoc < newT)
            newT = newT * 2
        Loop

        MaxLoc = UBound(LookupedArray)
        'start in the middle
        NextIt = newT / 2
        StepSize = newT / 2

        'remove redundant search of array
        If LookupIndexFor2D = -1 Then
        Else
            ' Row 0 is tested directly because, once MaxLoc is 1 or more, the loop's probes land
            ' only on row 1 or above.
            If LookupedArray(0, LookupIndexFor2D) = TestValue Then
                NextIt = 0
                found = True
                Return 0
            End If

        End If

        Do
            ''switch between wide and tall. if wide then... bottom
            If LookupIndexFor2D = -1 Then
                ' With no column chosen, StepSize becomes 0 and the check below returns -1 without
                ' any comparison.
                StepSize = 0
            Else
                If NextIt > MaxLoc Then
                    NextIt = NextIt - (StepSize / 2)
                    StepSize = StepSize / 2
                Else
                    If CompareValues(LookupedArray(NextIt, LookupIndexFor2D), TestValue, "<", CompareMethod) = True Then
                        NextIt = NextIt + (StepSize / 2)
                        StepSize = StepSize / 2

                    ElseIf CompareValues(LookupedArray(NextIt, LookupIndexFor2D), TestValue, ">", CompareMethod) = True Then
                        NextIt = NextIt - (StepSize / 2)
                        StepSize = StepSize / 2

                    ElseIf CompareValues(LookupedArray(NextIt, LookupIndexFor2D), TestValue, "=", CompareMethod) = True Then
                        Return NextIt
                    Else
                        Return -1
                    End If

                End If
            End If

            If StepSize <= 1 / 4 Then
                If found = False Then
                    Return -1
                    'STAMP: Issue with lookup
                Else

                    Debugger.Break()
                    Return Nothing
                    'STAMP: Issue with lookup
                End If
            End If
        Loop

Quit:
        ' After the message the function returns -1, the same value as a search that finds nothing.
        MsgBox("Error in BinarySearch" & vbNewLine & Err.Description & vbNewLine & "at line number " & Err.Erl & vbNewLine & "Please contact Contoso Engineering at support@contoso.example")
        Return -1
    End Function
    ''' <summary>
    ''' Same search as the 1D Integer overload, applied to a String array, with the strings passed
    ''' to CompareValues unchanged. The array must be ordered under the same mode; for example,
    ''' under LongThenString "GL.9" comes before "GL.10".
    ''' </summary>
    Public Function BinarySearch(ByRef TestValue As String, ByRef LookupedArray() As String, Optional ByVal CompareMethod As CompareOptions = CompareOptions.LongThenString, Optional ByRef LookupIndexFor2D As Short = -1, Optional ByRef MaxSearchIndex As Integer = 0) As Integer
        Dim MaxLoc As Integer
        Dim NextIt As Integer
        Dim StepSize As Integer
        Dim newT As Integer
        Dim found As Boolean

        If LookupedArray.GetUpperBound(0) = -1 Then Return -1
        On Error GoTo Quit

        ' A MaxSearchIndex of 0 means the whole array.
        If MaxSearchIndex <> 0 Then
            MaxLoc = MaxSearchIndex
        Else
            MaxLoc = UBound(LookupedArray)
        End If

        newT = 1

        'binary search on tall array to find row.
        'double newT until newT>U
        Do While Not (MaxLoc < newT)
            newT = newT * 2
        Loop

        If MaxSearchIndex <> 0 Then
            MaxLoc = MaxSearchIndex
        Else
            MaxLoc = UBound(LookupedArray)
        End If

        'start in the middle
        NextIt = newT / 2
        StepSize = newT / 2

        'remove redundant search of array
        If LookupIndexFor2D = -1 Then
            ' This test uses plain string equality rather than CompareMethod. When MaxLoc is 1 or
            ' more, the loop never probes index 0. So under modes such as IgnoreCase or
            ' StringLength, an element at index 0 that matches only under the mode, and not as
            ' identical text, is not returned.
            If LookupedArray(0) = TestValue Then
                NextIt = 0
                found = True
                Return 0
            End If

        End If

        Do
            ''switch between wide and tall. if wide then... bottom
            If LookupIndexFor2D = -1 Then

                ' A probe past MaxLoc moves down without comparing, as in the Integer overload.
                If NextIt > MaxLoc Then

                    NextIt = NextIt - (StepSize / 2)
                    StepSize = StepSize / 2
                Else
                    If CompareValues(LookupedArray(NextIt), TestValue, "<", CompareMethod) = True Then
                        NextIt = NextIt + (StepSize / 2)
                        StepSize = StepSize / 2

                    ElseIf CompareValues(LookupedArray(NextIt), TestValue, ">", CompareMethod) = True Then
                        NextIt = NextIt - (StepSize / 2)
                        StepSize = StepSize / 2

                    ElseIf CompareValues(LookupedArray(NextIt), TestValue, "=", CompareMethod) = True Then
                        Return NextIt
                    Else
                        Return -1
                    End If
                End If
            Else

            End If

            ' A step of 0 means the last possible probe has been tried without a match.
            If StepSize <= 1 / 4 Then
                If found = False Then
                    Return -1
                    'STAMP: Issue with lookup
                Else

                    Debugger.Break()
                    Return Nothing
                    'STAMP: Issue with lookup
                End If

            End If
        Loop

Quit:
        ' After the message the function returns -1, the same value as a search that finds nothing.
        MsgBox("Error in BinarySearch" & vbNewLine & Err.Description & vbNewLine & "at line number " & Err.Erl & vbNewLine & "Please contact Contoso Engineering at support@contoso.example")
        Return -1
    End Function


#End Region

End Module
