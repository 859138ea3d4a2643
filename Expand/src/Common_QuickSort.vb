Partial Module Common

Public Sub QuickSort(ByRef SortArray As Object, ByVal First As Integer, ByVal _
      Last As Integer, Optional ByRef SortAscending As Object = True, Optional _
       ByRef CompareMethod As CompareOptions = CompareOptions.LongThenString, _
       Optional ByRef SecondArray As Object = Nothing, Optional ByRef ThirdArray As Object = Nothing, _
       Optional ByRef FourthArray As Object = Nothing, Optional ByRef FifthArray As Object = Nothing, _
       Optional ByRef SortIndexFor2D As Short = -1, Optional ByRef KeepIndexesTogether As Boolean = False)

'   Purpose:
'      Sorts the 1st parameter in ascending order.  The first parameter may
'      be one or two dimensional.  The sort uses the quicksort method

'   Input format:

'      SortArray  One dimensional array of strings or one or two dimensional
'                  r array of mixed types
'      First      First element of SortArray (ie 0)
'      Last       Last element of SortArray (ie, UBound(SortArray))
'      SortAscending  True=Sort ascending; False=Sort descending
'      CompareMethod  Determines how strings are compared.

'         CompareOptions.LongThenString     Character strings are compared logically; starting on the
'                                          left end for each character.  If two fields contain numeric
'                                          values while another contains a character string, then a string
'                                          comparison is made
'         CompareOptions.StringLength       Character stings are compared by length; shortest string first
'         CompareOptions.CommaSeperatedHeirarchy.   Character strings are compared logically, but
'                                          the string is divided into fields seperated by commas.
'                                          For example, OFHR_CBM02321 would be > OFHR_CBM020321

'      SecondArray      When both SortArray and SecondArray are one dimensional the entries in
'                     ThirdArray are sorted by interchanging all elements in SortArray and SecondArray
'                     in order to keep the data together
'      ThirdArray     When both SortArray and SecondArray and ThirdArray are one dimensional, the
'                     entries in FourthArray are sorted by interchanging all elements in SortArray and
'                     SecondArray and ThirdArray in order to keep the data together
'      FourthArray    When both SortArray and SecondArray and ThirdArray and FourthArray are single
'                     dimensional arrays, the entries in FifthArray are sorted by interchanging all
'                     elements in SortArray and SecondArray and ThirdArray and FourthArray in order to
'                     keep the data together
'      FifthArray     Same as FourthArray.

'      When both the first and second SortArrays are two dimensional the SortIndexFor2D parameter is used
'      to select which index of the two dimensional array is to be sorted on.  Entries are interchanged in
'      order to keep the data together.  It is assumed that the Second Array has two indices with the Sort
'      index being the index which varies the fastest.

'      SortIndexFor2D     Index of the sort array. If sort array index is 1  array to be sorted on
'                        is SortArray(i,1), then SortIndexFor2D=1.

'      KeepIndexesTogether.   When True all entries of the second index are interchanged together
'   Note:
'      This function was reviewed for efficiency on 8/20/03.

Dim ii As Integer
Dim iii As Integer
Dim temp
Dim MidPt
Dim kkk As Integer
Dim boo2 As Boolean, boo3 As Boolean, boo4 As Boolean, boo As Boolean
Dim iiMax As Integer

On Error GoTo Err_Handler

       If Not IsNothing(SecondArray) Then
          boo2 = True
       End If
       If Not IsNothing(ThirdArray) Then
          boo3 = True
       End If
       If Not IsNothing(FourthArray) Then
          boo4 = True
       End If
       If Not IsNothing(FifthArray) Then
          boo = True
       End If

       iii = First
       ii = Last
       If SortIndexFor2D = -1 Then
          MidPt = SortArray((First + Last) / 2)
          Do
             If SortAscending Then
                Do While CompareValues(SortArray(iii), MidPt, "<", CompareMethod)
                   iii = iii + 1
                Loop
                Do While CompareValues(SortArray(ii), MidPt, ">", CompareMethod)
                   ii = ii - 1
                Loop
             Else  '  Code below sorts sarraysort in descending order
                Do While CompareValues(SortArray(iii), MidPt, ">", CompareMethod)
                   iii = iii + 1
                Loop
                Do While CompareValues(SortArray(ii), MidPt, "<", CompareMethod)
                   ii = ii - 1
                Loop
             End If
             If iii <= ii Then
                temp = SortArray(iii)
                SortArray(iii) = SortArray(ii)
                SortArray(ii) = temp
                If boo2 Then
                   temp = SecondArray(iii)
                   SecondArray(iii) = SecondArray(ii)
                   SecondArray(ii) = temp
                End If
                If boo3 Then
                   temp = ThirdArray(iii)
                   ThirdArray(iii) = ThirdArray(ii)
                   ThirdArray(ii) = temp
                End If
                If boo4 Then
                   temp = FourthArray(iii)
                   FourthArray(iii) = FourthArray(ii)
                   FourthArray(ii) = temp
                End If
                If boo Then
                   temp = FifthArray(iii)
                   FifthArray(iii) = FifthArray(ii)
                   FifthArray(ii) = temp
                End If
                iii = iii + 1
                ii = ii - 1
             End If
          Loop Until iii > ii
          If First < ii Then QuickSort(SortArray, First, ii, SortAscending, CompareMethod, SecondArray, ThirdArray, _
                                       FourthArray, FifthArray, SortIndexFor2D, KeepIndexesTogether)
          If iii < Last Then QuickSort(SortArray, iii, Last, SortAscending, CompareMethod, SecondArray, ThirdArray, _
                                       FourthArray, FifthArray, SortIndexFor2D, KeepIndexesTogether)

       Else      'SortIndexFor2D<>-1
          MidPt = SortArray((First + Last) / 2, SortIndexFor2D)
          Do
             If SortAscending Then
                Do While CompareValues(SortArray(iii, SortIndexFor2D), MidPt, "<", CompareMethod)
                   iii = iii + 1
                Loop
                Do While CompareValues(SortArray(ii, SortIndexFor2D), MidPt, ">", CompareMethod)
                   ii = ii - 1
                Loop
             Else  '  Code below sorts sarraysort in descending order
                Do While CompareValues(SortArray(iii, SortIndexFor2D), MidPt, ">", CompareMethod)
                   iii = iii + 1
                Loop
                Do While CompareValues(SortArray(ii, SortIndexFor2D), MidPt, "<", CompareMethod)
                   ii = ii - 1
                Loop
             End If
             If iii <= ii Then
                If KeepIndexesTogether Then
                   iiMax = UBound(SortArray, 2)
                   For kkk = 0 To iiMax
                      temp = SortArray(iii, kkk)
                      SortArray(iii, kkk) = SortArray(ii, kkk)
                      SortArray(ii, kkk) = temp
                   Next
                Else
                   temp = SortArray(iii, SortIndexFor2D)
                   SortArray(iii, SortIndexFor2D) = SortArray(ii, SortIndexFor2D)
                   SortArray(ii, SortIndexFor2D) = temp
                End If
                If boo2 Then
                   If KeepIndexesTogether Then
                      iiMax = UBound(SecondArray, 2)
                      For kkk = 0 To iiMax
                         temp = SecondArray(iii, kkk)
                         SecondArray(iii, kkk) = SecondArray(ii, kkk)
                         SecondArray(ii, kkk) = temp
                      Next
                   Else
                      If Not (SortIndexFor2D > UBound(SecondArray)) Then
                         temp = SecondArray(iii, SortIndexFor2D)
                         SecondArray(iii, SortIndexFor2D) = SecondArray(ii, SortIndexFor2D)
                         SecondArray(ii, SortIndexFor2D) = temp
                      End If
                   End If
                End If
                If boo3 Then
                   If KeepIndexesTogether Then
                      iiMax = UBound(ThirdArray, 2)
                      For kkk = 0 To iiMax
                         temp = ThirdArray(iii, kkk)
                         ThirdArray(iii, kkk) = ThirdArray(ii, kkk)
                         ThirdArray(ii, kkk) = temp
                      Next
                   Else
                      If Not (SortIndexFor2D > UBound(ThirdArray)) Then
                         temp = ThirdArray(iii, SortIndexFor2D)
                         ThirdArray(iii, SortIndexFor2D) = ThirdArray(ii, SortIndexFor2D)
                         ThirdArray(ii, SortIndexFor2D) = temp
                      End If
                   End If
                End If
                If boo4 Then
                   If KeepIndexesTogether Then
                      iiMax = UBound(FourthArray, 2)
                      For kkk = 0 To iiMax
                         temp = FourthArray(iii, kkk)
                         FourthArray(iii, kkk) = FourthArray(ii, kkk)
                         FourthArray(ii, kkk) = temp
                      Next
                   Else
                      If Not (SortIndexFor2D > UBound(FourthArray)) Then
                         temp = FourthArray(iii, SortIndexFor2D)
                         FourthArray(iii, SortIndexFor2D) = FourthArray(ii, SortIndexFor2D)
                         FourthArray(ii, SortIndexFor2D) = temp
                      End If
                   End If
                End If

                If boo Then
                   If KeepIndexesTogether Then
                      iiMax = UBound(FifthArray, 2)
                      For kkk = 0 To iiMax
                         temp = FifthArray(iii, kkk)
                         FifthArray(iii, kkk) = FifthArray(ii, kkk)
                         FifthArray(ii, kkk) = temp
                      Next
                   Else
                      If Not (SortIndexFor2D > UBound(FifthArray)) Then
                         temp = FifthArray(iii, SortIndexFor2D)
                         FifthArray(iii, SortIndexFor2D) = FifthArray(ii, SortIndexFor2D)
                         FifthArray(ii, SortIndexFor2D) = temp
                      End If
                   End If
                End If

                iii = iii + 1
                ii = ii - 1
             End If
          Loop Until iii > ii
          If First < ii Then QuickSort(SortArray, First, ii, SortAscending, CompareMethod, SecondArray, ThirdArray, _
                                       FourthArray, FifthArray, SortIndexFor2D, KeepIndexesTogether)
          If iii < Last Then QuickSort(SortArray, iii, Last, SortAscending, CompareMethod, SecondArray, ThirdArray, _
                                       FourthArray, FifthArray, SortIndexFor2D, KeepIndexesTogether)

       End If

Exit Sub

Err_Handler:

   MsgBox("Error in QuickSort" & ControlChars.NewLine & _
       Err.Description & ControlChars.NewLine & _
       "at line number " & Err.Erl & _
       ControlChars.NewLine & "Please contact Northwind Software at support@northwind.example")
   Exit Sub

   Stop
   Resume

End Sub

End Module
