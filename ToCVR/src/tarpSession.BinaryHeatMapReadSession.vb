' Loads one binary heat map's settings from a block of key=value lines in a session file, then, if
' the named thermal output file exists, builds a temperature data set from it. ReadFromSession
' first fills the public fields from the text stream until the stream ends or a line has no "=".
' It then scans the head of the output file for a known banner to pick a format tag and a source
' parameter. Next it calls GetCSVData with IsRunning set, and finally copies the timestep
' selection onto the data set. Any runtime error goes to a single handler that clears IsRunning
' and reports the last line read.
Imports System.IO
Imports ToCVR.Common
Imports System.Windows.Forms
Partial Public Class tarpSession
    Inherits Control
    Partial Public Class tarpBinaryHeatMapCollection
        Inherits System.Collections.CollectionBase

        Partial Public Class tarpBinaryHeatMap
            Public ObjectName As String
            Public TempFileName As String
            Public TempFormat As String
            Public HeatFileName As String
            Public HeatFormat As String
            Public CondFileName As String
            Public CondFormat As String
            Public LocalSigma As Single
            Public LocalToffset As Single
            ''' <summary>
            ''' Filled from index 1 onward and index 0 is left empty, so a list of n names gives an
            ''' array of n+1 slots; an empty value gives a single empty slot.
            ''' </summary>
            Public NodeSubNetwork() As String
            Public SubNetworkLevels As Byte
            Public BoundaryNodes() As String
            Public ReduceNetwork As Boolean
            ''' <summary>
            ''' One flag per timestep, or a single True element meaning every timestep is kept.
            ''' </summary>
            Public TimestepsToOutput() As Boolean

            ''' <summary>
            ''' Reads from the stream's current position, so the caller must have positioned it at
            ''' the first key line of this heat map's block.
            ''' </summary>
            Public Sub ReadFromSession(ByRef SessionTextStream As StreamReaderPlus)
                ' Every runtime error, including a failed number or Boolean conversion below,
                ' jumps to Err_Renamed, and the caller gets a normal return.
                On Error GoTo Err_Renamed
                Dim Burst As String
                Dim LineCount, i As Int32
                Dim TempVarPart As String
                Dim TempVarValue As String
                Dim TempArray() As String

                Do
                    Burst = SessionTextStream.ReadLine()
                    If IsNothing(Burst) = True Then
                        Exit Do
                    End If

                    ' A line without "=" marks the end of this block; that line has already been
                    ' consumed from the stream.
                    If Burst.IndexOf("=") = -1 Then Exit Do
                    ' Only the key is trimmed. The value keeps everything after the first "=",
                    ' including leading spaces and any further "=" signs.
                    TempVarPart = Trim(Burst.Substring(0, Burst.IndexOf("=")))

                    If (Burst Like "*=") Then
                        TempVarValue = ""
                    Else
                        TempVarValue = Burst.Substring(Burst.IndexOf("=") + 1)
                    End If

                    Select Case TempVarPart
                        Case "ObjectName"
                            ObjectName = TempVarValue
                        Case "NodeSubNetwork"
                            TempArray = ParseString(TempVarValue, ",", LineCount, True)
                            If TempVarValue <> "" Then
                                ' For "a,b,c" with a count of 3, the array is sized 0..3 and holds
                                ' a, b, c in slots 1 to 3.
                                ReDim NodeSubNetwork(LineCount)
                                For i = 0 To LineCount - 1
                                    NodeSubNetwork(i + 1) = TempArray(i)
                                Next i
                            Else
                                ReDim NodeSubNetwork(0)
                            End If
                        Case "SubNetworkLevels"
                            ' This is an implicit conversion to Byte. Text that is not a number
                            ' from 0 to 255 raises an error and goes to the handler.
                            SubNetworkLevels = TempVarValue
                        Case "BoundaryNodes"
                            TempArray = ParseString(TempVarValue, ",", LineCount, True)
                            If TempVarValue <> "" Then
                                ReDim BoundaryNodes(LineCount)
                                For i = 0 To LineCount - 1
                                    BoundaryNodes(i + 1) = TempArray(i)
                                Next i
                            Else
                                ReDim BoundaryNodes(0)
                            End If

                        Case "TMMInputFileName"
                            TMMInputFile = TempVarValue
                        Case "TMMOutputFileName"
                            TMMOutputFile = TempVarValue
                        Case "TMMFormat"
                            TMMFormat = TempVarValue
                        Case "TempFileName"
                            TempFileName = TempVarValue
                        Case "TempFormat"
                            TempFormat = TempVarValue
                        Case "HeatFileName"
                            HeatFileName = TempVarValue
                        Case "HeatFormat"
                            HeatFormat = TempVarValue
                        Case "CondFileName"
                            CondFileName = TempVarValue
                        Case "CondFormat"
                            CondFormat = TempVarValue
                        Case "TimeStepsToOutput"
                            ' "All" gives a single True element, which the copy step further down
                            ' treats as "keep every timestep".
                            If TempVarValue = "All" Then
                                ReDim TimestepsToOutput(0)
                                TimestepsToOutput(0) = True
                            Else
                                ' Each character maps to one timestep: "TFT" gives (True, False,
                                ' True). An empty value gives a zero-length array. A lone "T"
                                ' gives the same single True element as "All".
                                ReDim TimestepsToOutput(TempVarValue.Length - 1)
                                If TempVarValue.Length > 0 Then TimestepsToOutput(0) = False
                                For i = 0 To TempVarValue.Length - 1
                                    If TempVarValue.Substring(i, 1) = "T" Then 'Value is true
                                        TimestepsToOutput(i) = True
                                    Else 'Value is false
                                        TimestepsToOutput(i) = False
                                    End If
                                Next
                            End If
                        Case "Sigma"
                            ' Sigma and Toffset are converted to Single, so non-numeric text ends
                            ' the read through the error handler.
                            LocalSigma = TempVarValue
                        Case "Toffset"
                            LocalToffset = TempVarValue
                        Case "OnlyReduceTMMNetwork"
                            ReduceNetwork = CBool(TempVarValue)
                        Case Else
                            ' An unknown key is reported but does not stop the loop. The remaining
                            ' keys are still read.
                            MsgBox("Unknown parameter " & TempVarPart & " found.")
                    End Select
                Loop

                Dim FSO As New FSO2
                Dim TestString As String
                Dim i2 As Integer

                ' A data set is built only when the output file exists. Otherwise the method ends
                ' with the settings loaded and Temps untouched.
                If FSO.FileExists(TMMOutputFile) Then
                    Temps = New tarpDataSetCollection.tarpDataSet
                    With Temps
                        If IsNothing(TMMFormat) = False Then
                            .SourceFormat = TMMFormat
                        Else
                            .SourceFormat = ""
                        End If
                        .SourceFile = TMMOutputFile
                        .SourceParameter = "T"
                        ' The data set gets a clone of the shared tarpGroups rather than the
                        ' shared object itself.
                        .LocalGroups = tarpSession.tarpGroups.Clone
                        Dim tempParameterFileStream As StreamReader
                        tempParameterFileStream = OpenStreamReader(.SourceFile, True, True, True)
                        ' Only the first 500 lines are searched for a banner; the first line that
                        ' matches any test ends the scan.
                        For i2 = 1 To 500
                            Burst = tempParameterFileStream.ReadLine
                            If IsNothing(Burst) = True Then
                                Exit For
                            End If
                            ' TestString starts as Nothing, which Like treats as an empty string.
                            ' Each "And Not TestString Like" guard therefore passes, and the order
                            ' of these tests decides which format wins.
                            If Burst Like "*EUROPEAN  SPACE  AGENCY*" And Not TestString Like "ESA*" Then
                                TestString = "ESABLK"
                                .SourceParameter = "T"
                                Exit For
                            ElseIf Trim(Burst) Like "*'85 (SINDA '85)*" And Not TestString Like "SINDA85*" Then
                                TestString = "SINDA85"
                                .SourceParameter = "T"
                                Exit For
                            ElseIf Trim(Burst) Like "*S I N D A / F L U I N T*" And Not TestString Like "SINDA85*" Then   'assuming SINDA85 RC files
                                TestString = "SINDA85"
                                .SourceParameter = "T"
                                Exit For
                            ElseIf Trim(Burst) Like "*Cullimore and Ring Technologies, Inc.*" And Not TestString Like "SINDA85*" Then   'assuming SINDA85 RC files
                                TestString = "SINDA85"
                                .SourceParameter = "T"
                                Exit For
                            ElseIf (Burst Like "*J.D.GASKI SINDA/G*" Or Burst Like "*GASKI SINDA/G*") And Not TestString Like "SINDA/G*" Then
                                TestString = "SINDA/G"
                                .SourceParameter = "T"
                                Exit For
                            ElseIf Trim(Burst) Like "-99999*" And Not (TestString Like "TMG-T*" Or TestString Like "TMG-Q QNODEF*") Then
                                TestString = "TMG"
                                .SourceParameter = "T"
                                Exit For
                            ElseIf Trim(Burst) Like "Options for run:*" And Not (TestString Like "TMG-G*" Or TestString Like "TMG-Q REPF*") Then
                                TestString = "TMG"
                                .SourceParameter = "G"
                                Exit For
                            ElseIf Trim(Burst) Like "Thermal Analysis Kit*" And Not TestString Like "TAK-*" Then
                                TestString = "TAK"
                                .SourceParameter = "T"
                                Exit For
                            ElseIf Trim(Burst) = "C ***************** HEATRATE ARRAY DATA *****************" And Not TestString Like "TSS-*" Then 'Change TestString to help protect against multiple orientations
                                TestString = "TSS"
                                .SourceParameter = "Q"
                                Exit For
                            ElseIf Trim(Burst) Like "C SINDA/FLUINT data created with Thermal Desktop*" And Not TestString Like "DESKTOP-*" Then
                                TestString = "DESKTOP"
                                .SourceParameter = "Q"
                                Exit For
                            ElseIf i2 = 500 Then
                                MsgBox("Format could not be identified")
                            End If
                        Next
                        ' The detection reader is closed before GetCSVData opens the same file
                        ' again.
                        tempParameterFileStream.Close()


                        ' The node and timestep counts are reset so GetCSVData starts counting
                        ' from zero.
                        FileWritten = False
                        .NoNodes = 0
                        .NoTimesteps = 0

                        ' The detected format, when one is found, replaces the TMMFormat value
                        ' copied from the session above.
                        If Not IsNothing(TestString) Then .SourceFormat = TestString
                        .SheetName = "Temperatures"
                        IsRunning = True 'needed to avoid calling GetTSData when GetCSVData calls it.
                        ' NodesAndTimestepsOnly asks GetCSVData for the node and timestep layout
                        ' of the file rather than a full load. IsRunning is cleared right after
                        ' this call.
                        .GetCSVData(tarpDataSetCollection.tarpDataSet.ValidData.NodesAndTimestepsOnly, False, Nothing, Nothing, True, "")
                        IsRunning = False
                        'Determine timesteps to output during this run, so this doesn't need to be repeated on BuildCVRFileFromSession
                        If Not IsNothing(TimestepsToOutput) Then
                            ' A single True element means all timesteps, so OutputTimeStepsBool is
                            ' left as GetCSVData set it. Any other selection is copied flag for
                            ' flag, by index.
                            If Not (TimestepsToOutput.GetUpperBound(0) = 0 AndAlso TimestepsToOutput(0) = True) Then
                                ReDim .OutputTimeStepsBool(TimestepsToOutput.GetUpperBound(0))
                                For i = 0 To TimestepsToOutput.GetUpperBound(0)
                                    .OutputTimeStepsBool(i) = TimestepsToOutput(i)
                                Next i
                            End If
                        End If
                    End With
                End If

                Exit Sub
' The handler clears IsRunning so that a failure inside GetCSVData does not leave the flag set.
' The message includes the last line read from the session or the output file.
Err_Renamed:
                IsRunning = False
                MsgBox("Error occurred in tarpBinaryHeatmap.ReadFromSession" & vbCrLf & "Last line read was " & Burst & vbCrLf & Err.Description & vbCrLf & "Please contact Northwind Support at support@northwind.example")
            End Sub
        End Class

    End Class

End Class
