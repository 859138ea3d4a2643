Option Explicit On

Imports Microsoft.VisualBasic.DateAndTime
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

Partial Module Common
    Public thermal_model_no_conds As Integer

    Public text_editor_loc As Object
    Public file_loc As Object
    Public cur_ini As ini_info
    Public thermal_ini_loc As String
    Public timed_ok As Boolean
    Public msgbox_duration As Integer 'this sets the duration (in seconds) of the auto_closing msgbox

#Region "Common String manipulation functions"

    ''' <summary>
    ''' On an illegal separator the result is Nothing and NoEntries is -1, so callers must test
    ''' NoEntries before indexing. InputStr is only read.
    ''' </summary>
    Public Function ParseString(ByRef InputStr As String, ByVal Separator As Object, ByRef NoEntries As Integer, Optional ByRef TrimValues As Boolean = True) As String()

        '-------------------------------------------------------------------------------------------------------------------------------------------------
        ' DESC:   Parses a string into an array, with user-defined delimiters.  Can handle constant width fields, as well as comma and tab delimited 
        '         files. Trims the returned values if desired.
        ' 
        ' IN:     InputStr          -  String that we are to parse
        '         Separator         -  If Separator is an Integer, parse assuming a "constant numeric width" file
        '                           -  If Separator is a String, assume the string is the field separator
        '                           -  If Separator is an Array, use the array values to parse the values in InputStr
        '         NoEntries         -  Returns the number of substrings found
        '         TrimValues        -  Option to trim the parsed string values
        '
        ' OUT:    Substrings found (trimmed, by default)
        '
        ' CREATED: Feb,25 2005
        '-------------------------------------------------------------------------------------------------------------------------------------------------

        Dim Tmp() As String
        Dim TypeSeparator As String
        Dim ConstFieldWidth, FirstPos, I, J As Integer


        '-----------------------------------------------
        ' Check the type of the separator parameter
        '-----------------------------------------------
        If Not (IsArray(Separator)) Then

            '------------------------------------------
            ' We have a constant width file
            '------------------------------------------
            If TypeName(Separator) = "Byte" Or TypeName(Separator) = "Integer" Or TypeName(Separator) = "Long" Then

                ' Only Byte, Integer or Long widths reach here; a Short or Double goes to the
                ' illegal branch. The width must be at least 1, since it is used as a divisor.
                ConstFieldWidth = CShort(Separator)

                '----------------------------------------------------
                ' Divide the input buffer into sections of length
                ' ConstFieldWidth.  Add 1 to the returned value of
                ' NTokens if there is any remainder
                '----------------------------------------------------
                NoEntries = (Len(InputStr) \ ConstFieldWidth) + CInt(IIf(Len(InputStr) Mod ConstFieldWidth, 1, 0))
                ' A partial last field counts as an entry. Example: 23 characters at width 5 give
                ' 4 + 1 = 5 fields, the last holding 3 characters. Empty input gives NoEntries 0
                ' and an empty array.
                ReDim Tmp(NoEntries - 1)

                '---------------------------------------------------------------
                ' Start picking extracting substrings of ConstFieldWidth length
                '---------------------------------------------------------------
                For I = 0 To NoEntries - 1

                    Tmp(I) = Mid(InputStr, ((I * ConstFieldWidth) + 1), ConstFieldWidth)
                    If TrimValues Then Tmp(I) = Trim(Tmp(I))

                Next I

                ParseString = Tmp
                Exit Function


            ElseIf TypeName(Separator) = "String" Then

                '------------------------------------------
                ' We have a single-character delimiter
                '------------------------------------------
                Tmp = Split(InputStr, Separator.ToString, -1, CompareMethod.Binary)
                ' Split treats the whole Separator string as one delimiter. For empty input it
                ' returns one empty element, so NoEntries is at least 1 here. Adjacent delimiters
                ' give empty fields.
                NoEntries = UBound(Tmp) + 1
                If TrimValues Then
                    For I = 0 To NoEntries - 1
                        Tmp(I) = Trim(Tmp(I))
                    Next I
                End If

                ParseString = Tmp
                Exit Function
            Else

                '------------------------
                ' Illegal usage
                '------------------------
                MsgBox("Illegal delimiter type entered")
                ParseString = Nothing
                NoEntries = -1
                Exit Function

            End If


        ElseIf TypeName(Separator(0)) = "Byte" Or TypeName(Separator(0)) = "Integer" Or TypeName(Separator(0)) = "Long" Then

            '----------------------------------------------------------------
            ' We have a variable field width file.  The separator variable
            ' is an array containing the field widths
            '----------------------------------------------------------------
            NoEntries = UBound(Separator) + 1
            ReDim Tmp(NoEntries - 1)
            FirstPos = 1
            ' Fields are never trimmed in this branch, whatever TrimValues says. Widths are
            ' consumed left to right: 3, 5, 2 on "ABCDEFGHIJ" give "ABC", "DEFGH", "IJ". Fields
            ' past the end of InputStr come back empty.
            For I = 0 To NoEntries - 1

                If Not IsNumericPlus((Separator(I))) Then

                    MsgBox("Illegal value entered in Field Width Array")
                    ParseString = Nothing
                    NoEntries = -1
                    Exit Function
                Else
                    Tmp(I) = Mid(InputStr, FirstPos, CShort(Separator(I)))
                    FirstPos = FirstPos + Separator(I)
                End If

            Next I

            ParseString = Tmp

        ElseIf TypeName(Separator(0)) = "String" Then
            '----------------------------------------------------------------------
            ' We have multi-character delimiters.  The separator array contains
            ' the delimiters used to break up the input string.
            '----------------------------------------------------------------------

            ReDim Tmp(20)
            FirstPos = 1
            NoEntries = 0
            For I = 1 To Len(InputStr)

                '----------------------------------------------------------
                ' Start searching for the first delimiter in the Separator array.
                ' When it is found, extract the substring, otherwise keep
                ' stepping through InputStr from left to right
                '----------------------------------------------------------
                TypeSeparator = Mid(InputStr, I, 1)
                ' Each input character is compared on its own, so only one-character entries in
                ' Separator can match. Entries that are not strings are skipped.
                For J = 0 To UBound(Separator)

                    If TypeName(Separator(J)) = "String" Then

                        If TypeSeparator = Separator(J) Then
                            ' Adjacent delimiters produce an empty field.
                            Tmp(NoEntries) = Mid(InputStr, FirstPos, I - FirstPos)
                            If TrimValues Then Tmp(NoEntries) = Trim(Tmp(NoEntries)) 'TrimValues, trim the output values?
                            FirstPos = I + 1
                            NoEntries = NoEntries + 1
                            If NoEntries > UBound(Tmp) Then ReDim Preserve Tmp(NoEntries + 20)
                            Exit For
                        End If

                        ' The text after the last delimiter is stored at index NoEntries and
                        ' counted after the loop. If InputStr ends with a delimiter, that slot
                        ' stays Nothing.
                        If I = Len(InputStr) Then
                            Tmp(NoEntries) = Mid(InputStr, FirstPos, I - FirstPos + 1)
                            If TrimValues Then Tmp(NoEntries) = Trim(Tmp(NoEntries)) 'TrimValues, trim the output values?
                        End If

                        ' If we have more entries than elements allocated in the array Tmp, resize Tmp
                        If NoEntries > UBound(Tmp) Then ReDim Preserve Tmp(NoEntries + 20)

                    End If
                Next J

            Next I

            '-----------------------------------------------------------------------------------
            ' Done the parsing job, now set the size of the return array to NoEntries (maybe
            ' less than the original allocated), then assign Tmp to the return array
            '-----------------------------------------------------------------------------------
            ReDim Preserve Tmp(NoEntries)
            NoEntries = NoEntries + 1
            ' For empty InputStr this returns one Nothing element with NoEntries 1.
            ParseString = Tmp

        End If

    End Function

    ''' <summary>
    ''' Find and ReplaceWith are typed String, so the checks below only trip on Nothing. The
    ''' function then shows a message and returns Nothing.
    ''' </summary>
    Public Function ReplaceString(ByRef InputStr As String, ByVal Find As String, ByVal ReplaceWith As String) As String

        '-----------------------------------------------------------------------------------------------------------------------------
        ' DESC:   Replaces any occurance of the string FIND (case sensitive) in the InputStr with the string REPLACEWITH
        ' 
        ' IN:     InputStr          -  The original string to make the swap in
        '         Find              -  String we are looking for, case sensitive
        '         ReplaceWith       -  String that we plan to place in the InputStr
        '
        ' OUT:    Returns the swapped string
        '
        ' CREATED: Sep 21,2005
        '-----------------------------------------------------------------------------------------------------------------------------

        Dim TmpStr As String

        If Not IsArray(Find) Then

            If TypeName(Find) <> "String" Then
                MsgBox("Only string expressions are valid for the Find parameter")
                Exit Function
            End If
        End If

        If Not IsArray(ReplaceWith) Then

            If TypeName(ReplaceWith) <> "String" Then
                MsgBox("Only string expressions are valid for the ReplaceWith parameter")
                Exit Function
            End If
        End If

        '----------------------------------------------------------------
        ' Now that we know thing are okay, start replacing the string
        '----------------------------------------------------------------
        TmpStr = InputStr
        TmpStr = Replace(TmpStr, Find, ReplaceWith)

        ReplaceString = TmpStr

    End Function

    ''' <summary>
    ''' A Nothing array for Find or ReplaceWith shows a message and returns Nothing.
    ''' </summary>
    Public Function ReplaceString(ByRef InputStr As String, ByVal Find() As String, ByVal ReplaceWith() As String) As String

        '----------------------------------------------------------------------------------------------------------------------------------------------------------
        ' DESC:   Replaces any occurance of the array Find(*) (case sensitive) in the InputStr with the corresponding value in the array ReplaceWith(*)
        '
        ' IN:     InputStr          -  The original string to make the swap in
        '         Find              -  Array of the strings we will be replacing in InputStr
        '         ReplaceWith       -  Array of strings to replace the corresponding values in the array Find(*)
        '
        ' OUT:    Returns the swapped string
        '
        ' CREATED: Feb 27,2006
        '----------------------------------------------------------------------------------------------------------------------------------------------------------

        Dim I As Integer
        Dim TmpStr As String

        '---------------------------------------------------------------
        ' Make sure the find() array is of type strings.  Note that
        ' at this time, we will not check for duplicate values
        '---------------------------------------------------------------
        If Not IsArray(Find) Then

            If TypeName(Find) <> "String" Then
                MsgBox("Only string expressions are valid for the Find parameter")
                Exit Function
            End If
        End If

        If Not IsArray(ReplaceWith) Then

            If TypeName(ReplaceWith) <> "String" Then
                MsgBox("Only string expressions are valid for the ReplaceWith parameter")
                Exit Function
            End If
        End If

        '------------------------------------------------------
        ' Make sure both arrays are the same dimension size
        '------------------------------------------------------
        If UBound(ReplaceWith) <> UBound(Find) Then
            ' Unequal lengths return Nothing after the message, with no replacement made.
            MsgBox("The Find array and the ReplaceWith array must have the same dimensions")
            Exit Function
        End If

        '----------------------------------------------------------------
        ' Now that we know things are okay, start replacing the strings
        '----------------------------------------------------------------
        TmpStr = InputStr
        For I = 0 To UBound(Find)

            ' Pairs are applied in order, and each sees the result of the ones before it. Find
            ' {"A", "B"} with ReplaceWith {"B", "C"} turns "A" into "C".
            TmpStr = Replace(TmpStr, Find(I), ReplaceWith(I))

        Next

        ReplaceString = TmpStr
    End Function

    ''' <summary>
    ''' Matching ignores case, and the tokens around each register are kept. Inputstr is ByVal, so
    ''' the caller's string is not changed.
    ''' </summary>
    Public Function ReplaceRegister(ByVal Inputstr As String, ByVal RegisterStr As String, ByVal RegisterValue As String) As String
        'This function replaces the register in a copy of coefficient string with the corresponding value entered

        Dim tokens1() As String = New String(9) {}
        Dim tokens2() As String = New String(9) {}
        Dim pos1, pos2 As Integer
        Dim temp_str As String
        Dim i, j As Integer

        tokens1(0) = " " : tokens2(0) = " "
        tokens1(1) = "," : tokens2(1) = ","
        tokens1(2) = "(" : tokens2(2) = ")"
        tokens1(3) = "+" : tokens2(3) = "+"
        tokens1(4) = "-" : tokens2(4) = "-"
        tokens1(5) = "/" : tokens2(5) = "/"
        tokens1(6) = "*" : tokens2(6) = "*"
        tokens1(7) = "^" : tokens2(7) = "^"
        ' tokens2(8) is empty, so a j = 8 pattern matches a register followed by anything. The
        ' check below limits that case to a register at the very end of the string.
        tokens1(8) = "=" : tokens2(8) = ""

        With Inputstr

            If Not Inputstr.ToUpper.IndexOf(RegisterStr.ToUpper) = -1 Then

                While 1 = 1 'continues looping until all registers found and corrected
                    pos1 = -1

                    For i = 0 To 8
                        For j = 0 To 8

                            ' Every pattern needs a left token directly before the register and a
                            ' right token directly after it. So "AI11," never matches "AI1,", and
                            ' a register at index 0 of the string is not found. Both sides are
                            ' upper-cased, so matching ignores case.
                            pos1 = Inputstr.ToUpper.IndexOf(tokens1(i) & RegisterStr.ToUpper & tokens2(j))

                            'if string found is of form "...=AI1" then make sure there's nothing else after the 3 character token
                            ' makes sure that commands like (=AI11,1200,12,600) register AI1 does not get triggered
                            If j = 8 Then

                                If (Not pos1 + 1 + RegisterStr.Length = Inputstr.Length) Then

                                    pos2 = pos1

                                    While Not pos2 = -1
                                        pos1 = pos2
                                        pos2 = Inputstr.ToUpper.IndexOf(tokens1(i) & RegisterStr.ToUpper & tokens2(j), pos2 + 1)
                                    End While

                                    ' Keeps the last such match only when the register ends the
                                    ' string, which is when pos1 + 1 + register length equals the
                                    ' string length. Example: "X=AI1" gives 1 + 1 + 3 = 5, so it
                                    ' is replaced.
                                    If Not pos1 + 1 + RegisterStr.Length = Inputstr.Length Then pos1 = -1

                                End If
                            End If

                            If Not pos1 = -1 Then
                                Exit For
                            End If

                        Next

                        If Not pos1 = -1 Then
                            Exit For
                        End If

                    Next

                    ' The replacement keeps both bounding tokens: the prefix runs through the left
                    ' token, and temp_str starts at the right token. Example: "2*(AI1+3)" with
                    ' register "AI1" and value "5" matches "(AI1+" at index 2, giving "2*(" & "5"
                    ' & "+3)" = "2*(5+3)".
                    If Not pos1 = -1 Then
                        If Not pos1 + 1 + RegisterStr.Length = Inputstr.Length Then
                            temp_str = Inputstr.Substring(pos1 + RegisterStr.Length + 1)
                        Else
                            temp_str = ""
                        End If
                        ' A left token at index 0 is kept like any other.
                        Inputstr = Inputstr.Substring(0, pos1 + 1) & RegisterValue & temp_str
                    ElseIf i = 9 And j = 9 Then
                        ' This is the only way out of the loop. When both For loops finish without
                        ' a match, i and j are both left at 9. If RegisterValue itself holds the
                        ' register between two of these tokens, each pass finds it again and the
                        ' loop never ends.
                        Exit While
                    End If

                End While

            End If

        End With

        ReplaceRegister = Inputstr

    End Function

    Public Function SubstringCount(ByVal InputStr As String, ByVal SubString As String) As Integer

        '-----------------------------------------------------------------------------------------------------------------------------------------------
        ' DESC: RUNS THROUGH THE INPUTSTR AND COUNTS FOR THE NUMBER OF TIMES THE SUBSTRING OCCURS.
        ' 
        ' IN:   INPUTSTR = MAIN STRING
        '       SUBSTRING = WHAT WE ARE LOOKING FOR IN THE MAIN (INPUTSTR) STRING
        '
        '
        ' OUT:  NUMBER OF TIMES SUBSTRING OCCURS IN INPUTSTR
        '
        ' CREATED: SEPT 21,2005.
        '-----------------------------------------------------------------------------------------------------------------------------------------------

        Dim ct As Integer
        Dim pt As Integer

        pt = 1
        ct = 0

        While True
            ' InStr is 1-based and returns 0 when nothing is found, so pt = 1 means no further
            ' match. The next search starts one past the last match, so overlaps count: "aa"
            ' occurs twice in "aaa". An empty InputStr gives 0.
            pt = InStr(pt, InputStr, SubString) + 1

            If Not pt = 1 Then
                ct = ct + 1
            Else
                Exit While
            End If

        End While

        SubstringCount = ct

    End Function

#End Region

#Region "New String and Numerical Manipulation Functions"

    ''' <summary>
    ''' InputStr goes through CSng, so only about seven significant digits survive. An empty
    ''' FormatStr means "0.0".
    ''' </summary>
    Public Function FormatPlus(ByVal InputStr As Object, Optional ByVal FormatStr As String = "") As String

        '--------------------------------------------------------------------------------------------------------
        ' DESC: FORMATS THE VALUE CONTAINED IN INPUTSTR USING THE RULES FROM FORMATSTR.
        '         THIS IS SIMILAR TO THE NORMAL VB FORMAT FUNCTION, BUT PREVENTS THIS ONE VERY ANNOYING BUG:
        '            Format(30.01,"0.0") = "30.0"  -----> This is correct
        '            but
        '            Format(0.01," 0.0") = "0.0"   -----> This is NOT correct, the correct answer should be 0.1
        ' 
        ' IN:   INPUTSTR = SINGLE VALUE containing a numerical value that is to be formated
        '       FORMATSTR = THE STRING FORMATTING "RULES", i.e. "0.0", "0.00", etc...
        '
        ' OUT:  FORMATTED STRING
        '
        ' CREATED: FEB 25, 2008
        '--------------------------------------------------------------------------------------------------------

        Dim strTmp As String

        '-----------------------------------------------------------------------------------
        ' IF FORMATSTR WAS NOT GIVEN OR IS NULL, SET THE DEFAULT FORMAT STRING TO "0.0"
        '-----------------------------------------------------------------------------------
        If FormatStr = "" Then FormatStr = "0.0"

        '------------------------------------------------------------------
        ' FORMAT THE STRING AND CHECK TO SEE THAT WE ARE STILL IN BOUNDS
        '------------------------------------------------------------------
        strTmp = Format(CSng(InputStr), FormatStr)

        '------------------------------------------------------------------
        ' KLUDGE TO HANDLE VB PROBLEM
        '------------------------------------------------------------------
        If CSng(InputStr) = "0.0" Then Return "0.0"
        ' Adds one decimal place per pass until the text is nonzero. Example: 0.004 with "0.0"
        ' gives "0.0", then "0.00", then "0.004". The zero check above must stay first, or a zero
        ' input would never leave this loop. A FormatStr without a decimal point gets one along
        ' with the first added zero.
        While CSng(strTmp) = 0
            FormatStr = FormatStr + If(InStr(FormatStr, ".") = 0, ".0", "0")
            strTmp = Format(CSng(InputStr), FormatStr)
        End While

        'since if inputstr is a ridiculously small number like 3*e-15 then format is necessary to get rid of last digit to get
        'the number to be comparable to 0.0 for deciding whether the setpoint should be at 0.0, after the loop exits the first
        'decimal number will be found out by the first if statement, but the rest would be found out by the last series of if
        'statements
        If strTmp.StartsWith("0.") Then
            ' Results below one get one more digit. Example: 0.25 with "0.0" formats as "0.3",
            ' then becomes "0.25", and 0.004 ends as "0.0040". Negative results start with "-" and
            ' do not get this digit.
            FormatStr = FormatStr + "0"
            strTmp = Format(CSng(InputStr), FormatStr)
        End If

        Return strTmp

    End Function

#End Region

#Region "Sorting and Scanning Routines"

    ''' <summary>
    ''' Sorts SortArray in place from First to Last inclusive.
    ''' </summary>
    Public Sub QuickSort(ByRef SortArray() As String, ByVal First As Integer, _
                              ByVal Last As Integer, ByRef SortAscending As Boolean, _
                              ByRef CompareMethod As CompareOptions, Optional ByVal CallingFunction As String = "Unknown")
        '----------------------------------------------------------------------------------------------------------------------
        ' DESC:   Recursive quicksort algorithm
        ' 
        ' IN:     SortArray           - Array we are to sort passed by reference
        '         SortAscending       - Sort in ascending or descending order?  This is passed by reference
        '         First, Last         - Range of values to sort
        '         CompareMethod       - Compare method used by comparevalues (string, long, number....)
        '         CallingFunction     - This is used to send useful information back to the developers if a bug is found
        '
        ' OUT:    Does not explicitly return anything, the returning array is set to SortArray
        '
        '
        ' CREATED: Feb 17, 2005
        ' MODIFIED: Oct 28, 2009
        '           Copied a modified version of Common.vb/aero model to be used for new MDF coordinate system in ToCVR module
        '----------------------------------------------------------------------------------------------------------------------

        Dim Low As Integer
        Dim High As Integer
        Dim SilentCounter As Byte
        Dim I As Integer
        Dim Middle, Temp, tmpLow, tmpHigh As String
        Dim RecoverArray(0) As String

        SilentCounter = 0

        'IF THE REQUESTED NUMBER OF VALUES TO SORT IS LESS THAN 50, THEN SEND THE SORT ARRAY 1 BY 1, BUT FIRST RECOVER THE ARRAY
        If UBound(SortArray) < 50 Then

            ' The snapshot is taken on every call, including recursive ones, so the dump shows the
            ' range as it was when the failing call began. When UBound is 50 or more, RecoverArray
            ' keeps its single Nothing slot and the dump lists only index 0.
            ReDim RecoverArray(UBound(SortArray))

            For I = 0 To UBound(SortArray)

                RecoverArray(I) = SortArray(I)

            Next

        End If

        SilentCounter = SilentCounter + 1

        ' Errors from here on are caught and reported below, and the routine then returns
        ' normally. The caller never sees an exception, and the array may be left partly sorted.
        On Error GoTo ErrorDetector

        '------------------------------------------------------
        ' If First = Last, then we reached our exit condition
        ' and we're ready to bail out
        '------------------------------------------------------
        If First = Last Then
            Exit Sub

        ElseIf SortArray.Length < 1 Then

            Exit Sub

        ElseIf First = SortArray.GetLowerBound(0) And Last < (First - 7) Then

            Dim BottomIndex As Byte = CByte(First)
            Dim TopIndex As Byte = CByte(Last)
            Dim tmpLowIndex As Byte
            Dim tmpHighIndex As Byte
            Dim tmpSwap As String

            While (TopIndex - BottomIndex) > 1

                tmpLow = SortArray(BottomIndex)
                tmpLowIndex = BottomIndex
                tmpHigh = SortArray(TopIndex)
                tmpHighIndex = TopIndex

                For I = BottomIndex To CInt(TopIndex)

                    If CompareValues(SortArray(I), tmpLow, "<", CompareOptions.LongThenString) Then
                        tmpLow = SortArray(I)
                        tmpLowIndex = CByte(I)
                    End If


                    If CompareValues(SortArray(I), tmpHigh, ">", CompareOptions.LongThenString) Then
                        tmpHigh = SortArray(I)
                        tmpHighIndex = CByte(I)
                    End If

                Next

                tmpSwap = SortArray(BottomIndex)
                SortArray(BottomIndex) = tmpLow
                SortArray(tmpLowIndex) = tmpSwap

                tmpSwap = SortArray(TopIndex)

                If Not tmpHighIndex = tmpLowIndex Then
                    SortArray(TopIndex) = tmpHigh
                    SortArray(tmpHighIndex) = tmpSwap

                    BottomIndex = BottomIndex + 1
                    TopIndex = TopIndex - 1
                    'else if tmphighindex=tmpLowIndex, then that means that last and first are the only values left to compare, no need to swap 
                End If

            End While
            Exit Sub

        End If

        '--------------------------------------------------------------------------------------
        ' Store the values contained in First, Last in two temp locations
        '--------------------------------------------------------------------------------------
        Low = First
        High = Last

        '---------------------------------------------------------------------------------------
        ' Find where the Sort value is in the list.  We do this to minimize the number of
        ' recursive function calls
        '---------------------------------------------------------------------------------------
        Middle = SortArray((First + Last) / 2)
        Do

            If SortAscending Then
                '-------------------------------------------------------------------------
                ' Ascending order ==> small numbers at the beginning of the list
                '-------------------------------------------------------------------------
                While CompareValues(SortArray(Low), Middle, "<", CompareMethod)
                    Low = Low + 1  ' Locate the first element >= the Middle 
                End While

                While CompareValues(SortArray(High), Middle, ">", CompareMethod)
                    High = High - 1  'Locate the last element <= the Middle 
                End While
            Else
                '-------------------------------------------------------------------------
                ' Descending order, large values at the beginning of the list
                '-------------------------------------------------------------------------
                While CompareValues(SortArray(Low), Middle, ">", CompareMethod)
                    Low = Low + 1  ' Locate the first element <= the Middle 
                End While

                While CompareValues(SortArray(High), Middle, "<", CompareMethod)
                    High = High - 1  'Locate the last element >= the Middle 
                End While

            End If

            '---------------------------------------------------------------------------
            ' Once we've narrowed the possible regions of the list, set the
            ' NewMiddle to the lowest element in the right half of the list if
            ' the lowest point in the right half of the list (Element No=Low) is
            ' <= the Middle.  If the lowest point in the right half has Element No=Low
            ' then test the next element in the list. Stop when this lowest point is
            ' reatched in the right side of the list and swap the left and right portions
            ' of the list if needed
            '---------------------------------------------------------------------------
            If Low <= High Then

                Temp = SortArray(Low)
                SortArray(Low) = SortArray(High)
                SortArray(High) = Temp

                ' Stepping past both swapped slots keeps the loop moving even when both values
                ' equal the pivot.
                Low = Low + 1
                High = High - 1

            End If

        Loop Until Low > High '-end do

        '-------------------------------------------------------------------------------------
        ' Now that we've found where the Middle is in the list, we turn around and
        ' recursively break the list into smaller regions, then sort those regions
        '-------------------------------------------------------------------------------------
        If First < High Then QuickSort(SortArray, First, High, SortAscending, CompareMethod, CallingFunction)
        ' Only First..High and Low..Last remain. At most one element lies between High and Low,
        ' and it equals the pivot. Each call has its own error handler, so a failure deep in the
        ' recursion is reported there and the outer calls keep sorting.
        If Low < Last Then QuickSort(SortArray, Low, Last, SortAscending, CompareMethod, CallingFunction)

        Exit Sub

ErrorDetector:

        '----------------------------------------------------------
        ' SOMETHING BAD HAPPENED, SO TRY TO FIGURE OUT WHAT IT IS
        '----------------------------------------------------------

        'IF FIRST OR LAST OR LOW OR HIGH ARE GREATER THAN THE ARRAY POINTED TO, WRITE THEM TO ERROR FILE
        If First > SortArray.GetUpperBound(0) Or Last > SortArray.GetUpperBound(0) Or Low > SortArray.GetUpperBound(0) Or High > SortArray.GetUpperBound(0) Then
            ' Reached when an index passed the upper bound. It shows that bound and the four
            ' indices so the bad range can be traced.
            MsgBox(CStr(SortArray.GetUpperBound(0)) & vbNewLine & _
                   "First:" & CStr(First) & vbNewLine & _
                   "Last:" & CStr(Last) & vbNewLine & _
                   "Low:" & CStr(Low) & vbNewLine & _
                   "High:" & CStr(High) & _
                   IIf(CallingFunction <> "Unknown", ControlChars.NewLine & "Called from " & CallingFunction, ""))

            If MsgBox("Dump data info to C:\Temp\SortDataError.txt?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                Dim error_file As New StreamWriterPlus("C:\Temp\SortDataError.txt")
                Dim iter_num As String = ""
                Dim arr_val As String = ""

                For I = 0 To UBound(RecoverArray)

                    iter_num = iter_num & CStr(I) & "," & RecoverArray(I) & vbNewLine
                    arr_val = arr_val & CStr(I) & "," & SortArray(I) & vbNewLine

                Next

                ' The file holds First and Last, then the snapshot, then the current array, one
                ' "index,value" line each. Both lists are bounded by RecoverArray.
                error_file.WriteLine("First: " & CStr(First) & vbNewLine & "Last: " & CStr(Last) & vbNewLine & iter_num & arr_val)
                error_file.Close()
            End If

        Else

            'IF THIS ISN'T IT, JUST SAVE ERROR INFO TO AN ERROR FILE
            MsgBox("Error in QuickSort" & ControlChars.NewLine & _
                    Err.Description & ControlChars.NewLine & _
                    "at line number " & CStr(Err.Erl) & ControlChars.NewLine & _
                    "Please contact Northwind Engineering at help@northwind.example" & _
                    IIf(CallingFunction <> "Unknown", ControlChars.NewLine & "Called from " & CallingFunction, ""))

            If MsgBox("Dump data info to C:\Temp\SortDataError.txt?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                Dim error_file As New StreamWriterPlus("C:\Temp\SortDataError.txt")
                Dim iter_num As String = ""
                Dim arr_val As String = ""

                For I = 0 To UBound(RecoverArray)

                    iter_num = iter_num & CStr(I) & "," & RecoverArray(I) & vbNewLine
                    arr_val = arr_val & CStr(I) & "," & SortArray(I) & vbNewLine

                Next

                error_file.WriteLine("First: " & CStr(First) & vbNewLine & "Last: " & CStr(Last) & vbNewLine & iter_num & arr_val)
                error_file.Close()
            End If

        End If

    End Sub

#End Region

End Module
