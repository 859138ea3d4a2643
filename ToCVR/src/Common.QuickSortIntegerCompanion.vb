' Sorts an inclusive index range of a string array in place with a recursive quicksort, and
' applies every swap to up to four companion arrays at the same positions so that rows spread
' across parallel arrays stay aligned. Comparisons go through CompareValues with the caller's
' CompareOptions and an operator string, and the operators are reversed for descending order.
' QuickSort reports errors in a message box. QuickSortR returns 0 or 1 and hands both of its
' sub-ranges on to QuickSort.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Globalization

Partial Module Common

    ''' <summary>
    ''' First and Last are inclusive indexes, usually the array's lower and upper bounds.
    ''' SecondArray holds integers, the third to fifth arrays are accessed late-bound as Objects,
    ''' and any companion left as Nothing is not touched. KeepIndexesTogether is only passed on to
    ''' the recursive calls, and CallingFunction appears only in error messages.
    ''' </summary>
    Public Sub QuickSort(ByRef SortArray() As String, ByVal First As Integer, ByVal Last As Integer, ByRef SortAscending As Boolean, ByRef CompareMethod As CompareOptions, ByRef SecondArray() As Integer, Optional ByRef ThirdArray As Object = Nothing, Optional ByRef FourthArray As Object = Nothing, Optional ByRef FifthArray As Object = Nothing, Optional ByRef SortIndexFor2D As Short = -1, Optional ByRef KeepIndexesTogether As Boolean = False, Optional ByVal CallingFunction As String = "Unknown")
        Dim CompareValue As String
        Dim HighIndex As Integer
        Dim LowIndex As Integer
        Dim TempString As String
        Dim SortSecondArray As Boolean
        Dim SortThirdArray As Boolean
        Dim SortFourthArray As Boolean
        Dim SortFifthArray As Boolean

        Dim EntryCounter As Byte = 0

        EntryCounter += 1
        On Error GoTo QuickSort_Error
        ' A one-element range is already sorted, and returning here is also where the recursion
        ' bottoms out.
        If First = Last Then Exit Sub
        If SortArray.Length < 1 Then Exit Sub

        'Check for passing Nothing as actual parameter
        If Not IsNothing(SecondArray) Then SortSecondArray = True
        If Not IsNothing(ThirdArray) Then SortThirdArray = True
        If Not IsNothing(FourthArray) Then SortFourthArray = True
        If Not IsNothing(FifthArray) Then SortFifthArray = True

        ' LowIndex scans forward and HighIndex scans backward from the two ends of the range, and
        ' after the loop both serve as the split point.
        LowIndex = First
        HighIndex = Last

        'Optional argument if dimensioned, pass SortIndexFor2D = 0 or 1 otherwise sort as 1D array
        If SortIndexFor2D = -1 Then
            'Sort a one-dimensional array by the values in SortArray
            CompareValue = CStr(SortArray((First + Last) / 2))
        Else
        End If

        ' The pivot value is a copy of the middle element, so swaps never change what is compared
        ' against. Because / is floating division and the index is rounded to even, First 0 and
        ' Last 3 give 1.5 and index 2, while 0 and 1 give 0.5 and index 0.
        Do
            If SortIndexFor2D = -1 Then
                If SortAscending Then
                    ' Each scan stops at the first element that is not strictly on its side of the
                    ' pivot, so values equal to the pivot get swapped and spread over both halves.
                    Do While CompareValues(SortArray(LowIndex), CompareValue, "<", CompareMethod)
                        LowIndex += 1
                        'protect against infinite loop
                        If LowIndex > SortArray.GetUpperBound(0) Then Stop
                    Loop
                    Do While CompareValues(SortArray(HighIndex), CompareValue, ">", CompareMethod)
                        HighIndex -= 1
                        'protect against infinite loop
                        If HighIndex < SortArray.GetLowerBound(0) Then Stop
                    Loop
                Else
                    ' For descending order the operators are exchanged, so larger values collect
                    ' at the low end.
                    Do While CompareValues(SortArray(LowIndex), CompareValue, ">", CompareMethod)
                        LowIndex += 1
                    Loop
                    Do While CompareValues(SortArray(HighIndex), CompareValue, "<", CompareMethod)
                        HighIndex -= 1
                    Loop
                End If
            Else
            End If
            ' When the two indexes meet, the swap is a no-op and the steps below carry them past
            ' each other, which ends the loop.
            If LowIndex <= HighIndex Then

                If SortIndexFor2D = -1 Then
                    TempString = SortArray(LowIndex)
                    SortArray(LowIndex) = SortArray(HighIndex)
                    SortArray(HighIndex) = TempString
                    ' Swapping the same two positions in each companion keeps a row's values
                    ' together. Each companion must therefore have valid indexes over the whole
                    ' sorted range.
                    If SortSecondArray Then
                        ' The integer goes through the String temporary, out with CStr and back
                        ' with CInt.
                        TempString = CStr(SecondArray(LowIndex))
                        SecondArray(LowIndex) = SecondArray(HighIndex)
                        SecondArray(HighIndex) = CInt(TempString)
                    End If
                    If SortThirdArray Then
                        ' The late-bound element passes through the String temporary, so it is
                        ' converted to text and back to the element type on each swap.
                        TempString = ThirdArray(LowIndex)
                        ThirdArray(LowIndex) = ThirdArray(HighIndex)
                        ThirdArray(HighIndex) = TempString
                    End If
                    If SortFourthArray Then
                        TempString = FourthArray(LowIndex)
                        FourthArray(LowIndex) = FourthArray(HighIndex)
                        FourthArray(HighIndex) = TempString
                    End If
                    If SortFifthArray Then
                        TempString = FifthArray(LowIndex)
                        FifthArray(LowIndex) = FifthArray(HighIndex)
                        FifthArray(HighIndex) = TempString
                    End If
                Else
                End If
                LowIndex += 1
                HighIndex -= 1
            End If

        Loop Until LowIndex > HighIndex
        ' After the loop HighIndex is below LowIndex, and every value from First to HighIndex
        ' belongs before every value from LowIndex to Last. For example, partitioning 0..4 can end
        ' with HighIndex 1 and LowIndex 3: the calls then sort 0..1 and 3..4, and index 2 already
        ' holds a value equal to the pivot.
        If First < HighIndex Then QuickSort(SortArray, First, HighIndex, SortAscending, CompareMethod, SecondArray, ThirdArray, FourthArray, FifthArray, SortIndexFor2D, KeepIndexesTogether, CallingFunction)
        If LowIndex < Last Then QuickSort(SortArray, LowIndex, Last, SortAscending, CompareMethod, SecondArray, ThirdArray, FourthArray, FifthArray, SortIndexFor2D, KeepIndexesTogether, CallingFunction)

        ' This exit keeps a successful sort from falling into the handler below.
        Exit Sub

QuickSort_Error:
        ' When an index lies past the upper bound, the message lists the bound and the four
        ' indexes. Any other error shows its description instead. In both cases the error is not
        ' raised to the caller.
        If First > SortArray.GetUpperBound(0) _
        Or Last > SortArray.GetUpperBound(0) _
        Or LowIndex > SortArray.GetUpperBound(0) _
        Or HighIndex > SortArray.GetUpperBound(0) Then
            MsgBox(SortArray.GetUpperBound(0) & vbNewLine & "First:" & First & vbNewLine & "Last:" & Last & vbNewLine & "Low:" & LowIndex & vbNewLine & "High:" & HighIndex & (IIf(CallingFunction = "Unknown", "", vbNewLine & "Called from " & CallingFunction)))
        Else
            MsgBox("Error in QuickSort" & vbNewLine & Err.Description & vbNewLine & "at line number " & Err.Erl & vbNewLine & "Please contact Example Support at support@vendor.example" & (IIf(CallingFunction = "Unknown", "", vbNewLine & "Called from " & CallingFunction)))
        End If

    End Sub

    ''' <summary>
    ''' Does the same sort as QuickSort but returns a code instead of always showing a message. It
    ''' returns 0 on success and 1 when an index went past the upper bound or another error stopped the sort.
    ''' </summary>
    Public Function QuickSortR(ByRef SortArray() As String, ByVal First As Integer, ByVal Last As Integer, ByRef SortAscending As Boolean, ByRef CompareMethod As CompareOptions, ByRef SecondArray() As Integer, Optional ByRef ThirdArray As Object = Nothing, Optional ByRef FourthArray As Object = Nothing, Optional ByRef FifthArray As Object = Nothing, Optional ByRef SortIndexFor2D As Short = -1, Optional ByRef KeepIndexesTogether As Boolean = False, Optional ByVal CallingFunction As String = "Unknown") As Byte
        Dim CompareValue As String
        Dim HighIndex As Integer
        Dim LowIndex As Integer
        Dim TempString As String
        Dim SortSecondArray As Boolean
        Dim SortThirdArray As Boolean
        Dim SortFourthArray As Boolean
        Dim SortFifthArray As Boolean

        ' The Byte result starts at 0 and only the handler sets it to 1, so the early exits below
        ' also report success.
        On Error GoTo QuickSort_Error
        If First = Last Then Exit Function
        If SortArray.Length < 1 Then Exit Function

        'Check for passing Nothing as actual parameter
        If Not IsNothing(SecondArray) Then SortSecondArray = True
        If Not IsNothing(ThirdArray) Then SortThirdArray = True
        If Not IsNothing(FourthArray) Then SortFourthArray = True
        If Not IsNothing(FifthArray) Then SortFifthArray = True

        LowIndex = First
        HighIndex = Last

        'Optional argument if dimensioned, pass SortIndexFor2D = 0 or 1 otherwise sort as 1D array
        If SortIndexFor2D = -1 Then
            'Sort a one-dimensional array by the values in SortArray
            CompareValue = CStr(SortArray((First + Last) / 2))
        Else
        End If

        Do
            If SortIndexFor2D = -1 Then
                If SortAscending Then
                    Do While CompareValues(SortArray(LowIndex), CompareValue, "<", CompareMethod)
                        LowIndex += 1
                    Loop
                    Do While CompareValues(SortArray(HighIndex), CompareValue, ">", CompareMethod)
                        HighIndex -= 1
                    Loop
                Else
                    Do While CompareValues(SortArray(LowIndex), CompareValue, ">", CompareMethod)
                        LowIndex += 1
                    Loop
                    Do While CompareValues(SortArray(HighIndex), CompareValue, "<", CompareMethod)
                        HighIndex -= 1
                    Loop
                End If
            Else
            End If
            ' As in QuickSort, this swaps the crossed-over pair and then steps both indexes
            ' inward.
            If LowIndex <= HighIndex Then

                If SortIndexFor2D = -1 Then
                    TempString = SortArray(LowIndex)
                    SortArray(LowIndex) = SortArray(HighIndex)
                    SortArray(HighIndex) = TempString

                    If SortSecondArray Then
                        TempString = CStr(SecondArray(LowIndex))
                        SecondArray(LowIndex) = SecondArray(HighIndex)
                        SecondArray(HighIndex) = CInt(TempString)
                    End If
                    If SortThirdArray Then
                        TempString = ThirdArray(LowIndex)
                        ThirdArray(LowIndex) = ThirdArray(HighIndex)
                        ThirdArray(HighIndex) = TempString
                    End If
                    If SortFourthArray Then
                        TempString = FourthArray(LowIndex)
                        FourthArray(LowIndex) = FourthArray(HighIndex)
                        FourthArray(HighIndex) = TempString
                    End If
                    If SortFifthArray Then
                        TempString = FifthArray(LowIndex)
                        FifthArray(LowIndex) = FifthArray(HighIndex)
                        FifthArray(HighIndex) = TempString
                    End If
                Else
                End If
                LowIndex += 1
                HighIndex -= 1
            End If

        Loop Until LowIndex > HighIndex
        ' The sub-ranges are sorted by QuickSort, so an error inside them is shown by QuickSort's
        ' message box and does not change this function's result.
        If First < HighIndex Then QuickSort(SortArray, First, HighIndex, SortAscending, CompareMethod, SecondArray, ThirdArray, FourthArray, FifthArray, SortIndexFor2D, KeepIndexesTogether, CallingFunction)
        If LowIndex < Last Then QuickSort(SortArray, LowIndex, Last, SortAscending, CompareMethod, SecondArray, ThirdArray, FourthArray, FifthArray, SortIndexFor2D, KeepIndexesTogether, CallingFunction)

        Exit Function

QuickSort_Error:
        ' Both branches return 1, but only errors other than an out-of-range index also show a
        ' message.
        If First > SortArray.GetUpperBound(0) _
        Or Last > SortArray.GetUpperBound(0) _
        Or LowIndex > SortArray.GetUpperBound(0) _
        Or HighIndex > SortArray.GetUpperBound(0) Then
            QuickSortR = 1
        Else
            MsgBox("Error in QuickSortR" & vbNewLine & Err.Description & vbNewLine & "at line number " & Err.Erl & vbNewLine & "Please contact Example Support at support@vendor.example" & (IIf(CallingFunction = "Unknown", "", vbNewLine & "Called from " & CallingFunction)))
            QuickSortR = 1
        End If

    End Function


End Module
