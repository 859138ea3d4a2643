' Reads a thermal model in two passes over a temporary copy in which included files have been
' expanded. The first pass collects register name-value pairs from REGISTER DATA blocks and sorts
' them by name. The second pass substitutes those registers into NODE DATA and CONDUCTOR DATA
' lines, then hands each line to GetNode or GetConductor together with the open stream, the
' current submodel and the comment text gathered above it. Both passes classify lines the same
' way: blank, comment, header-symbol and skipped lines are handled first, and a card matching
' CardLayout switches the current block. The temporary file is deleted at the end of the read or
' in the error handler.
Partial Public Class ThermalModel

#Region "Variables - Collections"
#End Region

#Region "ReadModel"
    ''' <summary>
    ''' ReadNodes and ReadConductors decide whether the second pass handles NODE DATA and CONDUCTOR
    ''' DATA blocks. When FormOutput is True, Status must be supplied, because its first panel
    ''' receives progress text throughout the read.
    ''' </summary>
    Sub ReadModel(Optional ByVal ReadNodes As Boolean = True, Optional ByVal ReadConductors As Boolean = True, Optional ByVal ReadAll As Boolean = False, Optional ByVal FormOutput As Boolean = False, Optional ByVal Status As System.Windows.Forms.StatusBar = Nothing, Optional ByVal Progress As System.Windows.Forms.ProgressBar = Nothing)
        Dim FSO As New FSO2
        Dim fstream As StreamReaderPlus
        Dim InputStr As String
        Dim ReadStr As String
        Dim Header As String
        Dim SubModel As String
        Dim i As Integer

        ' These are parallel arrays, so RegisterLabel(k) and RegisterValue(k) describe the same
        ' register. TotalRegisters counts the filled slots and is also the next free index.
        Dim RegisterLabel(0 To 1000) As String
        Dim RegisterValue(0 To 1000) As String
        Dim TotalRegisters As Integer

        ' These are set from FileType below. CardLayout is the prefix that opens a block, and
        ' lines whose first character is CommentSymbol or HeaderSymbol are gathered into ReadStr
        ' as comment text.
        Dim CardLayout As String
        Dim CommentSymbol As String
        Dim HeaderSymbol As String

        On Error GoTo ErrorHandler

        If FileName = "" Then
            MsgBox("No Filename specified for Thermal Model")
            Exit Sub
        End If

        ' When a session file is open, its folder becomes FSO's alternate directory and the
        ' process's current directory, so a relative FileName resolves against the session folder.
        If tarpSession.SessionFilename <> "" Then
            FSO.CheckAlternateDirectories = True
            ReDim FSO.AlternateDirectories(0)
            FSO.AlternateDirectories(0) = FSO.GetParentFolderName(tarpSession.SessionFilename)
            ChDir(FSO.GetParentFolderName(tarpSession.SessionFilename))
        End If

        If FSO.FileExists(FileName) = False Then
            MsgBox("Filename specified for Thermal Model not found")
            Exit Sub
        End If

        If FormOutput = True Then
            Status.Panels(0).Text = "Expanding Included Files"
        End If
        ' ExpandIncludes writes a file named after the model with "_Expanded.tmp", placed beside
        ' it. Both passes read that file rather than FileName itself.
        ExpandIncludes(FileName, FSO.GetParentFolderName(FileName) & "\" & FSO.GetBaseName(FileName) & "_Expanded.tmp")

        fstream = OpenStreamReader(FSO.GetParentFolderName(FileName) & "\" & FSO.GetBaseName(FileName) & "_Expanded.tmp", True, True, True)

        Select Case FileType
            Case "SINDA85"
                CardLayout = "HEADER"
                CommentSymbol = "C"
                HeaderSymbol = "*"
            Case "SINDA/G"
                CardLayout = "       BCD 3"
                CommentSymbol = "C"
                HeaderSymbol = "*"
            Case "TAK"
                CardLayout = "HEADER"
                CommentSymbol = "C"
                HeaderSymbol = ""
        End Select


        ReadStr = ""
        Header = ""

        Do
            InputStr = fstream.ReadLine
            If IsNothing(InputStr) = True Then Exit Do
            If InputStr.IndexOf(vbTab) <> -1 Then ReplaceString(InputStr, vbTab, "")   'Remove Tabs

            ' Blank lines leave ReadStr untouched, so a comment block stays attached across empty
            ' lines.
            If InputStr.Trim = "" Then                                      ' Blank Line
                'Do Nothing

            ElseIf InputStr.ToUpper.Substring(0, 1) = CommentSymbol Then    ' Comment Line
                ' The test uses the upper-cased first character, so a line starting with "c" also
                ' counts as a comment. A line holding only the comment character adds nothing.
                If InputStr.Trim.ToUpper <> CommentSymbol Then 'If the line is not merely the comment char
                    If ReadStr.Length < 1024 Then 'If the current comment does not make this too long
                        ' The first character is dropped and pieces are joined with "|". For
                        ' example, "C Wing root" followed by "C spar" gives "Wing root|spar".
                        ' Appending stops once ReadStr reaches 1024 characters, although the last
                        ' piece added may push it past that.
                        ReadStr &= IIf(ReadStr = "", "", "|").ToString & InputStr.Substring(1).Trim
                    End If
                End If

            ElseIf HeaderSymbol <> "" AndAlso InputStr.ToUpper.Substring(0, 1) = HeaderSymbol Then
                If InputStr.Trim.ToUpper <> HeaderSymbol Then
                    If ReadStr.Length < 1024 Then 'If the current comment does not make this too long
                        ReadStr &= IIf(ReadStr = "", "", "|").ToString & InputStr.Substring(1).Trim
                    End If
                End If


            Else


                ' A "$" line is blanked and falls out of the chain without clearing ReadStr,
                ' unlike the Else branch below.
                If InputStr.ToUpper.Trim Like "$*" Then 'Nope, a comment
                    InputStr = ""
                ElseIf InputStr.Trim.ToUpper Like "FAC*" Then 'Nope, A INCLUDE
                    GoTo NEXT_FILE_LINE
                ElseIf FileType = "SINDA85" And InputStr.ToUpper.Trim Like "PSTOP" Then 'Nope, A Pstop
                    GoTo NEXT_FILE_LINE
                ElseIf FileType = "SINDA85" And InputStr.ToUpper.Trim Like "PSTART" Then 'Nope, A Pstart
                    GoTo NEXT_FILE_LINE

                ElseIf FileType = "SINDA/G" And InputStr.ToUpper Like "       REM*" Then 'Nope, a Remark
                    GoTo NEXT_FILE_LINE
                ElseIf FileType = "SINDA/G" And InputStr.ToUpper Like "       END*" Then 'Nope, an END statement
                    ' END clears both the block and the pending comment, so following lines are
                    ' not taken as data of the last block.
                    Header = ""
                    ReadStr = ""
                Else
                    If InputStr.ToUpper Like CardLayout & "*" Then
                        ' For example, "HEADER NODE DATA, WING, X" gives Header "NODE DATA" and
                        ' SubModel "WING". Anything after a second comma is dropped, and a header
                        ' with no comma sets SubModel to "".
                        Header = InputStr.Substring(CardLayout.Length)
                        If Header.IndexOf(",") <> -1 Then
                            SubModel = Header.Substring(Header.IndexOf(",") + 1).Trim.ToUpper
                            If SubModel.IndexOf(",") <> -1 Then
                                SubModel = SubModel.Substring(0, SubModel.IndexOf(",")).Trim.ToUpper
                            End If
                            Header = Header.Substring(0, Header.IndexOf(",")).Trim.ToUpper
                        Else
                            Header = Header.Trim.ToUpper
                            SubModel = ""
                        End If
                        If FormOutput = True Then
                            Status.Panels(0).Text = "Processing " & Header & IIf(SubModel = "", "", "," & SubModel).ToString
                        End If

                    ElseIf Header = "REGISTER DATA" Then

                        ' For example, "int: NX = 5 $ count" loses everything from "$", is
                        ' upper-cased and trimmed, loses "INT:", and stores label "NX" with value
                        ' "5".
                        If InputStr.IndexOf("$") <> -1 Then InputStr = InputStr.Substring(0, InputStr.IndexOf("$"))
                        InputStr = InputStr.ToUpper.Trim
                        If InputStr.Length >= 4 AndAlso InputStr.Substring(0, 4) = "INT:" Then InputStr = InputStr.Substring(4).Trim
                        If InputStr.IndexOf("=") <> -1 Then
                            RegisterLabel(TotalRegisters) = InputStr.Substring(0, InputStr.IndexOf("=")).Trim
                            RegisterValue(TotalRegisters) = InputStr.Substring(InputStr.IndexOf("=") + 1).Trim
                            TotalRegisters += 1
                            ' The arrays start with slots 0 to 1000. When the 1001st register is
                            ' stored, TotalRegisters becomes 1001, which exceeds the bound, and
                            ' both arrays grow to 0 to 2001 with their contents kept.
                            If TotalRegisters > RegisterLabel.GetUpperBound(0) Then
                                ReDim Preserve RegisterLabel(0 To TotalRegisters + 1000)
                                ReDim Preserve RegisterValue(0 To TotalRegisters + 1000)
                            End If
                        Else
                            MsgBox("InputStr " & InputStr & vbCrLf & "Could not be processed since it does not contain an ""=""")
                        End If
                    End If
                    ' Any other line clears ReadStr, so comment text only ever belongs to the
                    ' single line that follows it.
                    ReadStr = ""
                End If

            End If
NEXT_FILE_LINE:
        Loop
        fstream.Close()
        ' The arrays are trimmed to exactly the filled slots. With no registers they become empty
        ' (0 To -1), and the sort is skipped.
        ReDim Preserve RegisterLabel(0 To TotalRegisters - 1)
        ReDim Preserve RegisterValue(0 To TotalRegisters - 1)
        If TotalRegisters > 0 Then
            ' The second pass substitutes registers by walking these arrays in index order, so the
            ' order left by this sort is the order of substitution.
            QuickSort(RegisterLabel, 0, TotalRegisters - 1, , , RegisterValue)
        End If


        '********************************************************************************************************************************
        '********************************************************************************************************************************
        '                                    Below is the code for reading the actual model data.
        '********************************************************************************************************************************
        '********************************************************************************************************************************


        fstream = OpenStreamReader(FSO.GetParentFolderName(FileName) & "\" & FSO.GetBaseName(FileName) & "_Expanded.tmp", True, True, True)

        ' The second pass restarts at the top of the same temporary file. These settings are
        ' assigned again with the same values as before.
        Select Case FileType
            Case "SINDA85"
                CardLayout = "HEADER"
                CommentSymbol = "C"
                HeaderSymbol = "*"
            Case "SINDA/G"
                CardLayout = "       BCD 3"
                CommentSymbol = "C"
                HeaderSymbol = "*"
            Case "TAK"
                CardLayout = "HEADER"
                CommentSymbol = "C"
                HeaderSymbol = ""
        End Select


        ReadStr = ""
        ' Clearing Header keeps the last block from the first pass from carrying over into the
        ' start of the second.
        Header = ""

        Do
            InputStr = fstream.ReadLine
            If IsNothing(InputStr) = True Then Exit Do
            If InputStr.IndexOf(vbTab) <> -1 Then ReplaceString(InputStr, vbTab, "")   'Remove Tabs

            If InputStr.Trim = "" Then                                      ' Blank Line
                'Do Nothing

            ElseIf InputStr.ToUpper.Substring(0, 1) = CommentSymbol Then    ' Comment Line
                If ReadStr.Length < 1024 Then 'If the current comment does not make this too long
                    If InputStr.Trim.ToUpper <> CommentSymbol Then 'If the line is not merely the comment char
                        ReadStr &= IIf(ReadStr = "", "", "|").ToString & InputStr.Substring(1).Trim
                    End If
                End If

            ElseIf HeaderSymbol <> "" AndAlso InputStr.ToUpper.Substring(0, 1) = HeaderSymbol Then
                If ReadStr.Length < 1024 Then 'If the current comment does not make this too long
                    If InputStr.Trim.ToUpper <> HeaderSymbol Then
                        ReadStr &= IIf(ReadStr = "", "", "|").ToString & InputStr.Substring(1).Trim
                    End If
                End If


            Else


                If InputStr.ToUpper.Trim Like "$*" Then 'Nope, a comment
                    InputStr = ""
                ElseIf InputStr.Trim.ToUpper Like "FAC*" Then 'Nope, A INCLUDE
                    GoTo NEXT_FILE_LINE2
                ElseIf FileType = "SINDA85" And InputStr.ToUpper.Trim Like "PSTOP" Then 'Nope, A Pstop
                    GoTo NEXT_FILE_LINE2
                ElseIf FileType = "SINDA85" And InputStr.ToUpper.Trim Like "PSTART" Then 'Nope, A Pstart
                    GoTo NEXT_FILE_LINE2

                ElseIf FileType = "SINDA/G" And InputStr.ToUpper Like "       REM*" Then 'Nope, a Remark
                    GoTo NEXT_FILE_LINE2
                ElseIf FileType = "SINDA/G" And InputStr.ToUpper Like "       END*" Then 'Nope, an END statement
                    Header = ""
                    ReadStr = ""
                Else
                    If InputStr.ToUpper Like CardLayout & "*" Then
                        Header = InputStr.Substring(CardLayout.Length)
                        If Header.IndexOf(",") <> -1 Then
                            SubModel = Header.Substring(Header.IndexOf(",") + 1).Trim.ToUpper
                            If SubModel.IndexOf(",") <> -1 Then
                                SubModel = SubModel.Substring(0, SubModel.IndexOf(",")).Trim.ToUpper
                            End If
                            Header = Header.Substring(0, Header.IndexOf(",")).Trim.ToUpper
                        Else
                            Header = Header.Trim.ToUpper
                            SubModel = ""
                        End If
                        If FormOutput = True Then
                            Status.Panels(0).Text = "Processing " & Header & IIf(SubModel = "", "", "," & SubModel).ToString
                        End If

                    ElseIf Header = "NODE DATA" And ReadNodes = True Then
                        ' Substitution repeats until the line stops changing. For example, with
                        ' registers A = B*2 and B = 3, a line using A becomes B*2 and then 3*2.
                        InputStr = InsertRegisterValues(InputStr, RegisterLabel, RegisterValue, TotalRegisters)
                        ' Lines whose first three trimmed characters are GEN, SIM, SPM, DIM or DPM
                        ' get one further single pass of ReplaceRegister over every register.
                        If InputStr.Trim.ToUpper.Substring(0, 3) = "GEN" Or InputStr.Trim.ToUpper.Substring(0, 3) = "SIM" Or InputStr.Trim.ToUpper.Substring(0, 3) = "SPM" Or InputStr.Trim.ToUpper.Substring(0, 3) = "DIM" Or InputStr.Trim.ToUpper.Substring(0, 3) = "DPM" Then
                            For i = 0 To TotalRegisters - 1 'Replace Registers with values
                                InputStr = ReplaceRegister(InputStr, RegisterLabel(i), RegisterValue(i))
                            Next
                        End If

                        ' GetNode is given the open stream as well as the line, along with the
                        ' submodel and the collected comment. ReadStr is cleared once it returns.
                        GetNode(InputStr, fstream, SubModel, ReadStr)


                    ElseIf Header = "CONDUCTOR DATA" And ReadConductors = True Then
                        InputStr = InsertRegisterValues(InputStr, RegisterLabel, RegisterValue, TotalRegisters)
                        If InputStr.Trim.ToUpper.Substring(0, 3) = "GEN" Or InputStr.Trim.ToUpper.Substring(0, 3) = "SIM" Or InputStr.Trim.ToUpper.Substring(0, 3) = "SPM" Or InputStr.Trim.ToUpper.Substring(0, 3) = "DIM" Or InputStr.Trim.ToUpper.Substring(0, 3) = "DPM" Then
                            For i = 0 To TotalRegisters - 1 'Replace Registers with values
                                InputStr = ReplaceRegister(InputStr, RegisterLabel(i), RegisterValue(i))
                            Next
                        End If

                        ' The test is done before the conductor is added, so a collection runs
                        ' when the count is 0, 200000, 400000 and so on.
                        If Me.tmmConductors.Count Mod 200000 = 0 Then
                            System.GC.Collect()
                        End If
                        GetConductor(InputStr, fstream, SubModel, ReadStr)
                        If FormOutput = True Then
                            ' The panel still holds header text such as "Processing CONDUCTOR
                            ' DATA", so it is reset to "0" before being compared numerically.
                            If IsNumeric(Status.Panels(0).Text) = False Then Status.Panels(0).Text = "0"
                            ' The count is shown again only when it passes the displayed number by
                            ' more than 19. For example, with "40" shown, a count of 60 exceeds 59
                            ' and updates the panel to "60", so the panel changes about every 20
                            ' conductors.
                            If Me.tmmConductors.Count > CInt(Status.Panels(0).Text) + 19 Then
                                If FormOutput = True Then Status.Panels(0).Text = Me.tmmConductors.Count.ToString : Status.Refresh()
                            End If
                        End If

                    End If
                    ReadStr = ""
                End If
NEXT_FILE_LINE2:
            End If

        Loop
        fstream.Close()
        ' The expanded copy is needed only during reading and is deleted once both passes are
        ' done.
        Kill(FSO.GetParentFolderName(FileName) & "\" & FSO.GetBaseName(FileName) & "_Expanded.tmp")

        If FormOutput = True Then
            Status.Panels(0).Text = ""
        End If
        Exit Sub

ErrorHandler:
        ' On any error the stream is closed and the temporary file removed. The message then
        ' reports the last line, block and submodel reached.
        If Not fstream Is Nothing Then fstream.Close()
        If FSO.FileExists(FSO.GetParentFolderName(FileName) & "\" & FSO.GetBaseName(FileName) & "_Expanded.tmp") Then Kill(FSO.GetParentFolderName(FileName) & "\" & FSO.GetBaseName(FileName) & "_Expanded.tmp")
        MsgBox("Error reading thermal model: " & FSO.GetBaseName(FileName) & vbCrLf & "Last known InputStr was: " & vbCrLf & InputStr & vbCrLf & "Last known Header was: " & Header & vbCrLf & "Last known Submodel (if any) was: " & SubModel)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Replaces the first Count registers in Line by their values until no register is left.
    ''' Registers are replaced only where they stand between tokens, so register N leaves GEN and
    ''' AI11 as they are.
    ''' </summary>
    Private Function InsertRegisterValues(ByVal Line As String, ByVal Labels() As String, ByVal Values() As String, ByVal Count As Integer) As String
        ' Changed records whether any register altered Line during the current pass over all Count
        ' registers.
        Dim Changed As Boolean
        Dim Replaced As String
        ' Each pass applies every register in array order. Repeating the passes lets a register
        ' whose value names another register be resolved, until a full pass leaves Line unchanged.
        Do
            Changed = False
            For i As Integer = 0 To Count - 1
                Replaced = ReplaceRegister(Line, Labels(i), Values(i))
                If Replaced <> Line Then
                    Line = Replaced
                    Changed = True
                End If
            Next
        Loop While Changed
        Return Line
    End Function
#End Region

End Class
