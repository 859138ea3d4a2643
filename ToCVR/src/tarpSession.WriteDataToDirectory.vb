' Writes the header row of a dataset's time-step table into the file TS1.txt in a chosen
' directory, which defaults to a folder named after the source file. It settles the filter
' settings, opens the writer, and for non-transposed output builds one comma-separated line: a
' label, then one column per selected time step. When there are more selected steps than columns
' allowed, it truncates the selection in place by clearing OutputTimeStepsBool and clamping the
' filtered cycle and steady-state indices, so later code sees the reduced set.
Option Explicit Off

Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.IO
Partial Public Class tarpSession
    Inherits System.Windows.Forms.Control

    Partial Class tarpDataSetCollection
        Inherits System.Collections.CollectionBase


        Partial Class tarpDataSet
            ''' <summary>
            ''' When True, each stage of WriteDataToDirectory reports a timestamped progress message
            ''' in a message box.
            ''' </summary>
            Public DebugDataset As Boolean
            ''' <summary>
            ''' Only the element (0, ConvertTimeFrom, ConvertTimeTo, 0) is read here, as the
            ''' time-unit multiplier put into header formulas.
            ''' </summary>
            Public ConversionArray(,,,) As Single


            ''' <summary>
            ''' DirectoryName is ByRef, so a caller passing an empty string gets back the default
            ''' directory that was actually used.
            ''' </summary>
            Public Sub WriteDataToDirectory(Optional ByRef DirectoryName As String = "")
                Dim Message As String
                Dim fso As New Common.FSO2
                Dim FileNo As Integer
                Dim f(0) As System.IO.StreamWriter
                Dim FileNameVariable As String
                Dim NoColumns As Integer
                Dim NodalRows As Integer
                Dim i As Integer
                Dim j As Long
                Dim Row3 As String

                Message = Format(Now, "hh:mm:ss") & ": Defining file to write data"
                If DebugDataset Then MsgBox(Message)

                If DirectoryName = "" Then
                    MsgBox("DirectoryName " & DirectoryName & " not specified..defaulting to directory for source file.")
                    ' For a source file C:\data\run1.csv this becomes C:\data\run1\, a folder next
                    ' to the file named after its base name.
                    DirectoryName = fso.GetParentFolderName(SourceFile) & "\" & fso.GetBaseName(SourceFile) & "\"
                End If

                Message = Format(Now, "hh:mm:ss") & ": Calling GetCSVData"
                If DebugDataset Then MsgBox(Message)

                Message = Format(Now, "hh:mm:ss") & ": Storing Data Filtering Criteria"
                If DebugDataset Then MsgBox(Message)
                Dim Range As New Common.NodeRange
                ' Filtering is switched off rather than left on with blank criteria, so later code
                ' never sees FilterOutput True with nothing to filter by.
                If FilterOutput Then
                    If FilterCriteria.Trim = "" Then
                        MsgBox("No Filter Criteria specified for filtered output.  Resetting FilterOutput to False")
                        FilterOutput = False
                    Else
                        Range.StoreRange(FilterCriteria, Nothing)
                    End If
                End If

                FileNameVariable = System.IO.Path.Combine(DirectoryName, "TS1.txt")

                Message = Format(Now, "hh:mm:ss") & ": Opening TextStream"
                If DebugDataset Then MsgBox(Message)

                'Open the StreamWriter
                Try
                    ' If the file cannot be opened, the user is told and the method returns before
                    ' anything is written.
                    f(0) = tarpSession.OpenStreamWriter(FileNameVariable, True, True, True)
                Catch ex As Exception
                    MsgBox("Filename " & FileNameVariable & " could not be accessed.  Please make sure it is not in use")
                    Exit Sub
                End Try

                Message = Format(Now, "hh:mm:ss") & ": TextStream Opened"
                If DebugDataset Then MsgBox(Message)

                ' Transposed output writes no header row here; the file is only opened and closed.
                If TransposeOutput Then

                Else
                    Message = Format(Now, "hh:mm:ss") & ": Output is not transposed"
                    If DebugDataset Then MsgBox(Message)

                    ' A parameter starting with "G" labels its rows by conductor ("Cond#"); every
                    ' other parameter labels them by node ("Node#").
                    If Me.SourceParameter.Substring(0, 1) <> "G" Then
                        Row3 = "Node#"
                    Else
                        Row3 = "Cond#"
                    End If

                    Dim LastNewHeader As String

                    ' NoOutputTimeSteps is reset and recounted, so afterwards it holds exactly the
                    ' number of time-step columns in the header.
                    NoOutputTimeSteps = 0
                    Dim LoopVariable As Integer = 0
                    ' i is the time-column limit of WriteDataToCSVFile's standard output: 253 - 1,
                    ' less one for each summary column.
                    i = 253 - 1 - {IncludeMin, IncludeAvg, IncludeMax, IncludeTimeMin, IncludeTimeMax, IncludeDelta}.Count(Function(b) b)

                    For LoopVariable = 0 To NoTimesteps - 1
                        'Ensure that OutputTimeSteps(LoopVariable) = True before outputting the data
                        If Me.OutputTimeStepsBool(LoopVariable) Then
                            ' The limit is hit when an extra selected step arrives after i columns
                            ' are already used. With IncludeMin and IncludeMax set, i = 250, so
                            ' the 251st selected step triggers truncation.
                            If NoOutputTimeSteps = i Then
                                MsgBox("More Timesteps were found (" & NoTimesteps & ") than can be output (" & i & ") for " & SheetName & vbCrLf & "The data will be truncated in the ouptut" & vbCrLf & vbCrLf & "Solution Options:" & vbCrLf & "  1. Transpose the output" & vbCrLf & "  2. Only output selected Timesteps" & vbCrLf & "  3. Do not output Min, Avg, Max, etc if only a few more columns are needed" & vbCrLf & "  4. Adjust the number of Group related columns output under Tools-Preferences Groups Tab")
                                ' The filtered indices are clamped to the last kept column, i - 1,
                                ' so they never point past the truncated output.
                                If LastCycleStartFiltered >= i Then LastCycleStartFiltered = i - 1
                                If LastCycleEndFiltered >= i Then LastCycleEndFiltered = i - 1
                                If SSIndexFiltered >= i Then SSIndexFiltered = i - 1

                                ' Clearing the flags from this step onward changes the dataset's
                                ' selection permanently, not just this file.
                                For j = LoopVariable To NoTimesteps - 1
                                    OutputTimeStepsBool(j) = False
                                Next
                                Exit For
                            Else
                                'Then we are outputting TimeSteps that need to be converted ..at least check to see if convert and TimeStep value is numeric
                                If ConvertTimeFrom = ConvertTimeTo Or Not Common.IsNumericPlus(TimeSteps(LoopVariable)) Then
                                    ' Time steps are written as-is when no unit conversion is
                                    ' requested or when the value is not numeric.
                                    Row3 = Row3 & "," & TimeSteps(LoopVariable)
                                Else
                                    ' This writes a spreadsheet formula instead of a number. For
                                    ' example, step 3600 with a factor of 2 gives ",=3600 * 2".
                                    Row3 = Row3 & ",=" & TimeSteps(LoopVariable) & " * " & ConversionArray(0, ConvertTimeFrom, ConvertTimeTo, 0)
                                End If
                                NoOutputTimeSteps = NoOutputTimeSteps + 1
                            End If
                        End If
                    Next LoopVariable '  For LoopVariable = 0 To NoTimesteps - 1
                    ' The header is written only on the non-transposed path, and only if the
                    ' writer was created.
                    If Not IsNothing(f(0)) Then f(0).WriteLine(Row3)
                End If 'If Transpose = True Then Else
                If Not IsNothing(f(0)) Then f(0).Close()


            End Sub

        End Class 'Public Class tarpDataSet

    End Class 'Partial Class tarpDataSetCollection

End Class 'Partial Public Class tarpSession
