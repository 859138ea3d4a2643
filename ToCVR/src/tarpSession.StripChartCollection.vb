' Reads and writes chart definitions in a line-based session text format, and manages the
' session's collection of strip charts. A plot section is parsed key by key from a shared reader
' until a line without "=" or the end of the stream is reached. Parsing fills three axes and a
' series array whose slot 0 stays empty, and each Line or Marker entry applies to the series most
' recently opened by a Series entry. The strip chart collection keeps each chart paired with a
' node under "StripCharts" in the session tree view and refuses names already used by data sets,
' plots, tables, graphical tables or RadkCompares. Each strip chart can clone itself, copy from
' another chart, or write itself out as a "[StripChart]" section ended by a blank line.
Option Strict Off
Option Explicit On 

Imports System.IO

Partial Public Class tarpSession
    Inherits System.Windows.Forms.Control

    Partial Public Class tarpPlotCollection
        Inherits System.Collections.CollectionBase


        Partial Public Class tarpPlot
            ''' <summary>
            ''' Each axis starts as a fresh tarpAxis whose limits and divisions the constructor then
            ''' sets, so fields missing from a session line keep those defaults.
            ''' </summary>
            Public XAxis As New tarpAxis
            Public YAxisPrimary As New tarpAxis
            Public YAxisSecondary As New tarpAxis
            ''' <summary>
            ''' When True, ReadFromSession shows a timestamped message box as it starts and again
            ''' when it finishes.
            ''' </summary>
            Public DebugPlot As Boolean = False
            Private xlLineTypes(0, 0) As String
            Private xlColors(0, 0) As String
            Private xlWeights(0, 0) As String
            Private xlSymbols(0, 0) As String

            ''' <summary>
            ''' Consumes "key=value" lines from the caller's reader, leaving the stream just past
            ''' the line that ended the section. Any runtime error jumps to the handler, which
            ''' reports the last checkpoint and the last line read, then abandons the rest of the
            ''' section.
            ''' </summary>
            Public Sub ReadFromSession(ByRef SessionFile As StreamReaderPlus)
                On Error GoTo ReadfromSessionErr
                Dim Line As String
                Dim Index As Integer
                Dim Desc As String
                Dim Value As String
                Dim DebugLine As String

                DebugLine = Format(Now, "hh:mm:ss") & ": Reading Plot from Session"
                If DebugPlot Then MsgBox(DebugLine)
                Index = 0
                ' Resets the series array to a single empty slot 0, so the first Series entry
                ' lands at index 1, which is where WriteToSession starts its loop.
                ReDim SeriesData(Index)
                'Read each line in the file
                Line = SessionFile.ReadLine()
                'Loop until a blank line (end of section)
                Do While Not IsNothing(Line)
                    ' A line with no "=" (such as the blank line ending a section) stops the loop.
                    ' The loop also stops when ReadLine returns Nothing at the end of the stream.
                    If Line.IndexOf("=") = -1 Then Exit Do
                    Desc = Line.Substring(0, Line.IndexOf("=")).Trim
                    ' Like "*=" catches a line that ends in "=", giving an empty value instead of
                    ' taking a substring past the end of the text.
                    If Line.Trim Like "*=" Then Value = "" Else Value = Line.Substring(Line.IndexOf("=") + 1).Trim

                    Dim Datum() As String
                    Dim Items As Integer
                    Dim Axis As tarpAxis
                    Dim Series As tarpPlotSeries
                    Dim i As Integer

                    'Fill the values
                    Select Case Desc
                        Case "Title"
                            Me.Title = Value
                        Case "SheetName"
                            Me.SheetName = Value
                        Case "UseDescriptionsAsLables"
                            ' Only the exact text "True" sets the flag to 1; any other value gives
                            ' 0.
                            Me.UseDescriptionsAsLabels = CByte(IIf(Value = "True", 1, 0))
                        Case "X Axis"
                            ' Up to five comma-separated fields are read in the order minimum,
                            ' maximum, major division, minor division and units. For example,
                            ' "0,50" sets only the minimum and maximum and leaves the other three
                            ' at their earlier values.
                            Datum = Common.ParseString(Value, ",", Items, True)
                            Axis = Me.XAxis
                            If Items > 0 Then Axis.Minimum = CSng(Datum(0))
                            If Items > 1 Then Axis.Maximum = CSng(Datum(1))
                            If Items > 2 Then Axis.MajorDivision = CSng(Datum(2))
                            If Items > 3 Then Axis.MinorDivision = CSng(Datum(3))
                            If Items > 4 Then Axis.Units = Datum(4)
                            Axis = Nothing
                        Case "Y Axis Pri"
                            Datum = Common.ParseString(Value, ",", Items, True)
                            Axis = Me.YAxisPrimary
                            If Items > 0 Then Axis.Minimum = CSng(Datum(0))
                            If Items > 1 Then Axis.Maximum = CSng(Datum(1))
                            If Items > 2 Then Axis.MajorDivision = CSng(Datum(2))
                            If Items > 3 Then Axis.MinorDivision = CSng(Datum(3))
                            If Items > 4 Then Axis.Units = Datum(4)
                            Axis = Nothing
                        Case "Y Axis Sec"
                            Datum = Common.ParseString(Value, ",", Items, True)
                            Axis = Me.YAxisSecondary
                            If Items > 0 Then Axis.Minimum = CSng(Datum(0))
                            If Items > 1 Then Axis.Maximum = CSng(Datum(1))
                            If Items > 2 Then Axis.MajorDivision = CSng(Datum(2))
                            If Items > 3 Then Axis.MinorDivision = CSng(Datum(3))
                            If Items > 4 Then Axis.Units = Datum(4)
                            Axis = Nothing
                        Case "Series"
                            'Because the number of series is not defined up-front, we have to re-size the array
                            'each time a series is actually added.  Potential performance hit.
                            Index = Index + 1
                            ' Preserve keeps the series read so far while the array grows by one
                            ' slot per Series entry.
                            ReDim Preserve SeriesData(Index)
                            SeriesData(Index) = New tarpPlotSeries
                            ' Fields are split on "/" whenever the value contains one, otherwise
                            ' on commas.
                            If Value.IndexOf("/") = -1 Then
                                Datum = Common.ParseString(Value, ",", Items, True)
                            Else
                                Datum = Common.ParseString(Value, "/", Items, True)
                            End If
                            Series = Me.SeriesData(Index)
                            If Items > 0 Then Series.SourceSheetName = Datum(0)
                            If Items > 1 Then Series.NodeNo = Datum(1)
                            If Items > 2 Then Series.PrimaryAxis = IIf(Datum(2) = "Sec", False, True)
                            If Items > 3 Then Series.LabelText = Datum(3)
                            ' With more than four fields, the first field is the source sheet, the
                            ' last is the label, the second-to-last picks the axis, and everything
                            ' in between is rejoined with "/" as the node number. For example,
                            ' "Sheet1/12/3/Sec/Temp" gives five items: source "Sheet1", label
                            ' "Temp", PrimaryAxis False, and NodeNo "12" then "12/3".
                            If Items > 4 Then
                                Series.SourceSheetName = Datum(0)
                                Series.LabelText = Datum(Items - 1)
                                Series.PrimaryAxis = IIf(Datum(Items - 2) = "Sec", False, True)
                                Series.NodeNo = Datum(1)
                                For i = 2 To Items - 3
                                    Series.NodeNo = Series.NodeNo & "/" & Datum(i)
                                Next i
                            End If
                            Series = Nothing
                        Case "Line"
                            Datum = Common.ParseString(Value, ",", Items, True)
                            ' Uses the series opened by the latest Series entry. If no Series
                            ' entry has come first, Index is still 0 and slot 0 holds Nothing, so
                            ' the error handler takes over.
                            Series = Me.SeriesData(Index)
                            If Items > 0 Then Series.Color = Datum(0)
                            If Items > 1 Then Series.Linetype = Datum(1)
                            If Items > 2 Then Series.Weight = Datum(2)
                            Series = Nothing
                        Case "Marker"
                            Datum = Common.ParseString(Value, ",", Items, True)
                            Series = SeriesData(Index)
                            If Items > 0 Then Series.MarkerType = Datum(0)
                            If Items > 1 Then Series.MarkerForeColor = Datum(1)
                            If Items > 2 Then Series.MarkerBackColor = Datum(2)
                            ' CByte limits size and frequency to 0 through 255; a larger or
                            ' non-numeric value raises an error that goes to the handler.
                            If Items > 3 Then Series.MarkerSize = CByte(Datum(3))
                            If Items > 4 Then Series.MarkerFrequency = CByte(Datum(4))
                            ' Only the exact text "Shadow" turns the shadow on.
                            If Items > 5 Then Series.MarkerShadow = IIf(Datum(5) = "Shadow", True, False)
                            Series = Nothing
                        Case Else
                            ' An unrecognised key is reported, but reading continues with the next
                            ' line.
                            MsgBox("Unknown parameter " & Desc & " found.")
                    End Select

                    Line = SessionFile.ReadLine()
                Loop

                DebugLine = Format(Now, "hh:mm:ss") & ": Plot Read from Session"
                If DebugPlot Then MsgBox(DebugLine)
                Exit Sub
ReadfromSessionErr:
                MsgBox("Error occurred in tarpPlot.ReadFromSession" & vbCrLf & "Last known checkpoint was " & DebugLine & vbCrLf & "Last line read was " & Line & vbCrLf & Err.Description & vbCrLf & "Please contact Sample Software at help@vendor.example")
            End Sub

            Public Sub New()

                'Establish Mnemonics for creating series labels from spreadsheet
                Me.MakeXLMnemonics()

                ' Slot 0 is created empty; the reader and the writer both treat series as starting
                ' at index 1.
                ReDim SeriesData(0)

                ' This constructor checks the DebugPlot setting in tarpPreference, not the
                ' instance field.
                If tarpPreference.DebugPlot Then MsgBox("Creating TARP Plot")

                ' Default X range is plus or minus 100000 with major divisions of 1000 and minor
                ' divisions of 200; both Y axes use the same range with divisions of 5 and 1.
                Me.XAxis.Minimum = -100000
                Me.XAxis.Maximum = 100000
                Me.XAxis.MajorDivision = 1000
                Me.XAxis.MinorDivision = 200

                Me.YAxisPrimary.Minimum = -100000
                Me.YAxisPrimary.Maximum = 100000
                Me.YAxisPrimary.MajorDivision = 5
                Me.YAxisPrimary.MinorDivision = 1

                Me.YAxisSecondary.Minimum = -100000
                Me.YAxisSecondary.Maximum = 100000
                Me.YAxisSecondary.MajorDivision = 5
                Me.YAxisSecondary.MinorDivision = 1

                Me.UseDescriptionsAsLabels = False

                If tarpPreference.DebugPlot Then MsgBox("TARP Plot Created")

            End Sub

            Public Sub Properties()

            End Sub

        End Class

    End Class

    Partial Public Class tarpStripChartCollection
        Inherits System.Collections.CollectionBase

        ''' <summary>
        ''' Returns the chart at a zero-based position in the underlying list.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As tarpStripChart
            Get
                Return CType(Me.List(index), tarpStripChart)
            End Get

        End Property

        ''' <summary>
        ''' Looks through the charts in order and returns the first one whose SheetName matches. If
        ''' none matches, it shows a message and returns a new blank chart that is not added to the
        ''' collection.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal SheetName As String) As tarpStripChart
            Get
                'Find node index connected with the current calling node
                For i = 0 To Me.Count - 1
                    If CType(Me.List(i), tarpStripChart).SheetName = SheetName Then Return CType(Me.List(i), tarpStripChart)
                Next i
                MsgBox("StripChart " & SheetName & " not found..")
                Return New tarpStripChart
            End Get

        End Property


        ''' <summary>
        ''' Checks the name against every data set, plot, table, graphical table and RadkCompare,
        ''' and stops with a message at the first clash. Otherwise it stores a new chart and adds a
        ''' matching tree node.
        ''' </summary>
        Public Sub Add(ByVal SheetName As String)

            For i = 0 To tarpDataSets.Count - 1
                If tarpDataSets(i).SheetName = SheetName Then MsgBox(SheetName & " is already defined as a DataSet") : Exit Sub
            Next i
            For i = 0 To tarpPlots.Count - 1
                If tarpPlots(i).SheetName = SheetName Then MsgBox(SheetName & " is already defined as a Plot") : Exit Sub
            Next i
            For i = 0 To tarpTables.Count - 1
                If tarpTables(i).SheetName = SheetName Then MsgBox(SheetName & " is already defined as a Table") : Exit Sub
            Next i
            For i = 0 To tarpGraphicalTables.Count - 1
                If tarpGraphicalTables(i).SheetName = SheetName Then MsgBox(SheetName & " is already defined as a GraphicalTable") : Exit Sub
            Next i
            For i = 0 To tarpRadkCompares.Count - 1
                If tarpRadkCompares(i).SheetName = SheetName Then MsgBox(SheetName & " is already defined as a RadkCompare") : Exit Sub
            Next i

            Dim NewChart As New tarpStripChart
            NewChart.SheetName = SheetName
            Me.List.Add(NewChart)
            ' The node must be added under "StripCharts" before GetNodeFromName(SheetName) can
            ' find it, so that its parent can be expanded.
            GetNodeFromName("StripCharts").Nodes.Add(SheetName)
            GetNodeFromName(SheetName).Parent.Expand()

        End Sub

        ''' <summary>
        ''' Finds the first chart with the given name, removes its tree node, and then removes the
        ''' chart from the list.
        ''' </summary>
        Public Sub Remove(ByVal SheetName As String)

            'Find node index connected with the current calling node
            Dim i As Integer, index As Integer
            For i = 0 To Me.Count - 1
                ' Jumping out on a match leaves i below Count. A full pass without a match ends
                ' with i equal to Count, which the next test reports as not found.
                If Me.Item(i).SheetName = SheetName Then index = i : GoTo FoundOne
            Next i
FoundOne:
            If i = Me.Count Then MsgBox(SheetName & " is not defined as a StripChart") : Exit Sub

            If index > Me.Count - 1 Or index < 0 Then
                System.Windows.Forms.MessageBox.Show("Invalid Index")
            Else
                TreeViewControl.Nodes.Remove(GetNodeFromName(SheetName))
                Me.List.RemoveAt(index)
            End If
        End Sub

        Partial Public Class tarpStripChart
            Public Title As String
            Public SheetName As String
            Public NoCharts As Byte
            ''' <summary>
            ''' Series slots follow the same convention as in tarpPlot, with index 0 possibly
            ''' Nothing and real series starting at 1.
            ''' </summary>
            Public SeriesData() As tarpPlotCollection.tarpPlotSeries
            Public ShowTimeAxisOnEachChart As Boolean
            ''' <summary>
            ''' Holds 1 for True; WriteToSession writes "True" only when the value is exactly 1.
            ''' </summary>
            Public UseDescriptionsAsLabels As Byte

            ''' <summary>
            ''' Copies the title, X axis, chart count, time-axis flag and series array into a new
            ''' chart. Each series is cloned with the inverse of CloneData, so the default of True
            ''' passes False to the series' Clone. Empty series slots, such as slot 0, stay Nothing.
            ''' </summary>
            Public Function Clone(Optional ByVal CloneData As Boolean = True) As tarpStripChart
                Dim Series As Integer
                Clone = New tarpStripChart
                With Clone
                    .Title = Me.Title
                    .XAxis = Me.XAxis.Clone
                    .NoCharts = Me.NoCharts
                    .ShowTimeAxisOnEachChart = Me.ShowTimeAxisOnEachChart
                    ReDim .SeriesData(Me.SeriesData.GetUpperBound(0))
                    For Series = 0 To Me.SeriesData.GetUpperBound(0)
                        If Not IsNothing(Me.SeriesData(Series)) Then .SeriesData(Series) = Me.SeriesData(Series).Clone((Not CloneData))
                    Next Series
                End With
                Return Clone
            End Function

            ''' <summary>
            ''' Overwrites this chart's title, X axis limits and divisions, chart count, time-axis
            ''' flag and series array from Base. Each non-empty series is rebuilt with its line,
            ''' marker, weight and chart-location settings. The node number, axis choice and source
            ''' sheet are copied only when CopyData is True.
            ''' </summary>
            Public Sub CopyFrom(ByVal Base As tarpStripChart, Optional ByVal CopyData As Boolean = False)
                Dim Series As Integer
                With Base
                    Me.Title = .Title
                    Me.XAxis.MajorDivision = .XAxis.MajorDivision
                    Me.XAxis.MinorDivision = .XAxis.MinorDivision
                    Me.XAxis.Maximum = .XAxis.Maximum
                    Me.XAxis.Minimum = .XAxis.Minimum
                    Me.NoCharts = .NoCharts
                    Me.ShowTimeAxisOnEachChart = .ShowTimeAxisOnEachChart
                    ' ReDim without Preserve discards this chart's existing series before the copy
                    ' fills the array again.
                    ReDim Me.SeriesData(.SeriesData.GetUpperBound(0))
                    For Series = 0 To .SeriesData.GetUpperBound(0)
                        If Not IsNothing(.SeriesData(Series)) Then
                            Me.SeriesData(Series) = New tarpPlotCollection.tarpPlotSeries
                            Me.SeriesData(Series).Color = .SeriesData(Series).Color
                            Me.SeriesData(Series).Linetype = .SeriesData(Series).Linetype
                            Me.SeriesData(Series).MarkerBackColor = .SeriesData(Series).MarkerBackColor
                            Me.SeriesData(Series).MarkerForeColor = .SeriesData(Series).MarkerForeColor
                            Me.SeriesData(Series).MarkerFrequency = .SeriesData(Series).MarkerFrequency
                            Me.SeriesData(Series).MarkerShadow = .SeriesData(Series).MarkerShadow
                            Me.SeriesData(Series).MarkerSize = .SeriesData(Series).MarkerSize
                            Me.SeriesData(Series).MarkerType = .SeriesData(Series).MarkerType
                            If CopyData Then Me.SeriesData(Series).NodeNo = .SeriesData(Series).NodeNo
                            If CopyData Then Me.SeriesData(Series).PrimaryAxis = .SeriesData(Series).PrimaryAxis
                            If CopyData Then Me.SeriesData(Series).SourceSheetName = .SeriesData(Series).SourceSheetName
                            Me.SeriesData(Series).Weight = .SeriesData(Series).Weight
                            Me.SeriesData(Series).ChartLocation = .SeriesData(Series).ChartLocation
                        End If
                    Next Series
                End With
            End Sub

            ''' <summary>
            ''' Writes a "[StripChart]" header, the chart settings as indented "key=value" lines,
            ''' and three lines for each series. A blank line closes the section, which is the
            ''' terminator that ReadFromSession stops on.
            ''' </summary>
            Public Sub WriteToSession(ByRef SessionFile As StreamWriter)
                Dim Series As Integer
                Dim DebugLine As String = Format(Now, "hh:mm:ss") & ": Writing Plot to Session"
                Dim SeriesData As tarpPlotCollection.tarpPlotSeries

                If Me.DebugPlot Then MsgBox(DebugLine)
                With SessionFile
                    .WriteLine("[StripChart]")
                    .WriteLine("  Title=" & Me.Title)
                    .WriteLine("  SheetName=" & Me.SheetName)
                    .WriteLine("  NoCharts=" & CStr(Me.NoCharts))
                    .WriteLine("  UseDescriptionsAsLabels=" & IIf(Me.UseDescriptionsAsLabels = 1, "True", "False"))
                    .WriteLine("  X Axis=" & Me.XAxis.Minimum.ToString & "," & Me.XAxis.Maximum.ToString & "," & Me.XAxis.MajorDivision.ToString & "," & Me.XAxis.MinorDivision.ToString & "," & Me.XAxis.Units)
                End With
                ' Starts at 1 because slot 0 of the series array is never filled.
                For Series = 1 To UBound(Me.SeriesData)
                    SeriesData = Me.SeriesData(Series)
                    With SessionFile
                        ' Series fields are joined with "/" in the order source sheet, node
                        ' number, chart location and label, so a node number that contains "/"
                        ' stays whole between the first and last fields.
                        .WriteLine("  Series=" & SeriesData.SourceSheetName & "/" & SeriesData.NodeNo & "/" & SeriesData.ChartLocation.ToString & "/" & SeriesData.LabelText)
                        .WriteLine("    Line=" & SeriesData.Color & "," & SeriesData.Linetype & "," & SeriesData.Weight)
                        ' Marker fields are written in the order type, fore color, back color,
                        ' size, frequency and shadow, with the shadow written as "Shadow" or
                        ' "NoShadow".
                        .WriteLine("    Marker=" & SeriesData.MarkerType & "," & SeriesData.MarkerForeColor & "," & SeriesData.MarkerBackColor & "," & SeriesData.MarkerSize.ToString & "," & SeriesData.MarkerFrequency.ToString & "," & IIf(SeriesData.MarkerShadow, "Shadow", "NoShadow"))
                    End With
                Next Series
                ' The empty line marks the end of this chart's section.
                SessionFile.WriteLine("")
                DebugLine = Format(Now, "hh:mm:ss") & ": Plot written to Session"
                If Me.DebugPlot Then MsgBox(DebugLine)

            End Sub

        End Class

    End Class

End Class
