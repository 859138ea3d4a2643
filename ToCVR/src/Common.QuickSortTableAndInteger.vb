Imports VB = Microsoft.VisualBasic

Partial Module Common
    ''' <summary>
    ''' Sorts rows First..Last of SortArray, taking the keys from column SortIndexFor2D, with rows
    ''' in the first dimension and columns in the second. Companion arrays are indexed the same way,
    ''' so each needs at least Last+1 rows. Every parameter is passed unchanged to the recursive
    ''' calls, which work on the same arrays by reference.
    ''' </summary>
    Public Sub QuickSort(ByRef SortArray(,) As String, ByVal First As Integer, ByVal Last As Integer, Optional ByRef SortAscending As Boolean = True, Optional ByRef CompareMethod As CompareOptions = CompareOptions.LongThenString, Optional ByRef SecondArray As Object = Nothing, Optional ByRef ThirdArray As Object = Nothing, Optional ByRef FourthArray As Object = Nothing, Optional ByRef FifthArray As Object = Nothing, Optional ByRef SortIndexFor2D As Short = -1, Optional ByRef KeepIndexesTogether As Boolean = False, Optional ByVal CallingFunction As String = "Unknown")
        'First and Last should refer to the first and last indexes of the array to be sorted. Typically, For Sorting whole 1D Or 2D array, First is 0 and Last is the number of rows or columns of the array (depending which you want sorted) minus 1.
        Dim TempValue As String
        Dim X As Integer, I As Integer, J As Integer, CompareValue As String
        ' These flags are set once from the optional arguments, so each swap touches only the
        ' companions that were supplied.
        Dim SortASecondArray As Boolean
        Dim SortAThirdArray As Boolean
        Dim SortAFourthArray As Boolean
        Dim SortAFifthArray As Boolean

        On Error GoTo ErrorHandler

        ' A range of one element is already sorted, and together with the guards on the recursive
        ' calls this ends the recursion.
        If First = Last Then Exit Sub
        ' An empty table has nothing to index, and leaving here avoids an out-of-range error on
        ' the pivot read.
        If SortArray.Length < 1 Then Exit Sub

        If IsNothing(SecondArray) = False Then SortASecondArray = True
        If IsNothing(ThirdArray) = False Then SortAThirdArray = True
        If IsNothing(FourthArray) = False Then SortAFourthArray = True
        If IsNothing(FifthArray) = False Then SortAFifthArray = True

        I = First
        J = Last

        If SortIndexFor2D = -1 Then
        Else
            ' The pivot is the key of the middle row, copied into CompareValue so later swaps
            ' cannot change it. CInt rounds halves to the even number: First 0 and Last 5 give 2.5
            ' and row 2, and First 0 and Last 3 give 1.5 and also row 2.
            CompareValue = SortArray(CInt((First + Last) / 2), SortIndexFor2D)
        End If
        Do
            If SortIndexFor2D = -1 Then
            Else
                If SortAscending = True Then
                    Do While CompareValues(SortArray(I, SortIndexFor2D), CompareValue, "<", CompareMethod)
                        I = I + 1
                    Loop
                    Do While CompareValues(SortArray(J, SortIndexFor2D), CompareValue, ">", CompareMethod)
                        J = J - 1
                    Loop
                Else
                    Do While CompareValues(SortArray(I, SortIndexFor2D), CompareValue, ">", CompareMethod)
                        I = I + 1
                    Loop
                    Do While CompareValues(SortArray(J, SortIndexFor2D), CompareValue, "<", CompareMethod)
                        J = J - 1
                    Loop
                End If
            End If
            If I <= J Then
                If SortIndexFor2D = -1 Then
                    If SortASecondArray = True Then
                        TempValue = SecondArray(I)
                        SecondArray(I) = SecondArray(J)
                        SecondArray(J) = TempValue

                    End If
                    If SortAThirdArray = True Then
                        TempValue = ThirdArray(I)
                        ThirdArray(I) = ThirdArray(J)
                        ThirdArray(J) = TempValue

                    End If
                    If SortAFourthArray = True Then
                        TempValue = FourthArray(I)
                        FourthArray(I) = FourthArray(J)
                        FourthArray(J) = TempValue

                    End If
                    If SortAFifthArray = True Then
                        TempValue = FifthArray(I)
                        FifthArray(I) = FifthArray(J)
                        FifthArray(J) = TempValue

                    End If
                Else
                    If KeepIndexesTogether Then
                        For X = 0 To UBound(SortArray, 2) Step 1
                            TempValue = SortArray(I, X)
                            SortArray(I, X) = SortArray(J, X)
                            SortArray(J, X) = TempValue
                        Next
                    Else
                        TempValue = SortArray(I, SortIndexFor2D)
                        SortArray(I, SortIndexFor2D) = SortArray(J, SortIndexFor2D)
                        SortArray(J, SortIndexFor2D) = TempValue
                    End If
                    If SortASecondArray = True Then
                        If KeepIndexesTogether Then
                            For X = 0 To UBound(SecondArray, 2) Step 1
                                TempValue = SecondArray(I, X)
                                SecondArray(I, X) = SecondArray(J, X)
                                SecondArray(J, X) = TempValue
                            Next
                        Else
                            ' Without KeepIndexesTogether, a companion swaps only its
                            ' SortIndexFor2D column, and only if it has that column; narrower
                            ' companions are left as they are.
                            If SortIndexFor2D <= UBound(SecondArray, 2) Then
                                TempValue = SecondArray(I, SortIndexFor2D)
                                SecondArray(I, SortIndexFor2D) = SecondArray(J, SortIndexFor2D)
                                SecondArray(J, SortIndexFor2D) = TempValue
                            End If
                        End If
                    End If
                    If SortAThirdArray = True Then
                        If KeepIndexesTogether Then
                            For X = 0 To UBound(ThirdArray, 2) Step 1
                                TempValue = ThirdArray(I, X)
                                ThirdArray(I, X) = ThirdArray(J, X)
                                ThirdArray(J, X) = TempValue
                            Next
                        Else
                            If SortIndexFor2D <= UBound(ThirdArray, 2) Then
                                TempValue = ThirdArray(I, SortIndexFor2D)
                                ThirdArray(I, SortIndexFor2D) = ThirdArray(J, SortIndexFor2D)
                                ThirdArray(J, SortIndexFor2D) = TempValue
                            End If
                        End If
                    End If
                    If SortAFourthArray = True Then
                        If KeepIndexesTogether Then
                            For X = 0 To UBound(FourthArray, 2) Step 1
                                TempValue = FourthArray(I, X)
                                FourthArray(I, X) = FourthArray(J, X)
                                FourthArray(J, X) = TempValue
                            Next
                        Else
                            If SortIndexFor2D <= UBound(FourthArray, 2) Then
                                TempValue = FourthArray(I, SortIndexFor2D)
                                FourthArray(I, SortIndexFor2D) = FourthArray(J, SortIndexFor2D)
                                FourthArray(J, SortIndexFor2D) = TempValue
                            End If
                        End If
                    End If
                    If SortAFifthArray = True Then
                        If KeepIndexesTogether Then
                            For X = 0 To UBound(FifthArray, 2) Step 1
                                TempValue = FifthArray(I, X)
                                FifthArray(I, X) = FifthArray(J, X)
                                FifthArray(J, X) = TempValue
                            Next
                        Else
                            If SortIndexFor2D <= UBound(FifthArray, 2) Then
                                TempValue = FifthArray(I, SortIndexFor2D)
                                FifthArray(I, SortIndexFor2D) = FifthArray(J, SortIndexFor2D)
                                FifthArray(J, SortIndexFor2D) = TempValue
                            End If
                        End If
                    End If
                End If
                ' Stepping past the exchanged pair guarantees progress even when both held the
                ' pivot value, so the outer loop ends once the indexes cross.
                I = I + 1
                J = J - 1
            End If
        Loop Until I > J

        If First < J Then QuickSort(SortArray, First, J, SortAscending, CompareMethod, SecondArray, ThirdArray, FourthArray, FifthArray, SortIndexFor2D, KeepIndexesTogether, CallingFunction)
        If I < Last Then QuickSort(SortArray, I, Last, SortAscending, CompareMethod, SecondArray, ThirdArray, FourthArray, FifthArray, SortIndexFor2D, KeepIndexesTogether, CallingFunction)

        Exit Sub

ErrorHandler:
        ' The error is reported and the sub returns without raising it, so the caller continues
        ' with a partly sorted array. In a nested call only that level stops, and the level above
        ' still runs its remaining recursion. The caller's name is added unless it is the default
        ' Unknown.
        MsgBox("Error in QuickSort" & vbCrLf & Err.Description & vbCrLf & "at line number " & Err.Erl & vbCrLf & "Please contact Northwind Analysis Group at support@northwind.example" & IIf(CallingFunction <> "Unknown", vbCrLf & "Called from " & CallingFunction, ""))

    End Sub

    ''' <summary>
    ''' Sorts the Integer array SortArray between First and Last and moves the String array
    ''' SecondArray and the companions ThirdArray to FifthArray in step with it. The scanning and
    ''' swapping run only while SortIndexFor2D keeps its default of -1, and KeepIndexesTogether is
    ''' only forwarded to the recursive calls.
    ''' </summary>
    Public Sub QuickSort(ByRef SortArray() As Integer, ByVal First As Integer, ByVal Last As Integer, Optional ByRef SortAscending As Boolean = True, Optional ByRef CompareMethod As CompareOptions = CompareOptions.LongThenString, Optional ByRef SecondArray() As String = Nothing, Optional ByRef ThirdArray As Object = Nothing, Optional ByRef FourthArray As Object = Nothing, Optional ByRef FifthArray As Object = Nothing, Optional ByRef SortIndexFor2D As Short = -1, Optional ByRef KeepIndexesTogether As Boolean = False, Optional ByVal CallingFunction As String = "Unknown")
        'First and Last should refer to the first and last indexes of the array to be sorted. Typically, For Sorting whole 1D Or 2D array, First is 0 and Last is the number of rows or columns of the array (depending which you want sorted) minus 1.
        Dim TempValue As Integer

        Dim TempValue2 As String
        Dim TempValue3 As Object
        Dim I As Integer, J As Integer, CompareValue As Integer
        Dim SortASecondArray As Boolean
        Dim SortAThirdArray As Boolean
        Dim SortAFourthArray As Boolean
        Dim SortAFifthArray As Boolean

        On Error GoTo ErrorHandler

        ' These are the same early exits as in the table overload: a one-element range or an empty
        ' array needs no work.
        If First = Last Then Exit Sub

        If SortArray.Length < 1 Then Exit Sub

        If IsNothing(SecondArray) = False Then SortASecondArray = True
        If IsNothing(ThirdArray) = False Then SortAThirdArray = True
        If IsNothing(FourthArray) = False Then SortAFourthArray = True
        If IsNothing(FifthArray) = False Then SortAFifthArray = True

        I = First
        J = Last

        If SortIndexFor2D = -1 Then
            ' The pivot value comes from the middle index. For example, First 4 and Last 9 give
            ' 6.5, which CInt rounds to the even 6.
            CompareValue = SortArray(CInt((First + Last) / 2))
        Else
        End If
        Do
            If SortIndexFor2D = -1 Then
                If SortAscending = True Then
                    ' These are the same scans as in the table overload, comparing Integers
                    ' through CompareValues with the chosen CompareMethod. With SortAscending
                    ' False the tests are swapped, so the array ends up largest first.
                    Do While CompareValues(SortArray(I), CompareValue, "<", CompareMethod)
                        I = I + 1
                    Loop
                    Do While CompareValues(SortArray(J), CompareValue, ">", CompareMethod)
                        J = J - 1
                    Loop
                Else
                    Do While CompareValues(SortArray(I), CompareValue, ">", CompareMethod)
                        I = I + 1
                    Loop
                    Do While CompareValues(SortArray(J), CompareValue, "<", CompareMethod)
                        J = J - 1
                    Loop
                End If
            Else
            End If
            If I <= J Then
                If SortIndexFor2D = -1 Then
                    TempValue = SortArray(I)
                    SortArray(I) = SortArray(J)
                    SortArray(J) = TempValue

                    ' SecondArray holds strings and swaps through its own String temporary. The
                    ' third to fifth companions pass through an Object temporary, so their
                    ' elements keep their values and types.
                    If SortASecondArray = True Then
                        TempValue2 = SecondArray(I)
                        SecondArray(I) = SecondArray(J)
                        SecondArray(J) = TempValue2

                    End If
                    If SortAThirdArray = True Then
                        TempValue3 = ThirdArray(I)
                        ThirdArray(I) = ThirdArray(J)
                        ThirdArray(J) = TempValue3

                    End If
                    If SortAFourthArray = True Then
                        TempValue3 = FourthArray(I)
                        FourthArray(I) = FourthArray(J)
                        FourthArray(J) = TempValue3

                    End If
                    If SortAFifthArray = True Then
                        TempValue3 = FifthArray(I)
                        FifthArray(I) = FifthArray(J)
                        FifthArray(J) = TempValue3

                    End If
                Else
                End If
                I = I + 1
                J = J - 1
            End If
        Loop Until I > J

        ' The recursive calls pass the whole parameter list on, companions included, by reference,
        ' so every level works on the same arrays. The recursion depth grows with how unevenly the
        ' pivots split the range.
        If First < J Then QuickSort(SortArray, First, J, SortAscending, CompareMethod, SecondArray, ThirdArray, FourthArray, FifthArray, SortIndexFor2D, KeepIndexesTogether, CallingFunction)
        If I < Last Then QuickSort(SortArray, I, Last, SortAscending, CompareMethod, SecondArray, ThirdArray, FourthArray, FifthArray, SortIndexFor2D, KeepIndexesTogether, CallingFunction)

        Exit Sub

ErrorHandler:
        ' Reporting works as in the table overload: the sub ends after the message and leaves the
        ' arrays as far as they had been sorted.
        MsgBox("Error in QuickSort" & vbCrLf & Err.Description & vbCrLf & "at line number " & Err.Erl & vbCrLf & "Please contact Northwind Analysis Group at support@northwind.example" & IIf(CallingFunction <> "Unknown", vbCrLf & "Called from " & CallingFunction, ""))

    End Sub
End Module
