' Prepares a thermal model's input deck for later processing. One routine prunes the conductor
' list to those whose keys appear in a supplied list, trying each conductor number with and
' without its sign, prefixed by its submodel name when it has one. The other flattens a deck into
' one output file by replacing each include-style statement with the named file's lines,
' recursively. It does this through a stack of open readers that all feed a single writer. It
' reads the shared SessionFilename and FileType settings, and on error sets
' ToCVR.ErrorEncountered.
Option Strict Off
Imports System.IO
Imports ToCVR.tarpSession

Partial Public Class ThermalModel

#Region " Input Deck Preprocessing "
    ''' <summary>
    ''' Walks tmmConductors from last to first so RemoveAt never shifts an entry not yet visited. A
    ''' list whose upper bound is 0 (exactly one entry) keeps every conductor. Any other list,
    ''' including an empty one with upper bound -1, removes each conductor whose key BinarySearch
    ''' does not find (returns -1). CompareOptions.Binary makes the match exact and case-sensitive.
    ''' </summary>
    Public Sub CompressSubNetwork(ByVal CondsToOutput() As String)
        'Remove all submodel conductors except for those which are connected to the main network
        Dim NameToMatch As String
        Dim ContinueLoop As Boolean
        Dim cndx As Integer
        For cndx = tmmConductors.Count - 1 To 0 Step -1
            If CondsToOutput.GetUpperBound(0) <> 0 Then
                ' Top-level conductors are keyed by number alone: CondNo -5 tries "-5", then "5".
                If tmmConductors(cndx).Submodel.Trim = "" Then
                    'continue if either the con number or conductor absolute value is present in the list
                    NameToMatch = tmmConductors(cndx).CondNo.ToString
                    If BinarySearch(NameToMatch, CondsToOutput, CompareOptions.Binary, -1, 0) <> -1 Then
                        ContinueLoop = True
                    Else
                        NameToMatch = Math.Abs(tmmConductors(cndx).CondNo).ToString
                        If BinarySearch(NameToMatch, CondsToOutput, CompareOptions.Binary, -1, 0) <> -1 Then
                            ContinueLoop = True
                        Else
                            ContinueLoop = False
                        End If
                    End If
                Else
                    'use the submodel name + con number or submodel name + abs value condno to decide whether to keep it
                    NameToMatch = tmmConductors(cndx).Submodel & tmmConductors(cndx).CondNo
                    If BinarySearch(NameToMatch, CondsToOutput, CompareOptions.Binary, -1, 0) <> -1 Then
                        ContinueLoop = True
                    Else
                        ' Submodel name and number are joined with no separator: submodel "PANEL"
                        ' with CondNo -12 tries "PANEL-12", then "PANEL12".
                        NameToMatch = tmmConductors(cndx).Submodel & Math.Abs(tmmConductors(cndx).CondNo)
                        If BinarySearch(NameToMatch, CondsToOutput, CompareOptions.Binary, -1, 0) <> -1 Then
                            ContinueLoop = True
                        Else
                            ContinueLoop = False
                        End If
                    End If
                End If
            Else
                ContinueLoop = True
            End If
            If Not ContinueLoop Then tmmConductors.RemoveAt(cndx)
        Next
    End Sub
    ''' <summary>
    ''' streaminparray is a stack indexed by InputStreamIndex. An include pushes a reader; end of
    ''' file pops it, and reading resumes in the parent after the include line. If InputFile does
    ''' not exist, the sub returns without creating OutputFile.
    ''' </summary>
    Public Sub ExpandIncludes(ByVal InputFile As String, ByVal OutputFile As String)
        Dim outerIncludeFile As String
        Dim Include As String
        Dim InputLine As String

        Dim CharPos As Integer
        Dim tmpstring As String
        Dim PathParts() As String
        Dim FSO As New FSO2
        ' Indices 0 to 10 allow the main file plus ten nested include levels; a deeper include
        ' raises an index error handled at ErrTrap.
        Dim streaminparray(10) As StreamReaderPlus
        Dim streamoutarray(10) As StreamWriterPlus
        'initialize the file system object with the search directories
        Const StopIdx As Byte = 0
        Const StartIdx As Byte = 0
        Dim InputStreamIndex As Byte = StartIdx
        Dim OutputStreamIndex As Byte = StartIdx
        Dim UBnd As Integer

        On Error GoTo ErrTrap

        With FSO
            ' With a session open, its folder is set on FSO as an alternate directory for the
            ' FileExists checks below.
            If SessionFilename <> "" Then
                .CheckAlternateDirectories = True
                ReDim .AlternateDirectories(0)
                .AlternateDirectories(0) = FSO.GetParentFolderName(SessionFilename)
            End If
        End With
        If Not FSO.FileExists(InputFile) Then Exit Sub
        streaminparray(InputStreamIndex) = OpenStreamReader(InputFile, True, True, True)
        streamoutarray(OutputStreamIndex) = OpenStreamWriter(OutputFile, True, True)
        Dim StartLine As Long
        Dim StopLine As Long
        ' For each include level: the lines read so far and the range its statement gave.
        Dim LineNo(10), FirstLine(10), LastLine(10) As Long
        While True
            '"Line" is the current line of the
            '"include file".  We will replace
            '"any include lines encountered.
            InputLine = streaminparray(InputStreamIndex).ReadLine
            ' An include with a range gives only its lines StartLine to StopLine.
            If InputStreamIndex > 0 Then
                LineNo(InputStreamIndex) += 1
                If LastLine(InputStreamIndex) > 0 And LineNo(InputStreamIndex) > LastLine(InputStreamIndex) Then InputLine = Nothing
                If Not IsNothing(InputLine) And LineNo(InputStreamIndex) < FirstLine(InputStreamIndex) Then Continue While
            End If
            ' Popping a level leaves InputLine as Nothing, so nothing is written on this pass.
            If IsNothing(InputLine) Then
                If InputStreamIndex = 0 Then
                    Exit While
                Else
                    streaminparray(InputStreamIndex).Close()
                    InputStreamIndex -= 1
                End If
            Else
                InputLine = InputLine.Replace(ControlChars.Tab, "       ")
                ' A line whose trimmed text ends in a backslash continues on the next line. The
                ' backslash is dropped and the next line from the same reader is appended,
                ' repeating while the result still ends in one. Lines appended this way are not
                ' counted in LineNo.
                While (InputLine.Trim Like "*\")
                    InputLine = InputLine.TrimEnd()
                    If Not IsNothing(InputLine) Then
                        InputLine = InputLine.Substring(0, Len(InputLine) - 1) & streaminparray(InputStreamIndex).ReadLine()
                    Else
                        MsgBox("Error in ThermalModel.ExpandIncludes.  Unable to process line " & ControlChars.NewLine & InputLine)
                        Debugger.Break()
                    End If
                End While
            End If
            If Not IsNothing(InputLine) Then
                If InputLine.ToUpper.Trim Like "INCLUDE*" Or InputLine.ToUpper.Trim Like "INSERT*" Or InputLine.ToUpper.Trim Like "$ADD*" Or InputLine.ToUpper.Trim Like "$INCLUDE*" Then
                    InputLine = InputLine.Trim
                    ' Cutting at a dollar sign past position 0 removes a trailing remark and also
                    ' drops the first character. That is harmless, because the name is taken after
                    ' the first space: "$INCLUDE deck.inp $ note" becomes "INCLUDE deck.inp".
                    If InputLine.IndexOf("$", 1) <> -1 Then InputLine = InputLine.Substring(1, InputLine.IndexOf("$", 1) - 1)
                    InputLine = InputLine.Trim
                    outerIncludeFile = InputLine.Substring(InputLine.IndexOf(" ") + 1).Trim
                    ' A leading .\ or ./ is replaced by InputFile's folder, keeping the separator:
                    ' ".\sub.inp" under "C:\deck" gives "C:\deck\sub.inp".
                    If outerIncludeFile Like "[.]\*" Or _
                       outerIncludeFile Like "[.]/*" Then
                        outerIncludeFile = FSO.GetParentFolderName(InputFile) & outerIncludeFile.Substring(1)
                    End If
                    outerIncludeFile = outerIncludeFile.Replace("/", "\")
                    StartLine = 0
                    StopLine = 0
                    If FileType = "SINDA85" And outerIncludeFile.LastIndexOf(",") <> -1 Then
                        Include = outerIncludeFile.Substring(outerIncludeFile.LastIndexOf(",") + 1).Trim
                        outerIncludeFile = outerIncludeFile.Substring(0, outerIncludeFile.LastIndexOf(","))
                        If Include.IndexOf(":") = -1 Then
                            StartLine = 1
                            If IsNumericPlus(Include) Then
                                StopLine = CLng(Include)
                            Else
                                outerIncludeFile &= "," & Include
                            End If
                        Else
                            tmpstring = Include.Substring(0, Include.LastIndexOf(":")).Trim
                            If IsNumericPlus(tmpstring) Then
                                StartLine = CLng(tmpstring)
                            Else
                                MsgBox("Unable to parse Include string " & ControlChars.NewLine & InputLine)
                            End If
                            tmpstring = Include.Substring(Include.LastIndexOf(":") + 1).Trim
                            If IsNumericPlus(tmpstring) Then
                                StopLine = CLng(tmpstring)
                            Else
                                MsgBox("Unable to parse Include string " & ControlChars.NewLine & InputLine)
                            End If
                        End If
                    ElseIf FileType = "SINDA/G" And outerIncludeFile.LastIndexOf(" ") <> -1 Then 'SINDA/G
                        tmpstring = outerIncludeFile.Substring(outerIncludeFile.IndexOf(" ") + 1).Trim
                        outerIncludeFile = outerIncludeFile.Substring(0, outerIncludeFile.IndexOf(" ")).Trim
                        If tmpstring.IndexOf(" ") = -1 Then
                            StartLine = 1
                            StopLine = CLng(tmpstring)
                        Else
                            StartLine = CLng(tmpstring.Substring(0, tmpstring.IndexOf(" ")))
                            StopLine = CLng(tmpstring.Substring(tmpstring.IndexOf(" ") + 1))
                        End If
                    End If
                    ' The range is stored in the next level's slot before the file is located.
                    ' Resetting LineNo keeps a reused slot from carrying an older count.
                    LineNo(InputStreamIndex + 1) = 0 : FirstLine(InputStreamIndex + 1) = StartLine : LastLine(InputStreamIndex + 1) = StopLine
                    ' Lookup order is the name as given, then InputFile's folder joined directly,
                    ' then joined with a backslash, then a ..\ path. The first match becomes the
                    ' current reader.
                    If FSO.FileExists(outerIncludeFile) Then
                        InputStreamIndex += 1
                        streaminparray(InputStreamIndex) = OpenStreamReader(outerIncludeFile, True, True, True)
                    Else
                        If FSO.FileExists(FSO.GetParentFolderName(InputFile) & outerIncludeFile) Then
                            InputStreamIndex += 1
                            streaminparray(InputStreamIndex) = OpenStreamReader(FSO.GetParentFolderName(InputFile) & outerIncludeFile, True, True, True)
                        Else
                            If FSO.FileExists(FSO.GetParentFolderName(InputFile) & "\" & outerIncludeFile) Then
                                InputStreamIndex += 1
                                streaminparray(InputStreamIndex) = OpenStreamReader(FSO.GetParentFolderName(InputFile) & "\" & outerIncludeFile, True, True, True)
                            Else
                                ' Each leading ..\ strips three characters from the name and drops
                                ' one folder level from the parts of InputFile's folder. The
                                ' remaining parts are rejoined with backslashes.
                                If outerIncludeFile Like "[.][.]\*" Then
                                    PathParts = ParseString(FSO.GetParentFolderName(InputFile), "\", UBnd, True)
                                    While outerIncludeFile Like "[.][.]\*"
                                        If UBnd < 0 Then Exit While
                                        PathParts(UBnd - 1) = ""
                                        UBnd -= 1
                                        outerIncludeFile = outerIncludeFile.Substring(3)
                                    End While
                                    tmpstring = ""
                                    For CharPos = 0 To UBnd
                                        tmpstring &= PathParts(CharPos) & "\"
                                    Next
                                    outerIncludeFile = tmpstring & outerIncludeFile
                                    InputStreamIndex += 1
                                    streaminparray(InputStreamIndex) = OpenStreamReader(outerIncludeFile, True, True, True)
                                Else
                                    ' A missing file is reported, its include line is left out of
                                    ' the output, and copying continues.
                                    MsgBox("Include File " & outerIncludeFile & " not found")
                                    Debugger.Break()
                                End If
                            End If
                        End If
                    End If
                Else
                    If Not IsNothing(InputLine) Then
                        ' Every output line goes to the writer at index 0, whatever the include
                        ' depth.
                        streamoutarray(OutputStreamIndex).WriteLine(InputLine)
                    End If
                End If
            End If
        End While
        ' When the main file ends, every include reader should already have been popped, leaving
        ' both indices at zero.
        If InputStreamIndex <> StopIdx Then
            MsgBox("Stream Input Index is not Zero at end of all files")
            Debugger.Break()
        End If
        If OutputStreamIndex <> StopIdx Then
            MsgBox("Stream Output Index is not Zero at end of all files")
            Debugger.Break()
        End If
        streaminparray(0).Close()
        streamoutarray(0).Close()
        Exit Sub
' Reports the error with the last line read, logs it when a log stream is open, and sets
' ToCVR.ErrorEncountered. It then closes every reader still on the stack and the writer.
ErrTrap:
        MsgBox("Error in ThermalModel.ExpandIncludes.  Last line processed was " & ControlChars.NewLine & InputLine & ControlChars.NewLine & Err.Description & ControlChars.NewLine & "at line number " & Err.Erl)
        If Not IsNothing(ToCVR.LogStream) Then
            ToCVR.LogStream.WriteLine("Error in ThermalModel.ExpandIncludes.  Last line processed was " & ControlChars.NewLine & InputLine & ControlChars.NewLine & Err.Description & ControlChars.NewLine & "at line number " & Err.Erl)
        End If
        ToCVR.ErrorEncountered = True
        For CharPos = 0 To InputStreamIndex
            If Not IsNothing(streaminparray(CharPos)) Then streaminparray(CharPos).Close()
        Next
        If Not IsNothing(streamoutarray(OutputStreamIndex)) Then streamoutarray(OutputStreamIndex).Close()
    End Sub
#End Region

End Class
