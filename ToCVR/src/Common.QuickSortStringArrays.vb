Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Math

Partial Module Common

#Region "Sorting"
    '--------------------------------------------------------------------------------
    ' QuickSortR
    '--------------------------------------------------------------------------------
    Public Function QuickSortR(ByRef SortArray() As String, First As Integer, Last As Integer, ByRef SortAscending As Boolean, ByRef CompareMethod As CompareOptions, Optional ByVal CallingFunction As String = "Unknown") As Byte
        '+ Purpose: This function sorts a string array from low to high using a
        '+   simplified quick sort.
        '+   Designed for creating a unique list or determining number of
        '+   unique items
        '+ Notes: SortArray will be sorted the way you need it to be sorted
        '+   by the time this function exits. SortAscending is True
        '+   when the string array is to be sorted in ascending order,
        '+   SortAscending is False when the string array is to be sorted
        '+   in descending order

        ' — DECLARATIONS ———————————————————
        Const r As Byte = 0, v As Byte = 1
        ' Zero means success, matching r, so SubResult starts as success.
        Dim SubResult As Byte = 0
        Dim ILow As Integer
        Dim IHigh As Integer, MidValue As String
        Dim Temp As String
        ' — ERROR HANDLER ——————————————————
        On Error GoTo QuickSortR_err

        ' — BEGIN VALIDATION ———————————————

        If First = Last Then Return r
        ' An empty array has nothing to sort and returns r. A one-element range has already
        ' returned above.
        If SortArray.Length < 1 Then Return r

        ' — BEGIN FUNCTION —————————————————

        If First = SortArray.GetLowerBound(0) And Last < First - 7 Then
            ' We must be initializing the array.
            ' Assume it is small and use a stupid bubble sort. Would be 
            ' faster to do the quick sort, but that requires pivoting 
            ' against Ubound(FormulaArray), which is much more complicated.
            ' That will give a stack overflow unless the processor is
            ' doing lots of pivoting as well.
            Dim iStepLow As Byte, iStepHigh As Byte
            ' Indexes in this branch are Byte, so a First or Last outside 0 to 255 raises an
            ' overflow that goes to QuickSortR_err.
            iStepLow = CType(First, Byte)
            iStepHigh = CType(Last, Byte)
            ' Each pass moves the smallest value to iStepLow and the largest to iStepHigh. It
            ' always uses LongThenString in ascending order, whatever CompareMethod and
            ' SortAscending say.
            Do While iStepHigh - iStepLow > 1
                Dim StepMinValue As String
                Dim StepMinIndex As Byte
                Dim StepMaxValue As String
                Dim StepMaxIndex As Byte
                Dim iStep As Integer
                StepMinValue = SortArray(iStepLow)
                StepMinIndex = iStepLow
                StepMaxValue = SortArray(iStepHigh)
                StepMaxIndex = iStepHigh
                For iStep = iStepLow To iStepHigh
                    If CompareValues(SortArray(iStep), StepMinValue, "<", CompareOptions.LongThenString) Then
                        StepMinValue = SortArray(iStep)
                        StepMinIndex = CByte(iStep)
                    End If
                    If CompareValues(SortArray(iStep), StepMaxValue, ">", CompareOptions.LongThenString) Then
                        StepMaxValue = SortArray(iStep)
                        StepMaxIndex = CByte(iStep)
                    End If
                Next
                Temp = SortArray(iStepLow)
                SortArray(iStepLow) = StepMinValue
                SortArray(StepMinIndex) = Temp
                Temp = SortArray(iStepHigh)
                If StepMaxIndex <> StepMinIndex Then
                    ' Avoid possible overwrite
                    SortArray(iStepHigh) = StepMaxValue
                    SortArray(StepMaxIndex) = Temp
                    iStepLow = CByte(iStepLow + 1)
                    iStepHigh = CByte(iStepHigh - 1)
                End If
            Loop
            Return r
        Else
            ILow = First
            IHigh = Last
            ' The pivot is the value at the middle index, copied once so later swaps do not move
            ' it. The / operator yields a Double and CInt rounds halves to even. First 0 and Last
            ' 5 give 2.5, so index 2. First 0 and Last 7 give 3.5, so index 4.
            MidValue = SortArray(CInt((First + Last) / 2))
            Do
                If SortAscending Then
                    ' These scans need no bound check while CompareValues orders consistently,
                    ' because the pivot value lies inside First..Last and stops each scan there at
                    ' the latest.
                    While CompareValues(SortArray(ILow), MidValue, "<", CompareMethod)
                        ILow = ILow + 1
                    End While
                    While CompareValues(SortArray(IHigh), MidValue, ">", CompareMethod)
                        IHigh = IHigh - 1
                    End While
                Else
                    ' Descending order only swaps the two comparison signs. The partition steps
                    ' are otherwise the same as for ascending.
                    While CompareValues(SortArray(ILow), MidValue, ">", CompareMethod)
                        ILow = ILow + 1
                    End While
                    While CompareValues(SortArray(IHigh), MidValue, "<", CompareMethod)
                        IHigh = IHigh - 1
                    End While
                End If
                ' Equal indexes are swapped too, which changes nothing. Both pointers then step
                ' past each other so the Do loop ends.
                If ILow <= IHigh Then
                    Temp = SortArray(ILow)
                    SortArray(ILow) = SortArray(IHigh)
                    SortArray(IHigh) = Temp
                    ILow = ILow + 1
                    IHigh = IHigh - 1
                End If
            Loop Until ILow > IHigh

            ' After partitioning, First..IHigh holds the pivot's left side and ILow..Last the
            ' rest. Any index strictly between IHigh and ILow holds a value equal to the pivot and
            ' stays where it is. A one-element side is not recursed into.
            If First < IHigh Then
                SubResult = QuickSortR(SortArray, First, IHigh, SortAscending, CompareMethod, CallingFunction)
            End If
            If SubResult <> 0 Then Return SubResult

            If ILow < Last Then
                QuickSort(SortArray, ILow, Last, SortAscending, CompareMethod, CallingFunction)
            End If
            If SubResult <> 0 Then Return SubResult

            Return r
        End If

QuickSortR_err:
        ' Indexes past the upper bound return v (1) with no message. Any other error is shown
        ' to the user and also returns v (1), so a caller never takes a failed sort as a
        ' finished one.
        If First > SortArray.GetUpperBound(0) Or Last > SortArray.GetUpperBound(0) Or ILow > SortArray.GetUpperBound(0) Or IHigh > SortArray.GetUpperBound(0) Then Return v
        MsgBox("Error in QuickSortR" & vbNewLine & Err.Description & vbNewLine & "at line number " & CStr(Err.Erl) & vbNewLine & "Please contact Sample Engineering Co. at support@sample-engineering.example" & IIf(CallingFunction <> "Unknown", vbNewLine & "Called from " & CallingFunction, ""))
        Return v

    End Function
    '--------------------------------------------------------------------------------
    ' QuickSort
    '--------------------------------------------------------------------------------

    Public Sub QuickSort(ByRef SortArray() As String, First As Integer, Last As Integer, SortAscending As Boolean, CompareMethod As CompareOptions, ByRef SecondArray() As String, Optional ByRef ThirdArray() As String = Nothing, Optional ByRef FourthArray() As String = Nothing, Optional ByRef FifthArray() As String = Nothing, Optional ByRef SortIndexFor2D As Short = -1, Optional ByRef KeepIndexesTogether As Boolean = False, Optional ByVal CallingFunction As String = "Unknown")
        '+ Purpose: This function sorts an array from low to high using a
        '+   simple quick sort
        '+ Notes: SortArray will be sorted the way you need it to be sorted
        '+   by the time this function exits. SortAscending is True
        '+   when the string array is to be sorted in ascending order,
        '+   SortAscending is False when the string array is to be sorted
        '+   in descending order

        ' — DECLARATIONS ———————————————————
        Dim ILow As Integer
        Dim IHigh As Integer, MidValue As String
        Dim Temp As String
        Dim HasSecondArray As Boolean
        Dim HasThirdArray As Boolean
        Dim HasFourthArray As Boolean
        Dim HasFifthArray As Boolean

        ' — ERROR HANDLER ——————————————————
        On Error GoTo QuickSort_err

        ' — BEGIN VALIDATION ———————————————

        If First = Last Then Exit Sub
        ' An empty array exits quietly. A Nothing array raises an error on .Length, which the
        ' handler reports in a message box.
        If SortArray.Length < 1 Then Exit Sub

        ' — BEGIN FUNCTION —————————————————

        If IsNothing(SecondArray) = False Then HasSecondArray = True
        ' Companion arrays left as Nothing are skipped during swaps.
        If IsNothing(ThirdArray) = False Then HasThirdArray = True
        If IsNothing(FourthArray) = False Then HasFourthArray = True
        If IsNothing(FifthArray) = False Then HasFifthArray = True
        ILow = First
        IHigh = Last
        ' When SortIndexFor2D is not -1, no pivot is taken and the loop below neither compares nor
        ' swaps. The indexes only close in on each other before the recursive calls.
        If SortIndexFor2D = -1 Then
            ' This uses the same middle pivot as QuickSortR. First 2 and Last 9 give 5.5, which
            ' rounds to even, so index 6.
            MidValue = SortArray(CInt((First + Last) / 2))
        End If

        Do
            If SortIndexFor2D = -1 Then
                If SortAscending Then
                    While CompareValues(SortArray(ILow), MidValue, "<", CompareMethod)
                        ILow = ILow + 1
                    End While
                    While CompareValues(SortArray(IHigh), MidValue, ">", CompareMethod)
                        IHigh = IHigh - 1
                    End While
                Else
                    While CompareValues(SortArray(ILow), MidValue, ">", CompareMethod)
                        ILow = ILow + 1
                    End While
                    While CompareValues(SortArray(IHigh), MidValue, "<", CompareMethod)
                        IHigh = IHigh - 1
                    End While
                End If
            End If

            If ILow <= IHigh Then
                If SortIndexFor2D = -1 Then
                    'Swap the items in the sort column
                    Temp = SortArray(ILow)
                    SortArray(ILow) = SortArray(IHigh)
                    SortArray(IHigh) = Temp
                    'Now swap the corresponding values in the secondary arrays
                    If HasSecondArray Then
                        ' Each swap in the sort column is repeated at the same two indexes in
                        ' every companion array. Row i of each array therefore still belongs
                        ' together after sorting. Any companion passed must hold every index from
                        ' First to Last.
                        Temp = SecondArray(ILow)
                        SecondArray(ILow) = SecondArray(IHigh)
                        SecondArray(IHigh) = CStr(Temp)
                    End If
                    If HasThirdArray Then
                        Temp = CStr(ThirdArray(ILow))
                        ThirdArray(ILow) = ThirdArray(IHigh)
                        ThirdArray(IHigh) = Temp
                    End If
                    If HasFourthArray Then
                        Temp = FourthArray(ILow)
                        FourthArray(ILow) = FourthArray(IHigh)
                        FourthArray(IHigh) = Temp
                    End If
                    If HasFifthArray Then
                        Temp = FifthArray(ILow)
                        FifthArray(ILow) = FifthArray(IHigh)
                        FifthArray(IHigh) = Temp
                    End If
                End If
                ILow = ILow + 1
                IHigh = IHigh - 1
            End If
        Loop Until ILow > IHigh

        If First < IHigh Then
            ' The recursive calls pass every companion array and option unchanged, so rows stay
            ' aligned at every level.
            QuickSort(SortArray, First, IHigh, SortAscending, CompareMethod, SecondArray, ThirdArray, FourthArray, FifthArray, SortIndexFor2D, KeepIndexesTogether, CallingFunction)
        End If

        If ILow < Last Then
            QuickSort(SortArray, ILow, Last, SortAscending, CompareMethod, SecondArray, ThirdArray, FourthArray, FifthArray, SortIndexFor2D, KeepIndexesTogether, CallingFunction)
        End If

QuickSort_exi:
        Exit Sub
QuickSort_err:
        ' After the message the Sub returns normally with no result code. The caller gets no
        ' signal, and the arrays stay as far as sorting got.
        MsgBox("Error in QuickSort" & vbNewLine & Err.Description & vbNewLine & "at line number " & CStr(Err.Erl) & vbNewLine & "Please contact Sample Engineering Co. at support@sample-engineering.example" & IIf(CallingFunction <> "Unknown", vbNewLine & "Called from " & CallingFunction, ""))

    End Sub
    '--------------------------------------------------------------------------------
    ' QuickSort
    'Overload recognizes which array to sort by data types passed
    'Dates must be sorted separately using the Double version of QuickSort 
    '--------------------------------------------------------------------------------
    Public Sub QuickSort(ByRef SortArray() As String, First As Integer, Last As Integer, SortAscending As Boolean, CompareMethod As CompareOptions, ByRef SecondArray() As Single, Optional ByRef ThirdArray As Object = Nothing, Optional ByRef FourthArray As Object = Nothing, Optional ByRef FifthArray As Object = Nothing, Optional ByRef SortIndexFor2D As Short = -1, Optional ByRef KeepIndexesTogether As Boolean = False, Optional ByVal CallingFunction As String = "Unknown")
        '+ Purpose: This function sorts an array from low to high using a
        '+   simple quick sort
        '+ Notes: SortArray will be sorted the way you need it to be sorted
        '+   by the time this function exits. SortAscending is True
        '+   when the string array is to be sorted in ascending order,
        '+   SortAscending is False when the string array is to be sorted
        '+   in descending order

        ' — DECLARATIONS ———————————————————
        Dim ILow As Integer
        Dim IHigh As Integer, MidValue As String
        Dim Temp As String
        Dim HasSecondArray As Boolean
        Dim HasThirdArray As Boolean
        Dim HasFourthArray As Boolean
        Dim HasFifthArray As Boolean

        ' — ERROR HANDLER ——————————————————
        On Error GoTo QuickSort_err

        ' — BEGIN VALIDATION ———————————————

        If First = Last Then Exit Sub
        If SortArray.Length < 1 Then Exit Sub

        ' — BEGIN FUNCTION —————————————————

        If IsNothing(SecondArray) = False Then HasSecondArray = True
        ' ThirdArray to FifthArray are typed Object, so any array can be passed. Indexing them is
        ' late bound, and each saved element is written back from its CStr text.
        If IsNothing(ThirdArray) = False Then HasThirdArray = True
        If IsNothing(FourthArray) = False Then HasFourthArray = True
        If IsNothing(FifthArray) = False Then HasFifthArray = True
        ILow = First
        IHigh = Last
        If SortIndexFor2D = -1 Then
            MidValue = SortArray(CInt((First + Last) / 2))
        End If

        Do
            If SortIndexFor2D = -1 Then
                If SortAscending Then
                    While CompareValues(SortArray(ILow), MidValue, "<", CompareMethod)
                        ILow = ILow + 1
                    End While
                    While CompareValues(SortArray(IHigh), MidValue, ">", CompareMethod)
                        IHigh = IHigh - 1
                    End While
                Else
                    While CompareValues(SortArray(ILow), MidValue, ">", CompareMethod)
                        ILow = ILow + 1
                    End While
                    While CompareValues(SortArray(IHigh), MidValue, "<", CompareMethod)
                        IHigh = IHigh - 1
                    End While
                End If
            End If

            If ILow <= IHigh Then
                If SortIndexFor2D = -1 Then
                    'Swap the items in the sort column
                    Temp = SortArray(ILow)
                    SortArray(ILow) = SortArray(IHigh)
                    SortArray(IHigh) = Temp
                    'Now swap the corresponding values in the secondary arrays
                    If HasSecondArray Then
                        ' Temp is a String, so the Single passes through its text form and is
                        ' converted back with CType before it is written.
                        Temp = CStr(SecondArray(ILow))
                        SecondArray(ILow) = SecondArray(IHigh)
                        SecondArray(IHigh) = CType(Temp, Single)
                    End If
                    If HasThirdArray Then
                        ''Save the current element in the third array
                        Temp = CStr(ThirdArray(ILow))
                        ''Move the element on the bottom half to "up" position
                        ThirdArray(ILow) = ThirdArray(IHigh)
                        ''Move the "up" elelment to the bottom half position 
                        ThirdArray(IHigh) = Temp
                    End If
                    If HasFourthArray Then
                        Temp = CStr(FourthArray(ILow))
                        FourthArray(ILow) = FourthArray(IHigh)
                        FourthArray(IHigh) = Temp
                    End If
                    If HasFifthArray Then
                        Temp = CStr(FifthArray(ILow))
                        FifthArray(ILow) = FifthArray(IHigh)
                        FifthArray(IHigh) = Temp
                    End If
                End If
                ILow = ILow + 1
                IHigh = IHigh - 1
            End If
        Loop Until ILow > IHigh

        If First < IHigh Then
            ' SecondArray is Single(), so these recursive calls resolve to this same overload.
            QuickSort(SortArray, First, IHigh, SortAscending, CompareMethod, SecondArray, ThirdArray, FourthArray, FifthArray, SortIndexFor2D, KeepIndexesTogether, CallingFunction)
        End If

        If ILow < Last Then
            QuickSort(SortArray, ILow, Last, SortAscending, CompareMethod, SecondArray, ThirdArray, FourthArray, FifthArray, SortIndexFor2D, KeepIndexesTogether, CallingFunction)
        End If

QuickSort_exi:
        Exit Sub
QuickSort_err:
        MsgBox("Error in QuickSort" & vbNewLine & Err.Description & vbNewLine & "at line number " & CStr(Err.Erl) & vbNewLine & "Please contact Sample Engineering Co. at support@sample-engineering.example" & IIf(CallingFunction <> "Unknown", vbNewLine & "Called from " & CallingFunction, ""))

    End Sub
    '--------------------------------------------------------------------------------
    ' QuickSort
    'Overload recognizes which array to sort by data types passed
    '--------------------------------------------------------------------------------
    Public Sub QuickSort(ByRef SortArray() As String, First As Integer, Last As Integer, SortAscending As Boolean, CompareMethod As CompareOptions, ByRef SecondArray() As Double, Optional ByRef ThirdArray As Object = Nothing, Optional ByRef FourthArray As Object = Nothing, Optional ByRef FifthArray As Object = Nothing, Optional ByRef SortIndexFor2D As Short = -1, Optional ByRef KeepIndexesTogether As Boolean = False, Optional ByVal CallingFunction As String = "Unknown")
        '+ Purpose: This function sorts an array from low to high using a
        '+   simple quick sort
        '+ Notes: SortArray will be sorted the way you need it to be sorted
        '+   by the time this function exits. SortAscending is True
        '+   when the string array is to be sorted in ascending order,
        '+   SortAscending is False when the string array is to be sorted
        '+   in descending order

        ' — DECLARATIONS ———————————————————
        Dim ILow As Integer
        Dim IHigh As Integer, MidValue As String
        Dim Temp As String
        Dim HasSecondArray As Boolean
        Dim HasThirdArray As Boolean
        Dim HasFourthArray As Boolean
        Dim HasFifthArray As Boolean

        ' — ERROR HANDLER ——————————————————
        On Error GoTo QuickSort_err

        ' — BEGIN VALIDATION ———————————————

        If First = Last Then Exit Sub
        If SortArray.Length < 1 Then Exit Sub

        ' — BEGIN FUNCTION —————————————————

        If IsNothing(SecondArray) = False Then HasSecondArray = True
        ' As in the Single overload, ThirdArray to FifthArray are Object and are swapped through
        ' their text form.
        If IsNothing(ThirdArray) = False Then HasThirdArray = True
        If IsNothing(FourthArray) = False Then HasFourthArray = True
        If IsNothing(FifthArray) = False Then HasFifthArray = True
        ILow = First
        IHigh = Last
        If SortIndexFor2D = -1 Then
            MidValue = SortArray(CInt((First + Last) / 2))
        End If

        Do
            If SortIndexFor2D = -1 Then
                If SortAscending Then
                    While CompareValues(SortArray(ILow), MidValue, "<", CompareMethod)
                        ILow = ILow + 1
                    End While
                    While CompareValues(SortArray(IHigh), MidValue, ">", CompareMethod)
                        IHigh = IHigh - 1
                    End While
                Else
                    While CompareValues(SortArray(ILow), MidValue, ">", CompareMethod)
                        ILow = ILow + 1
                    End While
                    While CompareValues(SortArray(IHigh), MidValue, "<", CompareMethod)
                        IHigh = IHigh - 1
                    End While
                End If
            End If

            If ILow <= IHigh Then
                If SortIndexFor2D = -1 Then
                    'Swap the items in the sort column
                    Temp = SortArray(ILow)
                    SortArray(ILow) = SortArray(IHigh)
                    SortArray(IHigh) = Temp
                    'Now swap the corresponding values in the secondary arrays
                    If HasSecondArray Then
                        ' The Double passes through its text form in Temp and is converted back
                        ' with CType before it is written.
                        Temp = CStr(SecondArray(ILow))
                        SecondArray(ILow) = SecondArray(IHigh)
                        SecondArray(IHigh) = CType(Temp, Double)
                    End If
                    If HasThirdArray Then
                        ''Save the current element in the third array
                        Temp = CStr(ThirdArray(ILow))
                        ''Move the element on the bottom half to "up" position
                        ThirdArray(ILow) = ThirdArray(IHigh)
                        ''Move the "up" elelment to the bottom half position 
                        ThirdArray(IHigh) = Temp
                    End If
                    If HasFourthArray Then
                        Temp = CStr(FourthArray(ILow))
                        FourthArray(ILow) = FourthArray(IHigh)
                        FourthArray(IHigh) = Temp
                    End If
                    If HasFifthArray Then
                        Temp = CStr(FifthArray(ILow))
                        FifthArray(ILow) = FifthArray(IHigh)
                        FifthArray(IHigh) = Temp
                    End If
                End If
                ILow = ILow + 1
                IHigh = IHigh - 1
            End If
        Loop Until ILow > IHigh

        If First < IHigh Then
            ' SecondArray is Double(), so these recursive calls resolve to this same overload.
            QuickSort(SortArray, First, IHigh, SortAscending, CompareMethod, SecondArray, ThirdArray, FourthArray, FifthArray, SortIndexFor2D, KeepIndexesTogether, CallingFunction)
        End If

        If ILow < Last Then
            QuickSort(SortArray, ILow, Last, SortAscending, CompareMethod, SecondArray, ThirdArray, FourthArray, FifthArray, SortIndexFor2D, KeepIndexesTogether, CallingFunction)
        End If

QuickSort_exi:
        Exit Sub
QuickSort_err:
        MsgBox("Error in QuickSort" & vbNewLine & Err.Description & vbNewLine & "at line number " & CStr(Err.Erl) & vbNewLine & "Please contact Sample Engineering Co. at support@sample-engineering.example" & IIf(CallingFunction <> "Unknown", vbNewLine & "Called from " & CallingFunction, ""))

    End Sub
#End Region

End Module
