' Reads one dataset's settings from a session text stream, and makes a copy of a dataset.
' ReadFromSession takes lines of the form "name = value" and stores each recognised value on the
' matching member. It turns "Output Timesteps" into either an output/skip interval pair or an
' array of per-timestep flags. Clone copies the listed settings and both timestep arrays into a
' new tarpDataSet. The nested class groups a few calculation arguments with the dataset they apply
' to.
Imports System.IO
Imports VB = Microsoft.VisualBasic

Partial Public Class tarpSession
    Inherits Control


    Partial Public Class tarpDataSetCollection
        Inherits CollectionBase

        'Individual datasets are contained within this collection class
        '--------------------------------------------------------------------------
        Partial Public Class tarpDataSet
            Public UseFormulaForConversion As Boolean 'Flag to denote use of formula to denote param1 and/or param2 indicies
            ''' <summary>
            ''' Set by ReadFromSession from "Output Timesteps": 1 for "All", or the first number of
            ''' a "(a,b)" value.
            ''' </summary>
            Public TimestepOutputInterval As Integer 'Interval in which timesteps should be output
            Public TimestepSkipInterval As Integer 'Interval on which the time steps should be skipped before output

            ''' <summary>
            ''' The stream must already be at this dataset's first setting line. Reading stops at
            ''' the end of the stream or at the first line without "=". That line has already been
            ''' consumed, so the caller's next ReadLine starts after it.
            ''' </summary>
            Public Sub ReadFromSession(ByRef SessionTextStream As StreamReaderPlus)
                'TarpSession validity check
                If IsNothing(SessionTextStream) Then
                    ' The dataset is left unchanged when there is no stream.
                    MsgBox("Session Text Stream is not valid.  Exiting")
                    Exit Sub
                End If
                Dim Line As String 'Input line
                Dim Parameter As String 'Parameter name
                Dim Value As String 'Parameter value
                Dim TimeStepFlags() As Boolean 'Timestep output flags read from the session

                ' Timestamped progress messages appear only when DebugDataset is set.
                Dim AdHocStatusMessage As String = (Format$(Now, "hh:mm:ss") & ": " & "Beginning DataSet input from TextStream")
                If DebugDataset Then MsgBox(AdHocStatusMessage)

                While True
                    Line = SessionTextStream.ReadLine
                    If IsNothing(Line) Then Exit While
                    ' A line with no "=" ends this dataset's block.
                    If Line.IndexOf("=") = -1 Then Exit While
                    Parameter = Line.Substring(0, Line.IndexOf("=")).Trim
                    ' A line ending in "=" gives an empty value, and the check below skips it.
                    If Line.Trim Like "*=" Then
                        Value = ""
                    Else
                        Value = Line.Substring(Line.IndexOf("=") + 1).Trim
                    End If
                    ' Empty values leave the member with whatever value it already had.
                    If Value = "" Then Continue While
                    Select Case Parameter
                        Case "File"
                            Me.SourceFile = Value
                        Case "Format"
                            Me.SourceFormat = Value
                        Case "Parameter"
                            Me.SourceParameter = Value
                        Case "SheetName"
                            Me.SheetName = Value
                        Case "Convert Time From"
                            ' The text is converted with CInt and then narrowed to Short. Text
                            ' that is not a number, or a number outside the Short range, raises an
                            ' exception. This ends the read part-way through the block.
                            Me.ConvertTimeFrom = CType(CInt(Value), Short)
                        Case "Convert Param1 From"
                            Me.ConvertParam1From = CType(CInt(Value), Short)
                        Case "Convert Param2 From"
                            Me.ConvertParam2From = CType(CInt(Value), Short)
                        Case "Convert Time To"
                            Me.ConvertTimeTo = CType(CInt(Value), Short)
                        Case "Convert Param1 To"
                            Me.ConvertParam1To = CType(CInt(Value), Short)
                        Case "Convert Param2 To"
                            Me.ConvertParam2To = CType(CInt(Value), Short)
                        Case "Transpose"
                            ' Text that cannot be read as a Boolean raises an exception here and
                            ' in the other Boolean settings.
                            Me.TransposeOutput = CType(Value, Boolean)
                        Case "Filter"
                            Me.FilterOutput = CType(Value, Boolean)
                        Case "FilterCriteria"
                            Me.FilterCriteria = Value
                        Case "ReferencedNodes"
                            Me.ReferencedNodesOnly = CType(Value, Boolean)
                        Case "IncludeMin"
                            Me.IncludeMin = CType(Value, Boolean)
                        Case "IncludeAvg"
                            Me.IncludeAvg = CType(Value, Boolean)
                        Case "IncludeMax"
                            Me.IncludeMax = CType(Value, Boolean)
                        Case "IncludeTimeMin"
                            Me.IncludeTimeMin = CType(Value, Boolean)
                        Case "IncludeTimeMax"
                            Me.IncludeTimeMax = CType(Value, Boolean)
                        Case "IncludeDelta"
                            Me.IncludeDelta = CType(Value, Boolean)
                        Case "SS Timestep Index"
                            Me.SSIndex = CType(Value, Integer)
                        Case "TR Timestep Start Index"
                            Me.LastCycleStart = CType(Value, Integer)
                        Case "TR Timestep End Index"
                            Me.LastCycleEnd = CType(Value, Integer)
                        Case "Output Timesteps"
                            ' "All" means every timestep is output and none are skipped.
                            If Value = "All" Then
                                Me.TimestepOutputInterval = 1
                                Me.TimestepSkipInterval = 0
                            ElseIf Value.Substring(0, 1) = "(" Then
                                ' For "(10,25)" the comma is at index 3. Substring(1, 2) gives 10
                                ' as the output interval. Substring(4, 7 - 3 - 2) gives 25 as the
                                ' skip interval.
                                Me.TimestepOutputInterval = CType(Value.Substring(1, Value.IndexOf(",") - 1), Integer)
                                Me.TimestepSkipInterval = CType(Value.Substring(Value.IndexOf(",") + 1, Value.Length - Value.IndexOf(",") - 2), Integer)
                            Else
                                Dim i As Integer
                                ' Any other value is read as one character per timestep: "T" sets
                                ' the flag and every other character clears it. For example, "TFT"
                                ' gives True, False, True. The array starts as Nothing and is
                                ' sized to the length of the value.
                                ReDim Preserve TimeStepFlags(Len(Value) - 1)
                                For i = 0 To Len(Value) - 1
                                    TimeStepFlags(i) = IIf(Value.Substring(i, 1) = "T", True, False)
                                Next
                                ' The new flag array replaces the existing one, whatever length
                                ' the existing one had.
                                Me.OutputTimeStepsBool = TimeStepFlags
                            End If
                        Case Else
                            ' An unknown name is reported, and reading continues with the next
                            ' line.
                            MsgBox("Unknown parameter " & Parameter & " found.")
                    End Select
                End While
                AdHocStatusMessage = (Format$(Now, "hh:mm:ss") & ": " & "DataSet created from TextStream")
                If DebugDataset Then MsgBox(AdHocStatusMessage)
            End Sub

            Public Function Clone() As tarpDataSet
                Dim NewDataSet As New tarpDataSet
                With NewDataSet
                    .SourceFile = Me.SourceFile
                    .SourceFormat = Me.SourceFormat
                    .SourceParameter = Me.SourceParameter
                    .SheetName = Me.SheetName
                    .UseFormulaForConversion = Me.UseFormulaForConversion
                    .ConvertTimeFrom = Me.ConvertTimeFrom
                    .ConvertParam1From = Me.ConvertParam1From
                    .ConvertParam2From = Me.ConvertParam2From
                    .ConvertTimeTo = Me.ConvertTimeTo
                    .ConvertParam1To = Me.ConvertParam1To
                    .ConvertParam2To = Me.ConvertParam2To
                    .ReferencedNodesOnly = Me.ReferencedNodesOnly
                    .FilterOutput = Me.FilterOutput
                    .FilterCriteria = Me.FilterCriteria
                    .TransposeOutput = Me.TransposeOutput
                    .IncludeMin = Me.IncludeMin
                    .IncludeMax = Me.IncludeMax
                    .IncludeAvg = Me.IncludeAvg
                    .IncludeTimeMin = Me.IncludeTimeMin
                    .IncludeTimeMax = Me.IncludeTimeMax
                    .IncludeDelta = Me.IncludeDelta
                    ' The copy's arrays are sized from the source's upper bounds. Both source
                    ' arrays must exist, or GetUpperBound raises an exception.
                    ReDim .OutputTimeStepsBool(Me.OutputTimeStepsBool.GetUpperBound(0))
                    ReDim .TimeSteps(Me.TimeSteps.GetUpperBound(0))
                    ' The loop runs over the flag array's indexes. A TimeSteps entry is copied
                    ' only when its index is within both arrays, so entries past the flag array's
                    ' last index keep their default value.
                    For Index As Long = 0 To Me.OutputTimeStepsBool.GetUpperBound(0)
                        .OutputTimeStepsBool(CInt(Index)) = Me.OutputTimeStepsBool(CInt(Index))
                        If Index <= Me.TimeSteps.GetUpperBound(0) Then .TimeSteps(CInt(Index)) = Me.TimeSteps(CInt(Index))
                    Next
                End With
                Return NewDataSet
            End Function

            ''' <summary>
            ''' The only thing this does is clear IsRunning.
            ''' </summary>
            Public Sub Properties()
                IsRunning = False
            End Sub

            Partial Public Class GroupAndParamCalculationWithArguments
                Public Toffset As Single
                Public WeightingFile As String
                Public UseT4Calculation As Boolean
                ''' <summary>
                ''' This is an object reference, so assigning to it shares the dataset; Clone gives
                ''' an independent copy.
                ''' </summary>
                Public DataSet As tarpDataSet
            End Class
        End Class
    End Class
End Class
