' Keeps the list of plot definitions, each keyed by a sheet name, together with the axis and
' series settings that describe one chart. Add refuses a sheet name already used in any of five
' named collections; otherwise it stores a new plot and adds a matching node under the "Plots"
' tree node. Remove deletes both that tree node and the list entry. A plot can duplicate itself
' with Clone or take another plot's settings with CopyFrom. WriteToSession writes a plot as a
' "[Plot]" text section of indented key=value lines.
Imports System.IO
Imports System.Math
Imports Microsoft.Office.Interop
Imports VB = Microsoft.VisualBasic
Partial Public Class tarpSession
    Inherits System.Windows.Forms.Control


#Region " Properties "

    Partial Public Class tarpPlotCollection
        Inherits System.Collections.CollectionBase

        ''' <summary>
        ''' Checks the five collections in turn and stops at the first one holding the name: it
        ''' shows a message box and returns, so nothing is added and the tree is untouched. Sheet
        ''' names are therefore unique across datasets, plots, tables, graphical tables and
        ''' RadkCompares.
        ''' </summary>
        Public Sub Add(ByVal SheetName As String)
            Dim i As Int32

            For i = 0 To tarpDataSets.Count - 1
                If tarpDataSets(i).SheetName = SheetName Then
                    VB.MsgBox(SheetName & " is already defined as a DataSet")
                    Return
                End If
            Next
            For i = 0 To tarpPlots.Count - 1
                If tarpPlots(i).SheetName = SheetName Then
                    VB.MsgBox(SheetName & " is already defined as a Plot")
                    Return
                End If
            Next
            For i = 0 To tarpTables.Count - 1
                If tarpTables(i).SheetName = SheetName Then
                    VB.MsgBox(SheetName & " is already defined as a Table")
                    Return
                End If
            Next
            For i = 0 To tarpGraphicalTables.Count - 1
                If tarpGraphicalTables(i).SheetName = SheetName Then
                    VB.MsgBox(SheetName & " is already defined as a GraphicalTable")
                    Return
                End If
            Next
            For i = 0 To tarpRadkCompares.Count - 1
                If tarpRadkCompares(i).SheetName = SheetName Then
                    VB.MsgBox(SheetName & " is already defined as a RadkCompare")
                    Return
                End If
            Next

            ' Only SheetName is set on the new plot at this point.
            Dim NewPlot As New tarpPlot
            NewPlot.SheetName = SheetName
            Me.List.Add(NewPlot)
            ' The child node must be added before the next line, because
            ' GetNodeFromName(SheetName) finds the parent through this new node; expanding that
            ' parent makes the new entry visible.
            GetNodeFromName("Plots").Nodes.Add(SheetName)
            GetNodeFromName(SheetName).Parent.Expand()
        End Sub  'Add

        ''' <summary>
        ''' Linear search by sheet name; the first match wins.
        ''' </summary>
        Public Sub Remove(ByVal SheetName As String)
            Dim i As Int32
            Dim Index As Int32
            ' When no match causes Exit For, a VB For loop leaves i at Count. With Count = 3 and
            ' the name at index 1, the loop exits with i = 1 and Index = 1; with no match, i ends
            ' at 3. On an empty collection the loop never runs and i stays 0, which equals Count.
            For i = 0 To Count - 1
                If Item(i).SheetName = SheetName Then
                    Index = i
                    Exit For
                End If
            Next
            ' i = Count means the name was not found, so nothing is removed.
            If i = Count Then
                VB.MsgBox(SheetName & " is not defined as a Plot")
            ElseIf Index > Count - 1 Or Index < 0 Then
                MessageBox.Show("Invalid Index")
            Else
                ' The tree node is looked up by name and removed before the list entry is dropped.
                TreeViewControl.Nodes.Remove(GetNodeFromName(SheetName))
                Me.List.RemoveAt(Index)
            End If
        End Sub 'Remove

        ''' <summary>
        ''' Positional access; an index outside 0 to Count - 1 makes the underlying list throw.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Int32) As tarpPlot
            Get
                Return CType(List.Item(index), tarpPlot)
            End Get
        End Property 'Item

        ''' <summary>
        ''' Returns the first plot whose SheetName matches.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal SheetName As String) As tarpPlot
            Get
                Dim i As Integer

                For i = 0 To Count - 1
                    If CType(Me.List.Item(i), tarpPlot).SheetName = SheetName Then
                        Return CType(Me.List.Item(i), tarpPlot)
                    End If
                Next
                ' If no plot matches, the user sees a message and gets a new, empty plot that is
                ' not in the collection, so changes made to it are not kept here.
                VB.MsgBox("Plot " & SheetName & " not found..")

                Return New tarpPlot
            End Get
        End Property 'Item()


        ''' <summary>
        ''' Scale settings for one chart axis.
        ''' </summary>
        Public Class tarpAxis
            Public Minimum As Single
            Public Maximum As Single
            Public MajorDivision As Single
            Public MinorDivision As Single
            Public Units As String
            ''' <summary>
            ''' Only the four numeric fields are copied; the clone's Units stays Nothing.
            ''' </summary>
            Public Function Clone() As tarpAxis
                Dim Base As New tarpAxis
                With Base
                    .MajorDivision = MajorDivision
                    .MinorDivision = MinorDivision
                    .Minimum = Minimum
                    .Maximum = Maximum
                End With
                Return Base
            End Function 'Clone
        End Class 'tarpAxis

        ''' <summary>
        ''' Appearance and data source of one chart series. The default strings ("Solid", "Thin",
        ''' "None", "Default") are labels that also appear in the lookup tables built by
        ''' MakeXLMnemonics.
        ''' </summary>
        Public Class tarpPlotSeries
            Public SourceSheetName As String
            Public NodeNo As String
            Public PrimaryAxis As Boolean
            Public LabelText As String = ""
            Public Color As String = "Default"
            Public Linetype As String = "Solid"
            Public Weight As String = "Thin"
            Public MarkerType As String = "None"
            Public MarkerForeColor As String = "Default"
            Public MarkerBackColor As String = "Default"
            Public MarkerShadow As Boolean = False
            Public MarkerSize As Byte = 3
            Public MarkerFrequency As Byte = 1
            Public ChartLocation As Byte
            ''' <summary>
            ''' By default only line, marker, label and ChartLocation settings are copied. Passing
            ''' False also copies the data source: SourceSheetName, NodeNo and PrimaryAxis.
            ''' </summary>
            Public Function Clone(Optional ByVal CloneOnlyLineAndMarkerProperties As Boolean = True) As tarpPlotSeries
                Dim Base As New tarpPlotSeries
                With Base
                    If Not CloneOnlyLineAndMarkerProperties Then
                        .SourceSheetName = SourceSheetName
                        .NodeNo = NodeNo
                        .PrimaryAxis = PrimaryAxis
                    End If
                    .Color = Color
                    .Linetype = Linetype
                    .Weight = Weight
                    .MarkerType = MarkerType
                    .MarkerForeColor = MarkerForeColor
                    .MarkerBackColor = MarkerBackColor
                    .MarkerShadow = MarkerShadow
                    .MarkerSize = MarkerSize
                    .MarkerFrequency = MarkerFrequency
                    .ChartLocation = ChartLocation
                    .LabelText = LabelText
                End With
                Return Base
            End Function 'Clone
        End Class 'tarpPlotSeries

        Partial Public Class tarpPlot
            Public Title As String
            Public SheetName As String
            Public SeriesData() As tarpPlotSeries
            Public UseDescriptionsAsLabels As Byte
            ''' <summary>
            ''' Builds a new plot with cloned axes and a series array of the same upper bound.
            ''' SheetName is not copied, and SeriesData must already be allocated for GetUpperBound
            ''' to work.
            ''' </summary>
            Public Function Clone(Optional ByVal CloneData As Boolean = True) As tarpPlot
                Dim Base As New tarpPlot
                With Base
                    .Title = Title
                    .XAxis = XAxis.Clone
                    .YAxisPrimary = YAxisPrimary.Clone
                    .YAxisSecondary = YAxisSecondary.Clone
                    .UseDescriptionsAsLabels = UseDescriptionsAsLabels
                    ReDim .SeriesData(SeriesData.GetUpperBound(0))
                    Dim i As Int32
                    For i = 0 To SeriesData.GetUpperBound(0)
                        ' Empty slots in the source array stay Nothing in the copy.
                        If Not IsNothing(SeriesData(i)) Then
                            ' The flag is inverted: CloneData = True calls Clone(False), which
                            ' copies the data source as well as the appearance; CloneData = False
                            ' copies appearance only.
                            .SeriesData(i) = SeriesData(i).Clone(Not CloneData)
                        End If
                    Next 'i
                End With
                Return Base
            End Function 'Clone
            ''' <summary>
            ''' Overwrites this plot in place. The axis values are written into this plot's existing
            ''' axis objects, so those must already exist. The series array is replaced with new
            ''' series objects. CopyData defaults to False, the opposite of Clone's default.
            ''' </summary>
            Public Sub CopyFrom(ByVal Base As tarpPlot, Optional ByVal CopyData As Boolean = False)
                With Base
                    Title = .Title
                    UseDescriptionsAsLabels = .UseDescriptionsAsLabels
                    ' Axis Units and this plot's SheetName are left unchanged.
                    XAxis.MajorDivision = .XAxis.MajorDivision
                    XAxis.MinorDivision = .XAxis.MinorDivision
                    XAxis.Maximum = .XAxis.Maximum
                    XAxis.Minimum = .XAxis.Minimum
                    YAxisPrimary.MajorDivision = .YAxisPrimary.MajorDivision
                    YAxisPrimary.MinorDivision = .YAxisPrimary.MinorDivision
                    YAxisPrimary.Maximum = .YAxisPrimary.Maximum
                    YAxisPrimary.Minimum = .YAxisPrimary.Minimum
                    YAxisSecondary.MajorDivision = .YAxisSecondary.MajorDivision
                    YAxisSecondary.MinorDivision = .YAxisSecondary.MinorDivision
                    YAxisSecondary.Maximum = .YAxisSecondary.Maximum
                    YAxisSecondary.Minimum = .YAxisSecondary.Minimum
                    ReDim SeriesData(.SeriesData.GetUpperBound(0))
                    Dim i As Int32
                    For i = 0 To .SeriesData.GetUpperBound(0)
                        If Not IsNothing(.SeriesData(i)) Then
                            ' Each series is rebuilt field by field rather than cloned. LabelText
                            ' and ChartLocation keep the tarpPlotSeries defaults.
                            SeriesData(i) = New tarpPlotSeries
                            SeriesData(i).Color = .SeriesData(i).Color
                            SeriesData(i).Linetype = .SeriesData(i).Linetype
                            SeriesData(i).MarkerBackColor = .SeriesData(i).MarkerBackColor
                            SeriesData(i).MarkerForeColor = .SeriesData(i).MarkerForeColor
                            SeriesData(i).MarkerFrequency = .SeriesData(i).MarkerFrequency
                            SeriesData(i).MarkerShadow = .SeriesData(i).MarkerShadow
                            SeriesData(i).MarkerSize = .SeriesData(i).MarkerSize
                            SeriesData(i).MarkerType = .SeriesData(i).MarkerType
                            ' The data-source fields are copied only when CopyData is True;
                            ' otherwise they stay Nothing/False.
                            If CopyData Then SeriesData(i).NodeNo = .SeriesData(i).NodeNo
                            If CopyData Then SeriesData(i).PrimaryAxis = .SeriesData(i).PrimaryAxis
                            If CopyData Then SeriesData(i).SourceSheetName = .SeriesData(i).SourceSheetName
                            SeriesData(i).Weight = .SeriesData(i).Weight
                        End If
                    Next 'i
                End With 'Base
            End Sub 'CopyFrom
            ''' <summary>
            ''' Fills four two-column lookup tables: column 0 holds a display label and column 1
            ''' holds the matching value. Each table is then passed to QuickSort with the same
            ''' options.
            ''' </summary>
            Private Sub MakeXLMnemonics()
                'Load Line Type Selection Labels and Enumerations
                ReDim xlLineTypes(7, 1)
                ReDim xlColors(40, 1)
                ReDim xlWeights(3, 1)
                ReDim xlSymbols(10, 1)
                xlColors(0, 0) = "Black" : xlColors(0, 1) = 1
                xlColors(1, 0) = "White" : xlColors(1, 1) = 2
                xlColors(2, 0) = "Red" : xlColors(2, 1) = 3
                xlColors(3, 0) = "Bright Green" : xlColors(3, 1) = 4
                xlColors(4, 0) = "Blue" : xlColors(4, 1) = 5
                xlColors(5, 0) = "Yellow" : xlColors(5, 1) = 6
                xlColors(6, 0) = "Pink" : xlColors(6, 1) = 7
                xlColors(7, 0) = "Turquoise" : xlColors(7, 1) = 8
                xlColors(8, 0) = "Dark Red" : xlColors(8, 1) = 9
                xlColors(9, 0) = "Green" : xlColors(9, 1) = 10
                xlColors(10, 0) = "Dark Blue" : xlColors(10, 1) = 11
                xlColors(11, 0) = "Dark Yellow" : xlColors(11, 1) = 12
                xlColors(12, 0) = "Violet" : xlColors(12, 1) = 13
                xlColors(13, 0) = "Teal" : xlColors(13, 1) = 14
                xlColors(14, 0) = "Gray 25" : xlColors(14, 1) = 15
                xlColors(15, 0) = "Gray 50" : xlColors(15, 1) = 16
                xlColors(16, 0) = "Sky Blue" : xlColors(16, 1) = 33
                xlColors(17, 0) = "Light Turquoise" : xlColors(17, 1) = 34
                xlColors(18, 0) = "Light Green" : xlColors(18, 1) = 35
                xlColors(19, 0) = "Light Yellow" : xlColors(19, 1) = 36
                xlColors(20, 0) = "Pale Blue" : xlColors(20, 1) = 37
                xlColors(21, 0) = "Rose" : xlColors(21, 1) = 38
                xlColors(22, 0) = "Lavender" : xlColors(22, 1) = 39
                xlColors(23, 0) = "Tan" : xlColors(23, 1) = 40
                xlColors(24, 0) = "Light Blue" : xlColors(24, 1) = 41
                xlColors(25, 0) = "Aqua" : xlColors(25, 1) = 42
                xlColors(26, 0) = "Lime" : xlColors(26, 1) = 43
                xlColors(27, 0) = "Gold" : xlColors(27, 1) = 44
                xlColors(28, 0) = "Light Orange" : xlColors(28, 1) = 45
                xlColors(29, 0) = "Orange" : xlColors(29, 1) = 46
                xlColors(30, 0) = "Blue Gray" : xlColors(30, 1) = 47
                xlColors(31, 0) = "Dark Teal" : xlColors(31, 1) = 49
                xlColors(32, 0) = "Sea Green" : xlColors(32, 1) = 50
                xlColors(33, 0) = "Dark Green" : xlColors(33, 1) = 51
                xlColors(34, 0) = "Olive Green" : xlColors(34, 1) = 52
                xlColors(35, 0) = "Brown" : xlColors(35, 1) = 53
                xlColors(36, 0) = "Plum" : xlColors(36, 1) = 54
                xlColors(37, 0) = "Indigo" : xlColors(37, 1) = 55
                xlColors(38, 0) = "Gray 80" : xlColors(38, 1) = 56
                xlColors(39, 0) = "None" : xlColors(39, 1) = -4142
                xlColors(40, 0) = "Default" : xlColors(40, 1) = -4105
                ' Sorts rows 0 to 40, the whole color table.
                QuickSort(xlColors, 0, 40, True, Common.CompareOptions.LongThenString, Nothing, Nothing, Nothing, Nothing, 0, True, "Unknown")

                xlLineTypes(0, 0) = "Solid" : xlLineTypes(0, 1) = 1
                xlLineTypes(1, 0) = "Dashed" : xlLineTypes(1, 1) = 2
                xlLineTypes(2, 0) = "Dotted" : xlLineTypes(2, 1) = 3
                xlLineTypes(3, 0) = "Dash-Dot" : xlLineTypes(3, 1) = 4
                xlLineTypes(4, 0) = "Dash-Dot-Dot" : xlLineTypes(4, 1) = 5
                xlLineTypes(5, 0) = "Med Density" : xlLineTypes(5, 1) = 6
                xlLineTypes(6, 0) = "High Density" : xlLineTypes(6, 1) = 7
                xlLineTypes(7, 0) = "Low Density" : xlLineTypes(7, 1) = 8
                ' These lines overwrite the numbers just set in rows 0 to 4 with enum names from
                ' ToString. Rows 5 to 7 keep their numbers, so the value column mixes names and
                ' numbers.
                xlLineTypes(0, 1) = Excel.XlLineStyle.xlContinuous.ToString
                xlLineTypes(1, 1) = Excel.XlLineStyle.xlDash.ToString
                xlLineTypes(2, 1) = Excel.XlLineStyle.xlDot.ToString
                xlLineTypes(3, 1) = Excel.XlLineStyle.xlDashDot.ToString
                xlLineTypes(4, 1) = Excel.XlLineStyle.xlDashDotDot.ToString
                xlLineTypes(5, 1) = 6
                xlLineTypes(6, 1) = 7
                xlLineTypes(7, 1) = 8
                ' Sorts all eight line-type rows, 0 to 7.
                QuickSort(xlLineTypes, 0, 7, True, Common.CompareOptions.LongThenString, Nothing, Nothing, Nothing, Nothing, 0, True, "Unknown")

                xlSymbols(0, 0) = "Square" : xlSymbols(0, 1) = 1
                xlSymbols(1, 0) = "Diamond" : xlSymbols(1, 1) = 2
                xlSymbols(2, 0) = "Triangle" : xlSymbols(2, 1) = 3
                xlSymbols(3, 0) = "X" : xlSymbols(3, 1) = 4
                xlSymbols(4, 0) = "Star" : xlSymbols(4, 1) = 5
                xlSymbols(5, 0) = "Dot" : xlSymbols(5, 1) = 6
                xlSymbols(6, 0) = "Dash" : xlSymbols(6, 1) = 7
                xlSymbols(7, 0) = "Circle" : xlSymbols(7, 1) = 8
                xlSymbols(8, 0) = "Plus" : xlSymbols(8, 1) = 9
                xlSymbols(9, 0) = "None" : xlSymbols(9, 1) = 10
                xlSymbols(10, 0) = "Default" : xlSymbols(10, 1) = 11
                ' As with line types, each value is replaced by the enum member's name, so every
                ' symbol row ends up holding a string.
                xlSymbols(0, 1) = Excel.XlMarkerStyle.xlMarkerStyleSquare.ToString
                xlSymbols(1, 1) = Excel.XlMarkerStyle.xlMarkerStyleDiamond.ToString
                xlSymbols(2, 1) = Excel.XlMarkerStyle.xlMarkerStyleTriangle.ToString
                xlSymbols(3, 1) = Excel.XlMarkerStyle.xlMarkerStyleX.ToString
                xlSymbols(4, 1) = Excel.XlMarkerStyle.xlMarkerStyleStar.ToString
                xlSymbols(5, 1) = Excel.XlMarkerStyle.xlMarkerStyleDot.ToString
                xlSymbols(6, 1) = Excel.XlMarkerStyle.xlMarkerStyleDash.ToString
                xlSymbols(7, 1) = Excel.XlMarkerStyle.xlMarkerStyleCircle.ToString
                xlSymbols(8, 1) = Excel.XlMarkerStyle.xlMarkerStylePlus.ToString
                xlSymbols(9, 1) = Excel.XlMarkerStyle.xlMarkerStyleNone.ToString
                xlSymbols(10, 1) = Excel.XlMarkerStyle.xlMarkerStyleAutomatic.ToString
                ' Only rows 0 to 8 are sorted, so the "None" and "Default" rows stay at positions
                ' 9 and 10.
                QuickSort(xlSymbols, 0, 8, True, Common.CompareOptions.LongThenString, Nothing, Nothing, Nothing, Nothing, 0, True, "Unknown")

                xlWeights(0, 0) = "Hairline" : xlWeights(0, 1) = 1
                xlWeights(1, 0) = "Thin" : xlWeights(1, 1) = 2
                xlWeights(2, 0) = "Medium" : xlWeights(2, 1) = 3
                xlWeights(3, 0) = "Thick" : xlWeights(3, 1) = 4
                ' The weight table keeps plain numbers 1 to 4 in its value column.
                QuickSort(xlWeights, 0, 3, True, Common.CompareOptions.LongThenString, Nothing, Nothing, Nothing, Nothing, 0, True, "Unknown")
            End Sub
            ''' <summary>
            ''' Writes one plot section to an open writer. The order of lines here is the layout of
            ''' the section, ending with a blank separator line.
            ''' </summary>
            Public Sub WriteToSession(ByRef SessionFile As StreamWriter)
                Dim i As Integer
                Dim DebugLog As String
                ' The timestamped progress messages are shown only while DebugPlot is set.
                DebugLog = Format(Now, "hh:mm:ss") & ": Writing Plot to Session"
                If DebugPlot Then MsgBox(DebugLog)
                With SessionFile
                    .WriteLine("[Plot]")
                    .WriteLine("  Title=" & Title)
                    .WriteLine("  SheetName=" & SheetName)
                    ' The Byte flag is written as True or False depending on whether it is
                    ' nonzero. The key is written with this exact spelling.
                    .WriteLine("  UseDescriptionsAsLables=" & (UseDescriptionsAsLabels <> 0).ToString)
                    ' Each axis line holds five comma-separated fields: minimum, maximum, major
                    ' division, minor division, units.
                    .WriteLine("  X Axis=" & XAxis.Minimum.ToString & "," & XAxis.Maximum.ToString & "," & XAxis.MajorDivision.ToString & "," & XAxis.MinorDivision.ToString & "," & XAxis.Units)
                    .WriteLine("  Y Axis Pri=" & YAxisPrimary.Minimum.ToString & "," & YAxisPrimary.Maximum.ToString & "," & YAxisPrimary.MajorDivision.ToString & "," & YAxisPrimary.MinorDivision.ToString & "," & YAxisPrimary.Units)
                    .WriteLine("  Y Axis Sec=" & YAxisSecondary.Minimum.ToString & "," & YAxisSecondary.Maximum.ToString & "," & YAxisSecondary.MajorDivision.ToString & "," & YAxisSecondary.MinorDivision.ToString & "," & YAxisSecondary.Units)
                    Dim PlotSeries As tarpPlotSeries
                    ' The loop starts at 1, so SeriesData(0) is never written. Every slot from 1
                    ' to UBound must hold a series, because a Nothing entry would fail on the
                    ' first field access.
                    For i = 1 To UBound(SeriesData)
                        PlotSeries = SeriesData(i)
                        'WriteToSession the series properties after the units
                        '  1. Sheetname of data source
                        '  2. Nodenumber of data source series
                        '  3. PrimaryYAxis true/false     for legend and scaling
                        '  4. label text for legend
                        SessionFile.WriteLine("  Series=" & PlotSeries.SourceSheetName & "/" & PlotSeries.NodeNo & "/" & IIf(PlotSeries.PrimaryAxis, "Pri", "Sec") & "/" & PlotSeries.LabelText)
                        ' The four-space indent marks the Line and Marker lines as belonging to
                        ' the Series line above them.
                        SessionFile.WriteLine("    Line=" & PlotSeries.Color & "," & PlotSeries.Linetype & "," & PlotSeries.Weight)
                        ' Six fields: type, fore color, back color, size, frequency, then "Shadow"
                        ' or "NoShadow". ChartLocation is not written.
                        SessionFile.WriteLine("    Marker=" & PlotSeries.MarkerType & "," & PlotSeries.MarkerForeColor & "," & PlotSeries.MarkerBackColor & "," & PlotSeries.MarkerSize.ToString & "," & PlotSeries.MarkerFrequency.ToString & "," & IIf(PlotSeries.MarkerShadow, "Shadow", "NoShadow"))
                    Next i
                    SessionFile.WriteLine("")
                End With
                DebugLog = Format(Now, "hh:mm:ss") & ": Plot written to Session"
                If DebugPlot Then MsgBox(DebugLog)
            End Sub 'WriteToSession
        End Class 'tarpPlot
    End Class
#End Region

End Class
