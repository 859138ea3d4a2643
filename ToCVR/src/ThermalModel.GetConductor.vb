Partial Public Class ThermalModel
    ''' <summary>
    ''' InputStr is the line already read by the caller, TextStream supplies any further lines,
    ''' CurrentSubmodel is the bare submodel name or empty, and CurrentComment is the preceding
    ''' comment attached to the first entry created. Nothing is returned; results are appended to
    ''' tmmConductors, and an early Exit Sub adds nothing.
    ''' </summary>
    Sub GetConductor(ByVal InputStr As String, ByVal TextStream As StreamReaderPlus, Optional ByVal CurrentSubmodel As String = "", Optional ByVal CurrentComment As String = "")
        ' Any run-time error in parsing, such as a Substring past the end of a short line, an
        ' index past the last field, or a CInt on text that is not a number, jumps to ErrorHandler
        ' instead of propagating to the caller.
        On Error GoTo ErrorHandler

        Dim Array1() As String
        Dim Len1 As Integer

        Dim M As Integer
        Dim MultiLineString As String
        Dim TmpStr As String
        Dim TrailingComment As String

        ' The submodel gets a trailing dot so it can be prefixed directly onto numbers and
        ' expressions, e.g. "WALL" becomes "WALL." and conductor 12 is keyed "WALL.12"; an empty
        ' submodel stays empty, so keys are bare numbers.
        If CurrentSubmodel <> "" Then CurrentSubmodel &= "."

        ' While the current line starts with C in either case, the next line is read instead, so
        ' the conductor text is the first line that does not start with C; an empty line would
        ' make Substring fail and go to ErrorHandler.
        Do While InputStr.Substring(0, 1).ToUpper = "C"
            InputStr = TextStream.ReadLine
            ' End of file while skipping returns quietly with nothing added.
            If IsNothing(InputStr) Then Exit Sub
            InputStr = InputStr.Trim
            ' Lines matching FAC* are also skipped inside the outer loop, after which the outer
            ' test runs again on the new line.
            Do While InputStr.ToUpper Like "FAC*"
                InputStr = TextStream.ReadLine
                If IsNothing(InputStr) Then Exit Sub
                InputStr = InputStr.Trim
            Loop
        Loop
        ' Everything after the first $ is a trailing comment; it is cut off here, before spaces
        ' are removed and the text is uppercased, so the stored comment keeps its original spacing
        ' and case.
        If InputStr.IndexOf("$") <> -1 Then
            TrailingComment = InputStr.Substring(InputStr.IndexOf("$") + 1).Trim
            InputStr = InputStr.Substring(0, InputStr.IndexOf("$")).Trim
        End If

        ' Removing every space makes the field positions independent of spacing, e.g. "GEN 10, 3"
        ' becomes "GEN10,3".
        InputStr = ReplaceString(InputStr, " ", "").ToUpper

        ' A comma right after a three-character keyword that is not a number is removed so keyword
        ' and number share the first field, e.g. "CAL,5,1,2,..." becomes "CAL5,1,2,..."; lines
        ' shorter than four characters fail here and go to ErrorHandler.
        If InputStr.Substring(3, 1) = "," And Not IsNumericPlus(InputStr.Substring(0, 3)) Then
            InputStr = InputStr.Substring(0, 3) & InputStr.Substring(4)
        End If
        If InputStr Like "S[IP][VM][AM],*" Then
            InputStr = InputStr.Substring(0, 4) & InputStr.Substring(5)
        End If

        ' A single trailing comma is dropped before splitting, so a line ending in a comma gives
        ' the same fields as one without it.
        If InputStr Like "*," Then InputStr = InputStr.Substring(0, InputStr.Length - 1)
        ' Array1 receives the comma-separated fields in order; everything below addresses them by
        ' fixed positions, so a field missing from the input raises an index error handled by
        ' ErrorHandler.
        Array1 = ParseString(InputStr, ",", Len1, True)
        ' A numeric first field means a plain conductor number with no generation keyword.
        If IsNumericPlus(Array1(0)) Then
            ' Exactly four fields (upper bound 3) is the one-line form: number, node I, node J,
            ' conductance expression.
            If Array1.GetUpperBound(0) = 3 Then
                ' The new entry is always the last one in the collection, which is why the With
                ' block addresses it by Count - 1.
                tmmConductors.Add(CurrentSubmodel & Array1(0))
                With tmmConductors(tmmConductors.Count - 1)
                    .CondNo = Array1(0)
                    .Submodel = CurrentSubmodel
                    ' A numeric node token belongs to the current submodel; otherwise it is read
                    ' as submodel.node.
                    If IsNumericPlus(Array1(1)) Then
                        .SubmodelI = CurrentSubmodel
                        .NodeI = Array1(1)
                    Else
                        .SubmodelI = Array1(1).Substring(0, Array1(1).IndexOf(".") + 1)
                        .NodeI = Array1(1).Substring(Array1(1).IndexOf(".") + 1)
                    End If
                    If IsNumericPlus(Array1(2)) Then
                        .SubmodelJ = CurrentSubmodel
                        .NodeJ = Array1(2)
                    Else
                        .SubmodelJ = Array1(2).Substring(0, Array1(2).IndexOf(".") + 1)
                        .NodeJ = Array1(2).Substring(Array1(2).IndexOf(".") + 1)
                    End If
                    ' The expression is stored as written, after spaces are removed and the text
                    ' is uppercased.
                    .CondExpression = Array1(3)
                    .CondGenerationType = ""
                    ' The sign of the conductor number chooses the type: a negative number gives
                    ' "R", zero or positive gives "L".
                    If .CondNo < 0 Then
                        .CondType = "R"
                    Else
                        .CondType = "L"
                    End If
                    .TrailingComment = TrailingComment
                    ' The preceding comment passed in by the caller is stored trimmed alongside
                    ' the trailing $ comment.
                    .PreceedingComment = CurrentComment.Trim
                End With
            Else
                'handle multiline statement
                Do While (Array1.GetUpperBound(0) + 1) Mod 2 <> 0
                    InputStr = InputStr.Trim
                    ' Any count of fields other than four that is odd means the statement
                    ' continues, so lines are appended until the total is even; e.g. a first line
                    ' "5,1,2" (three fields) needs at least one more line.
                    MultiLineString = TextStream.ReadLine
                    If IsNothing(MultiLineString) Then
                        ' Running out of lines mid-statement is reported and nothing is added for
                        ' this conductor.
                        MsgBox("End of file reached prior to multi-line conductor being completed")
                        Exit Sub
                    End If
                    MultiLineString = MultiLineString.Trim
                    ' A $ comment on a continuation line is removed and not kept; only the first
                    ' line's trailing comment is stored.
                    If MultiLineString.IndexOf("$") <> -1 Then MultiLineString = MultiLineString.Substring(0, MultiLineString.IndexOf("$")).Trim
                    MultiLineString = ReplaceString(MultiLineString, " ", "")
                    ' The continuation's own trailing comma is dropped because a comma is added
                    ' when joining, which would otherwise create an empty field.
                    If MultiLineString Like "*," Then MultiLineString = MultiLineString.Substring(0, MultiLineString.Length - 1)
                    ' Joining with a comma and splitting again rebuilds Array1 over the whole
                    ' statement, so field positions below count across all lines read.
                    InputStr &= "," & MultiLineString
                    Array1 = ParseString(InputStr, ",", Len1, True)
                Loop
                ' With FileType "SINDA/G", a fourth field that is not an integer cannot be a node
                ' number, so the fields are read as repeated groups of number, I, J, expression;
                ' otherwise they are one number followed by node pairs and a final shared
                ' expression.
                If FileType = "SINDA/G" And Not IsInteger(Array1(3)) Then
                    'user has multiple conductors
                    For M = 0 To CInt((Array1.GetUpperBound(0) + 1) / 4) - 1
                        ' Group M starts at field M*4; e.g. eight fields give M = 0 and 1, the
                        ' second conductor using fields 4 to 7, and each key is built from the
                        ' number converted with CInt.
                        tmmConductors.Add(CurrentSubmodel & CInt(Array1(M * 4)).ToString)
                        With tmmConductors(tmmConductors.Count - 1)
                            .CondNo = Array1(M * 4)
                            .Submodel = CurrentSubmodel
                            If IsNumericPlus(Array1(4 * M + 1)) Then
                                .SubmodelI = CurrentSubmodel
                                .NodeI = Array1(4 * M + 1)
                            Else
                                .SubmodelI = Array1(4 * M + 1).Substring(0, Array1(4 * M + 1).IndexOf(".") + 1)
                                .NodeI = Array1(4 * M + 1).Substring(Array1(4 * M + 1).IndexOf(".") + 1)
                            End If
                            If IsNumericPlus(Array1(4 * M + 2)) Then
                                .SubmodelJ = CurrentSubmodel
                                .NodeJ = Array1(4 * M + 2)
                            Else
                                .SubmodelJ = Array1(4 * M + 2).Substring(0, Array1(4 * M + 2).IndexOf(".") + 1)
                                .NodeJ = Array1(4 * M + 2).Substring(Array1(4 * M + 2).IndexOf(".") + 1)
                            End If
                            .CondExpression = Array1(4 * M + 3)
                            ' An expression beginning with A and a digit, or A( and a digit, gets
                            ' the submodel prefix, e.g. "A12" in submodel "WALL." becomes
                            ' "WALL.A12"; other expressions are kept as written.
                            If .CondExpression Like "A#*" Or .CondExpression Like "A(#*)" Then
                                .CondExpression = CurrentSubmodel & .CondExpression
                            End If
                            If .CondNo < 0 Then
                                .CondType = "R"
                            Else
                                .CondType = "L"
                            End If
                            ' Only the first conductor of the group carries the comments, so they
                            ' appear once for the whole statement.
                            If M = 0 Then
                                .TrailingComment = TrailingComment
                                .PreceedingComment = CurrentComment.Trim
                            End If
                        End With
                    Next M
                Else
                    ' Fields are number, I1, J1, I2, J2, ..., expression, so the upper bound is
                    ' 2k+1 for k pairs; e.g. "5,1,2,3,4,G" has upper bound 5 and M runs 1 to 2,
                    ' pairing nodes (1,2) and (3,4).
                    For M = 1 To (Array1.GetUpperBound(0) - 1) / 2
                        ' Every pair in this form adds another entry under the same number key.
                        tmmConductors.Add(CurrentSubmodel & CInt(Array1(0)).ToString)
                        With tmmConductors(tmmConductors.Count - 1)
                            .CondNo = Array1(0)
                            .Submodel = CurrentSubmodel
                            If IsNumericPlus(Array1(2 * M - 1)) Then
                                .SubmodelI = CurrentSubmodel
                                .NodeI = Array1(2 * M - 1)
                            Else
                                .SubmodelI = Array1(2 * M - 1).Substring(0, Array1(2 * M - 1).IndexOf(".") + 1)
                                .NodeI = Array1(2 * M - 1).Substring(Array1(2 * M - 1).IndexOf(".") + 1)
                            End If
                            If IsNumericPlus(Array1(2 * M)) Then
                                .SubmodelJ = CurrentSubmodel
                                .NodeJ = Array1(2 * M)
                            Else
                                .SubmodelJ = Array1(2 * M).Substring(0, Array1(2 * M).IndexOf(".") + 1)
                                .NodeJ = Array1(2 * M).Substring(Array1(2 * M).IndexOf(".") + 1)
                            End If
                            ' All pairs share the last field as their expression.
                            .CondExpression = Array1(Array1.GetUpperBound(0))
                            If .CondExpression Like "A#*" Or .CondExpression Like "A(#*)" Then
                                .CondExpression = CurrentSubmodel & .CondExpression
                            End If
                            If .CondNo < 0 Then
                                .CondType = "R"
                            Else
                                .CondType = "L"
                            End If
                            ' The comments go only on the entry for the first node pair.
                            If M = 1 Then
                                .TrailingComment = TrailingComment
                                .PreceedingComment = CurrentComment.Trim
                            End If
                        End With
                    Next M
                End If
            End If
        Else    'conductor number is not numeric

            ' For a keyword field such as "CAL5", the number is what follows the three keyword
            ' letters, here "5".
            TmpStr = Array1(0).Substring(3).Trim
            ' The four-letter S keywords take one more letter, e.g. "SIVA12" gives "12"; a comma
            ' still present after the fourth letter is skipped as well.
            If Array1(0).Substring(0, 4) = "SIVA" Or Array1(0).Substring(0, 4) = "SIVM" Or Array1(0).Substring(0, 4) = "SPVA" Or Array1(0).Substring(0, 4) = "SPVM" Or Array1(0).Substring(0, 4) = "SIMA" Or Array1(0).Substring(0, 4) = "SIMM" Or Array1(0).Substring(0, 4) = "SPMA" Or Array1(0).Substring(0, 4) = "SPMM" Then
                If Array1(0).Substring(4, 1) = "," Then
                    TmpStr = Array1(0).Substring(5).Trim
                Else
                    TmpStr = Array1(0).Substring(4).Trim
                End If
            End If

            ' A number that still is not numeric stops processing with a message, and no entry is
            ' added.
            If Not IsNumericPlus(TmpStr) Then
                MsgBox("Illegal value found for Cond number.  Must be numeric.  Last line processed was" & vbCrLf & InputStr)
                Exit Sub
            End If

            ' Only the first three letters choose the case below, e.g. both "SIVA12" and "SIV12"
            ' select the SIV form.
            Dim condtype As String = Array1(0).Substring(0, 3)
            Select Case condtype
                Case "CAL" '"CAL" = calculated conductor value

                    ' Fields after the keyword are number, I, J and four values combined into one
                    ' expression.
                    tmmConductors.Add(CurrentSubmodel & TmpStr)
                    With tmmConductors(tmmConductors.Count - 1)
                        .CondNo = TmpStr
                        .Submodel = CurrentSubmodel
                        .Submodel = CurrentSubmodel
                        If IsNumericPlus(Array1(1)) Then
                            .SubmodelI = CurrentSubmodel
                            .NodeI = Array1(1)
                        Else
                            .SubmodelI = Array1(1).Substring(0, Array1(1).IndexOf(".") + 1)
                            .NodeI = Array1(1).Substring(Array1(1).IndexOf(".") + 1)
                        End If
                        If IsNumericPlus(Array1(2)) Then
                            .SubmodelJ = CurrentSubmodel
                            .NodeJ = Array1(2)
                        Else
                            .SubmodelJ = Array1(2).Substring(0, Array1(2).IndexOf(".") + 1)
                            .NodeJ = Array1(2).Substring(Array1(2).IndexOf(".") + 1)
                        End If
                        ' The expression is built as field3*field4*field5/field6; a line with
                        ' fewer than seven fields fails here and goes to ErrorHandler.
                        .CondExpression = Array1(3) & "*" & Array1(4) & "*" & Array1(5) & "/" & Array1(6)
                        .CondGenerationType = "CAL"
                        If .CondNo < 0 Then
                            .CondType = "R"
                        Else
                            .CondType = "L"
                        End If
                        .TrailingComment = TrailingComment
                        .PreceedingComment = CurrentComment.Trim
                    End With

                Case "GEN" '"GEN" type of generated conductor

                    ' A negative start with a positive increment has the increment negated so
                    ' every generated number stays negative, e.g. start -10 with increment 1 gives
                    ' -10, -11, -12.
                    If CInt(TmpStr) < 0 AndAlso CInt(Array1(2)) > 0 Then Array1(2) = "-" & Array1(2)

                    ' Field 1 is the count of conductors generated; a count of zero or less adds
                    ' none.
                    For M = 1 To CInt(Array1(1))
                        ' Entry M gets number start + (M - 1) * increment, e.g.
                        ' "GEN10,3,1,100,1,200,1,G" gives conductors 10, 11, 12.
                        tmmConductors.Add(CurrentSubmodel & (CInt(TmpStr) + (M - 1) * CInt(Array1(2))).ToString)
                        With tmmConductors(tmmConductors.Count - 1)
                            .CondNo = CInt(TmpStr) + (M - 1) * CInt(Array1(2))
                            .Submodel = CurrentSubmodel
                            If IsNumericPlus(Array1(3)) Then
                                .SubmodelI = CurrentSubmodel
                                .NodeI = CInt(Array1(3)) + CInt(Array1(4)) * (M - 1)
                            Else
                                .SubmodelI = Array1(3).Substring(0, Array1(3).IndexOf(".") + 1)
                                ' A qualified start such as "B.100" keeps "B." for every generated
                                ' entry and steps only the numeric part after the dot.
                                .NodeI = CInt(Array1(3).Substring(Array1(3).IndexOf(".") + 1)) + CInt(Array1(4)) * (M - 1)
                            End If
                            If IsNumericPlus(Array1(5)) Then
                                .SubmodelJ = CurrentSubmodel
                                .NodeJ = CInt(Array1(5)) + CInt(Array1(6)) * (M - 1)
                            Else
                                .SubmodelJ = Array1(5).Substring(0, Array1(5).IndexOf(".") + 1)
                                .NodeJ = CInt(Array1(5).Substring(Array1(5).IndexOf(".") + 1)) + CInt(Array1(6)) * (M - 1)
                            End If
                            ' All generated conductors share the same expression text, with no
                            ' submodel prefix added here.
                            .CondExpression = Array1(7)
                            .CondGenerationType = "GEN"
                            If .CondNo < 0 Then
                                .CondType = "R"
                            Else
                                .CondType = "L"
                            End If
                            If M = 1 Then
                                .TrailingComment = TrailingComment
                                .PreceedingComment = CurrentComment.Trim
                            End If
                        End With
                    Next M

                Case "SIV", "SPV", "SIVM", "SPVM", "SIVA", "SPVA" '"SIVx, or SPVx" type of conductor

                    ' Single-entry form: number, I, J and one expression in field 3.
                    tmmConductors.Add(CurrentSubmodel & TmpStr)
                    With tmmConductors(tmmConductors.Count - 1)
                        .CondNo = TmpStr
                        .Submodel = CurrentSubmodel
                        If IsNumericPlus(Array1(1)) Then
                            .SubmodelI = CurrentSubmodel
                            .NodeI = Array1(1)
                        Else
                            .SubmodelI = Array1(1).Substring(0, Array1(1).IndexOf(".") + 1)
                            .NodeI = Array1(1).Substring(Array1(1).IndexOf(".") + 1)
                        End If
                        If IsNumericPlus(Array1(2)) Then
                            .SubmodelJ = CurrentSubmodel
                            .NodeJ = Array1(2)
                        Else
                            .SubmodelJ = Array1(2).Substring(0, Array1(2).IndexOf(".") + 1)
                            .NodeJ = Array1(2).Substring(Array1(2).IndexOf(".") + 1)
                        End If
                        ' Field 3 is the expression, prefixed with the submodel when it begins
                        ' with an A-number reference.
                        .CondExpression = Array1(3)
                        If .CondExpression Like "A#*" Or .CondExpression Like "A(#*)" Then
                            .CondExpression = CurrentSubmodel & .CondExpression
                        End If
                        If .CondNo < 0 Then
                            .CondType = "R"
                        Else
                            .CondType = "L"
                        End If
                        ' The first three keyword letters are kept as the generation type, so a
                        ' four-letter keyword is stored by its first three letters.
                        .CondGenerationType = Array1(0).Substring(0, 3)
                        .TrailingComment = TrailingComment
                        .PreceedingComment = CurrentComment.Trim
                    End With

                Case "SIM", "SPM", "SIMM", "SPMM", "SIMA", "SPMA"

                    ' Same generated-series layout as GEN, with the increment negated for a
                    ' negative start.
                    If CInt(TmpStr) < 0 AndAlso CInt(Array1(2)) > 0 Then Array1(2) = "-" & Array1(2)

                    ' One entry per count, numbers and nodes stepping as in the GEN case.
                    For M = 1 To CInt(Array1(1))
                        tmmConductors.Add(CurrentSubmodel & (CInt(TmpStr) + (M - 1) * CInt(Array1(2))).ToString)
                        With tmmConductors(tmmConductors.Count - 1)
                            .CondNo = CInt(TmpStr) + (M - 1) * CInt(Array1(2))
                            .Submodel = CurrentSubmodel
                            If IsNumericPlus(Array1(3)) Then
                                .SubmodelI = CurrentSubmodel
                                .NodeI = CInt(Array1(3)) + CInt(Array1(4)) * (M - 1)
                            Else
                                .SubmodelI = Array1(3).Substring(0, Array1(3).IndexOf(".") + 1)
                                .NodeI = CInt(Array1(3).Substring(Array1(3).IndexOf(".") + 1)) + CInt(Array1(4)) * (M - 1)
                            End If
                            If IsNumericPlus(Array1(5)) Then
                                .SubmodelJ = CurrentSubmodel
                                .NodeJ = CInt(Array1(5)) + CInt(Array1(6)) * (M - 1)
                            Else
                                .SubmodelJ = Array1(5).Substring(0, Array1(5).IndexOf(".") + 1)
                                .NodeJ = CInt(Array1(5).Substring(Array1(5).IndexOf(".") + 1)) + CInt(Array1(6)) * (M - 1)
                            End If
                            ' The expression is the product of fields 7 and 8, then prefixed with
                            ' the submodel when it begins with an A-number reference.
                            .CondExpression = Array1(7) & "*" & Array1(8)
                            If .CondExpression Like "A#*" Or .CondExpression Like "A(#*)" Then
                                .CondExpression = CurrentSubmodel & .CondExpression
                            End If
                            If .CondNo < 0 Then
                                .CondType = "R"
                            Else
                                .CondType = "L"
                            End If
                            ' The generation type is the three-letter keyword, stored on every
                            ' generated entry.
                            .CondGenerationType = Array1(0).Substring(0, 3)
                            If M = 1 Then
                                .TrailingComment = TrailingComment
                                .PreceedingComment = CurrentComment.Trim

                            End If
                        End With
                    Next M

                Case "DIV", "DPV"

                    ' Single-entry form whose expression is taken from fields 4 and 5; field 3 is
                    ' not used in the expression.
                    tmmConductors.Add(CurrentSubmodel & TmpStr)
                    With tmmConductors(tmmConductors.Count - 1)
                        .CondNo = TmpStr
                        .Submodel = CurrentSubmodel
                        If IsNumericPlus(Array1(1)) Then
                            .SubmodelI = CurrentSubmodel
                            .NodeI = Array1(1)
                        Else
                            .SubmodelI = Array1(1).Substring(0, Array1(1).IndexOf(".") + 1)
                            .NodeI = Array1(1).Substring(Array1(1).IndexOf(".") + 1)
                        End If
                        If IsNumericPlus(Array1(2)) Then
                            .SubmodelJ = CurrentSubmodel
                            .NodeJ = Array1(2)
                        Else
                            .SubmodelJ = Array1(2).Substring(0, Array1(2).IndexOf(".") + 1)
                            .NodeJ = Array1(2).Substring(Array1(2).IndexOf(".") + 1)
                        End If
                        ' Built as field4*field5, then prefixed with the submodel when it starts
                        ' with an A-number reference.
                        .CondExpression = Array1(4) & "*" & Array1(5)
                        If .CondExpression Like "A#*" Or .CondExpression Like "A(#*)" Then
                            .CondExpression = CurrentSubmodel & .CondExpression
                        End If
                        If .CondNo < 0 Then
                            .CondType = "R"
                        Else
                            .CondType = "L"
                        End If
                        ' The three-letter keyword is stored as the generation type.
                        .CondGenerationType = Array1(0).Substring(0, 3)
                        .TrailingComment = TrailingComment
                        .PreceedingComment = CurrentComment.Trim
                    End With

                Case "DIM", "DPM"

                    ' Same generated-series layout as GEN, with the increment negated for a
                    ' negative start.
                    If CInt(TmpStr) < 0 AndAlso CInt(Array1(2)) > 0 Then Array1(2) = "-" & Array1(2)

                    For M = 1 To CInt(Array1(1))
                        tmmConductors.Add(CurrentSubmodel & (CInt(TmpStr) + (M - 1) * CInt(Array1(2))).ToString)
                        With tmmConductors(tmmConductors.Count - 1)
                            .CondNo = CInt(TmpStr) + (M - 1) * CInt(Array1(2))
                            .Submodel = CurrentSubmodel
                            If IsNumericPlus(Array1(3)) Then
                                .SubmodelI = CurrentSubmodel
                                .NodeI = CInt(Array1(3)) + CInt(Array1(4)) * (M - 1)
                            Else
                                .SubmodelI = Array1(3).Substring(0, Array1(3).IndexOf(".") + 1)
                                .NodeI = CInt(Array1(3).Substring(Array1(3).IndexOf(".") + 1)) + CInt(Array1(4)) * (M - 1)
                            End If
                            If IsNumericPlus(Array1(5)) Then
                                .SubmodelJ = CurrentSubmodel
                                .NodeJ = CInt(Array1(5)) + CInt(Array1(6)) * (M - 1)
                            Else
                                .SubmodelJ = Array1(5).Substring(0, Array1(5).IndexOf(".") + 1)
                                .NodeJ = CInt(Array1(5).Substring(Array1(5).IndexOf(".") + 1)) + CInt(Array1(6)) * (M - 1)
                            End If
                            ' MultiLineString is reused here only as scratch space for each
                            ' product before it is placed in the expression.
                            MultiLineString = Array1(7) & "*" & Array1(8)
                            If MultiLineString Like "A#*" Or MultiLineString Like "A(#*)" Then
                                MultiLineString = CurrentSubmodel & MultiLineString
                            End If
                            .CondExpression = "1./(1./(" & MultiLineString & ") + 1./("
                            MultiLineString = Array1(8) & "*" & Array1(9)
                            If MultiLineString Like "A#*" Or MultiLineString Like "A(#*)" Then
                                MultiLineString = CurrentSubmodel & MultiLineString
                            End If
                            .CondExpression &= MultiLineString & "))"
                            If .CondNo < 0 Then
                                .CondType = "R"
                            Else
                                .CondType = "L"
                            End If
                            ' The three-letter keyword is stored as the generation type.
                            .CondGenerationType = Array1(0).Substring(0, 3)
                            If M = 1 Then
                                .TrailingComment = TrailingComment
                                .PreceedingComment = CurrentComment.Trim
                            End If
                        End With
                    Next M

                Case "BIV"

                    ' Single-entry form storing only number and nodes; no expression is assigned,
                    ' so the generation type is what records the kind of conductor.
                    tmmConductors.Add(CurrentSubmodel & TmpStr)
                    With tmmConductors(tmmConductors.Count - 1)
                        .CondNo = TmpStr
                        .Submodel = CurrentSubmodel
                        If IsNumericPlus(Array1(1)) Then
                            .SubmodelI = CurrentSubmodel
                            .NodeI = Array1(1)
                        Else
                            .SubmodelI = Array1(1).Substring(0, Array1(1).IndexOf(".") + 1)
                            .NodeI = Array1(1).Substring(Array1(1).IndexOf(".") + 1)
                        End If
                        If IsNumericPlus(Array1(2)) Then
                            .SubmodelJ = CurrentSubmodel
                            .NodeJ = Array1(2)
                        Else
                            .SubmodelJ = Array1(2).Substring(0, Array1(2).IndexOf(".") + 1)
                            .NodeJ = Array1(2).Substring(Array1(2).IndexOf(".") + 1)
                        End If
                        If .CondNo < 0 Then
                            .CondType = "R"
                        Else
                            .CondType = "L"
                        End If
                        ' The three-letter keyword is stored as the generation type.
                        .CondGenerationType = Array1(0).Substring(0, 3)
                        .TrailingComment = TrailingComment
                        .PreceedingComment = CurrentComment.Trim
                    End With

                Case "BIM"

                    ' Same generated-series layout as GEN, with the increment negated for a
                    ' negative start; no expression is stored.
                    If CInt(TmpStr) < 0 AndAlso CInt(Array1(2)) > 0 Then Array1(2) = "-" & Array1(2)

                    ' Numbers and nodes step exactly as in the GEN case.
                    For M = 1 To CInt(Array1(1))
                        tmmConductors.Add(CurrentSubmodel & (CInt(TmpStr) + (M - 1) * CInt(Array1(2))).ToString)
                        With tmmConductors(tmmConductors.Count - 1)
                            .CondNo = CInt(TmpStr) + (M - 1) * CInt(Array1(2))
                            .Submodel = CurrentSubmodel
                            If IsNumericPlus(Array1(3)) Then
                                .SubmodelI = CurrentSubmodel
                                .NodeI = CInt(Array1(3)) + CInt(Array1(4)) * (M - 1)
                            Else
                                .SubmodelI = Array1(3).Substring(0, Array1(3).IndexOf(".") + 1)
                                .NodeI = CInt(Array1(3).Substring(Array1(3).IndexOf(".") + 1)) + CInt(Array1(4)) * (M - 1)
                            End If
                            If IsNumericPlus(Array1(5)) Then
                                .SubmodelJ = CurrentSubmodel
                                .NodeJ = CInt(Array1(5)) + CInt(Array1(6)) * (M - 1)
                            Else
                                .SubmodelJ = Array1(5).Substring(0, Array1(5).IndexOf(".") + 1)
                                .NodeJ = CInt(Array1(5).Substring(Array1(5).IndexOf(".") + 1)) + CInt(Array1(6)) * (M - 1)
                            End If
                            If .CondNo < 0 Then
                                .CondType = "R"
                            Else
                                .CondType = "L"
                            End If
                            .CondGenerationType = Array1(0).Substring(0, 3)
                            If M = 1 Then
                                .TrailingComment = TrailingComment
                                .PreceedingComment = CurrentComment.Trim
                            End If
                        End With
                    Next M

                Case "PIV"

                    ' Single-entry form storing number, nodes and generation type only, with no
                    ' expression set.
                    tmmConductors.Add(CurrentSubmodel & TmpStr)
                    With tmmConductors(tmmConductors.Count - 1)
                        .CondNo = TmpStr
                        .Submodel = CurrentSubmodel
                        If IsNumericPlus(Array1(1)) Then
                            .SubmodelI = CurrentSubmodel
                            .NodeI = Array1(1)
                        Else
                            .SubmodelI = Array1(1).Substring(0, Array1(1).IndexOf(".") + 1)
                            .NodeI = Array1(1).Substring(Array1(1).IndexOf(".") + 1)
                        End If
                        If IsNumericPlus(Array1(2)) Then
                            .SubmodelJ = CurrentSubmodel
                            .NodeJ = Array1(2)
                        Else
                            .SubmodelJ = Array1(2).Substring(0, Array1(2).IndexOf(".") + 1)
                            .NodeJ = Array1(2).Substring(Array1(2).IndexOf(".") + 1)
                        End If
                        If .CondNo < 0 Then
                            .CondType = "R"
                        Else
                            .CondType = "L"
                        End If
                        .CondGenerationType = Array1(0).Substring(0, 3)
                        .TrailingComment = TrailingComment
                        .PreceedingComment = CurrentComment.Trim
                    End With

                Case "PIM"

                    ' Generated series like GEN without an expression, the increment negated for a
                    ' negative start.
                    If CInt(TmpStr) < 0 AndAlso CInt(Array1(2)) > 0 Then Array1(2) = "-" & Array1(2)

                    ' One entry per count with stepped numbers and nodes.
                    For M = 1 To CInt(Array1(1))
                        tmmConductors.Add(CurrentSubmodel & (CInt(TmpStr) + (M - 1) * CInt(Array1(2))).ToString)
                        With tmmConductors(tmmConductors.Count - 1)
                            .CondNo = CInt(TmpStr) + (M - 1) * CInt(Array1(2))
                            .Submodel = CurrentSubmodel
                            If IsNumericPlus(Array1(3)) Then
                                .SubmodelI = CurrentSubmodel
                                .NodeI = CInt(Array1(3)) + CInt(Array1(4)) * (M - 1)
                            Else
                                .SubmodelI = Array1(3).Substring(0, Array1(3).IndexOf(".") + 1)
                                .NodeI = CInt(Array1(3).Substring(Array1(3).IndexOf(".") + 1)) + CInt(Array1(4)) * (M - 1)
                            End If
                            If IsNumericPlus(Array1(5)) Then
                                .SubmodelJ = CurrentSubmodel
                                .NodeJ = CInt(Array1(5)) + CInt(Array1(6)) * (M - 1)
                            Else
                                .SubmodelJ = Array1(5).Substring(0, Array1(5).IndexOf(".") + 1)
                                .NodeJ = CInt(Array1(5).Substring(Array1(5).IndexOf(".") + 1)) + CInt(Array1(6)) * (M - 1)
                            End If
                            If .CondNo < 0 Then
                                .CondType = "R"
                            Else
                                .CondType = "L"
                            End If
                            .CondGenerationType = Array1(0).Substring(0, 3)
                            If M = 1 Then
                                .TrailingComment = TrailingComment
                                .PreceedingComment = CurrentComment.Trim

                            End If
                        End With
                    Next M

                Case "TVS"   '"TVS" = two-variable conductance, used in Thermal Desktop

                    ' Stores number, nodes and generation type only; the remaining fields of the
                    ' line are not read.
                    tmmConductors.Add(CurrentSubmodel & TmpStr)
                    With tmmConductors(tmmConductors.Count - 1)
                        .CondNo = TmpStr
                        .Submodel = CurrentSubmodel
                        If IsNumericPlus(Array1(1)) Then
                            .SubmodelI = CurrentSubmodel
                            .NodeI = Array1(1)
                        Else
                            .SubmodelI = Array1(1).Substring(0, Array1(1).IndexOf(".") + 1)
                            .NodeI = Array1(1).Substring(Array1(1).IndexOf(".") + 1)
                        End If
                        If IsNumericPlus(Array1(2)) Then
                            .SubmodelJ = CurrentSubmodel
                            .NodeJ = Array1(2)
                        Else
                            .SubmodelJ = Array1(2).Substring(0, Array1(2).IndexOf(".") + 1)
                            .NodeJ = Array1(2).Substring(Array1(2).IndexOf(".") + 1)
                        End If
                        If .CondNo < 0 Then
                            .CondType = "R"
                        Else
                            .CondType = "L"
                        End If
                        .CondGenerationType = Array1(0).Substring(0, 3)
                        .TrailingComment = TrailingComment
                        .PreceedingComment = CurrentComment.Trim
                    End With

                Case "PER"   '"PER" = performance conductor, used in Thermal Desktop

                    ' Stores number, nodes and generation type only; the remaining fields of the
                    ' line are not read.
                    tmmConductors.Add(CurrentSubmodel & TmpStr)
                    With tmmConductors(tmmConductors.Count - 1)
                        .CondNo = TmpStr
                        .Submodel = CurrentSubmodel
                        If IsNumericPlus(Array1(1)) Then
                            .SubmodelI = CurrentSubmodel
                            .NodeI = Array1(1)
                        Else
                            .SubmodelI = Array1(1).Substring(0, Array1(1).IndexOf(".") + 1)
                            .NodeI = Array1(1).Substring(Array1(1).IndexOf(".") + 1)
                        End If
                        If IsNumericPlus(Array1(2)) Then
                            .SubmodelJ = CurrentSubmodel
                            .NodeJ = Array1(2)
                        Else
                            .SubmodelJ = Array1(2).Substring(0, Array1(2).IndexOf(".") + 1)
                            .NodeJ = Array1(2).Substring(Array1(2).IndexOf(".") + 1)
                        End If
                        If .CondNo < 0 Then
                            .CondType = "R"
                        Else
                            .CondType = "L"
                        End If
                        .CondGenerationType = Array1(0).Substring(0, 3)
                        .TrailingComment = TrailingComment
                        .PreceedingComment = CurrentComment.Trim
                    End With
                Case "SIT"   'SINDA conductor returning a table with thermal performance

                    ' Stores number, nodes and generation type only; the remaining fields of the
                    ' line are not read.
                    tmmConductors.Add(CurrentSubmodel & TmpStr)
                    With tmmConductors(tmmConductors.Count - 1)
                        .CondNo = TmpStr
                        .Submodel = CurrentSubmodel
                        If IsNumericPlus(Array1(1)) Then
                            .SubmodelI = CurrentSubmodel
                            .NodeI = Array1(1)
                        Else
                            .SubmodelI = Array1(1).Substring(0, Array1(1).IndexOf(".") + 1)
                            .NodeI = Array1(1).Substring(Array1(1).IndexOf(".") + 1)
                        End If
                        If IsNumericPlus(Array1(2)) Then
                            .SubmodelJ = CurrentSubmodel
                            .NodeJ = Array1(2)
                        Else
                            .SubmodelJ = Array1(2).Substring(0, Array1(2).IndexOf(".") + 1)
                            .NodeJ = Array1(2).Substring(Array1(2).IndexOf(".") + 1)
                        End If
                        If .CondNo < 0 Then
                            .CondType = "R"
                        Else
                            .CondType = "L"
                        End If
                        .CondGenerationType = Array1(0).Substring(0, 3)
                        .TrailingComment = TrailingComment
                        .PreceedingComment = CurrentComment.Trim
                    End With

                Case "CYC"  'Cycler codes

                    ' Stores number, nodes and generation type only; the remaining fields of the
                    ' line are not read.
                    tmmConductors.Add(CurrentSubmodel & TmpStr)
                    With tmmConductors(tmmConductors.Count - 1)
                        .CondNo = TmpStr
                        .Submodel = CurrentSubmodel
                        If IsNumericPlus(Array1(1)) Then
                            .SubmodelI = CurrentSubmodel
                            .NodeI = Array1(1)
                        Else
                            .SubmodelI = Array1(1).Substring(0, Array1(1).IndexOf(".") + 1)
                            .NodeI = Array1(1).Substring(Array1(1).IndexOf(".") + 1)
                        End If
                        If IsNumericPlus(Array1(2)) Then
                            .SubmodelJ = CurrentSubmodel
                            .NodeJ = Array1(2)
                        Else
                            .SubmodelJ = Array1(2).Substring(0, Array1(2).IndexOf(".") + 1)
                            .NodeJ = Array1(2).Substring(Array1(2).IndexOf(".") + 1)
                        End If
                        If .CondNo < 0 Then
                            .CondType = "R"
                        Else
                            .CondType = "L"
                        End If
                        .CondGenerationType = Array1(0).Substring(0, 3)
                        .TrailingComment = TrailingComment
                        .PreceedingComment = CurrentComment.Trim
                    End With

                Case "DLT" 'delta T conductor

                    ' Stores number, nodes and generation type only; the remaining fields of the
                    ' line are not read.
                    tmmConductors.Add(CurrentSubmodel & TmpStr)
                    With tmmConductors(tmmConductors.Count - 1)
                        .CondNo = TmpStr
                        .Submodel = CurrentSubmodel
                        If IsNumericPlus(Array1(1)) Then
                            .SubmodelI = CurrentSubmodel
                            .NodeI = Array1(1)
                        Else
                            .SubmodelI = Array1(1).Substring(0, Array1(1).IndexOf(".") + 1)
                            .NodeI = Array1(1).Substring(Array1(1).IndexOf(".") + 1)
                        End If
                        If IsNumericPlus(Array1(2)) Then
                            .SubmodelJ = CurrentSubmodel
                            .NodeJ = Array1(2)
                        Else
                            .SubmodelJ = Array1(2).Substring(0, Array1(2).IndexOf(".") + 1)
                            .NodeJ = Array1(2).Substring(Array1(2).IndexOf(".") + 1)
                        End If
                        If .CondNo < 0 Then
                            .CondType = "R"
                        Else
                            .CondType = "L"
                        End If
                        .CondGenerationType = Array1(0).Substring(0, 3)
                        .TrailingComment = TrailingComment
                        .PreceedingComment = CurrentComment.Trim
                    End With

                Case "CSP"

                    ' Stores number, nodes and generation type only; the remaining fields of the
                    ' line are not read.
                    tmmConductors.Add(CurrentSubmodel & TmpStr)
                    With tmmConductors(tmmConductors.Count - 1)
                        .CondNo = TmpStr
                        .Submodel = CurrentSubmodel
                        If IsNumericPlus(Array1(1)) Then
                            .SubmodelI = CurrentSubmodel
                            .NodeI = Array1(1)
                        Else
                            .SubmodelI = Array1(1).Substring(0, Array1(1).IndexOf(".") + 1)
                            .NodeI = Array1(1).Substring(Array1(1).IndexOf(".") + 1)
                        End If
                        If IsNumericPlus(Array1(2)) Then
                            .SubmodelJ = CurrentSubmodel
                            .NodeJ = Array1(2)
                        Else
                            .SubmodelJ = Array1(2).Substring(0, Array1(2).IndexOf(".") + 1)
                            .NodeJ = Array1(2).Substring(Array1(2).IndexOf(".") + 1)
                        End If
                        If .CondNo < 0 Then
                            .CondType = "R"
                        Else
                            .CondType = "L"
                        End If
                        .CondGenerationType = Array1(0).Substring(0, 3)
                        .TrailingComment = TrailingComment
                        .PreceedingComment = CurrentComment.Trim
                    End With

                Case "CSM"  'CSINDA conductors with multiple flags or exponents

                    ' Generated series like GEN without an expression, the increment negated for a
                    ' negative start.
                    If CInt(TmpStr) < 0 AndAlso CInt(Array1(2)) > 0 Then Array1(2) = "-" & Array1(2)

                    ' One entry per count, with numbers and nodes stepping as in the GEN case.
                    For M = 1 To CInt(Array1(1))
                        tmmConductors.Add(CurrentSubmodel & (CInt(TmpStr) + (M - 1) * CInt(Array1(2))).ToString)
                        With tmmConductors(tmmConductors.Count - 1)
                            .CondNo = CInt(TmpStr) + (M - 1) * CInt(Array1(2))
                            .Submodel = CurrentSubmodel
                            If IsNumericPlus(Array1(3)) Then
                                .SubmodelI = CurrentSubmodel
                                .NodeI = CInt(Array1(3)) + CInt(Array1(4)) * (M - 1)
                            Else
                                .SubmodelI = Array1(3).Substring(0, Array1(3).IndexOf(".") + 1)
                                .NodeI = CInt(Array1(3).Substring(Array1(3).IndexOf(".") + 1)) + CInt(Array1(4)) * (M - 1)
                            End If
                            If IsNumericPlus(Array1(5)) Then
                                .SubmodelJ = CurrentSubmodel
                                .NodeJ = CInt(Array1(5)) + CInt(Array1(6)) * (M - 1)
                            Else
                                .SubmodelJ = Array1(5).Substring(0, Array1(5).IndexOf(".") + 1)
                                .NodeJ = CInt(Array1(5).Substring(Array1(5).IndexOf(".") + 1)) + CInt(Array1(6)) * (M - 1)
                            End If
                            If .CondNo < 0 Then
                                .CondType = "R"
                            Else
                                .CondType = "L"
                            End If
                            .CondGenerationType = Array1(0).Substring(0, 3)
                            ' As in the other series, only the first generated entry carries the
                            ' comments.
                            If M = 1 Then
                                .TrailingComment = TrailingComment
                                .PreceedingComment = CurrentComment.Trim
                            End If
                        End With
                    Next M
            End Select
        End If
        ' This exit keeps a successful parse from falling through into the error handler.
        Exit Sub

ErrorHandler:
        ' The message shows the line being parsed when the error occurred, the error description
        ' and Erl.
        MsgBox("Error in ThermalModel.GetConductor.  Last line read was " & vbCrLf & InputStr & vbCrLf & Err.Description & vbCrLf & "at line number " & Err.Erl)
        ' The same text is written to LogStream only when a log stream exists.
        If Not IsNothing(LogStream) Then LogStream.WriteLine("Error in ThermalModel.GetConductor.  Last line read was " & vbCrLf & InputStr & vbCrLf & Err.Description & vbCrLf & "at line number " & Err.Erl)
        ' Setting ErrorEncountered lets callers see that a conductor failed, since the error
        ' itself is not rethrown; entries added before the failure stay in tmmConductors.
        ErrorEncountered = True
    End Sub

End Class
