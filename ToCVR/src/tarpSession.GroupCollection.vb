' Holds the session-file reader and chart-slot picker for a strip chart, and the group collection
' that keeps a list of named groups in step with a tree view. ReadFromSession fills a strip
' chart's axis and series from "key = value" lines. GetNextAvailablePlot then chooses a chart
' location from the series already placed. In the group collection, Add, Remove and
' MakeGroupsFromSubmodels each change the list and the tree nodes together. Groups are looked up
' by their short GroupName, so names act as unique keys. Each group's FullGroupName holds its
' colon-joined path from the top level.
Imports System.Windows.Forms
Imports VB = Microsoft.VisualBasic
Imports System.Math

Partial Public Class tarpSession
    Inherits System.Windows.Forms.Control


    Partial Public Class tarpStripChartCollection
        Inherits CollectionBase
        Partial Public Class tarpStripChart
            ''' <summary>
            ''' Starts with the wide default range set in New, and ReadFromSession overwrites it
            ''' field by field.
            ''' </summary>
            Public XAxis As New tarpPlotCollection.tarpAxis
            Public DebugPlot As Boolean = False

            ''' <summary>
            ''' Reads settings lines until the stream ends or a line has no "=", which ends this
            ''' chart's block and leaves the following line for the caller. The text before the
            ''' first "=" is the key and the trimmed rest is the value. Any runtime error jumps to
            ''' LocalError, which reports the last line and abandons the remaining lines.
            ''' </summary>
            Public Sub ReadFromSession(ByRef SessionFile As StreamReaderPlus)
                Dim Line As String
                Dim Linetokens() As String
                Dim thisCommand As String
                Dim thisParameter As String
                Dim LastCheckPoint As String
                Dim Count As Integer
                Dim DelimeterList As String
                Dim Q As Integer

                On Error GoTo LocalError

                LastCheckPoint = Format(Now, "hh:mm:ss") _
                 & ": Reading " & "Plot " _
                 & " from Session"

                If DebugPlot Then MsgBox(LastCheckPoint)

                ' Count indexes the newest series. SeriesData(0) is never filled here, so the
                ' first series read lands in slot 1.
                Count = 0
                ReDim SeriesData(Count)

                Do
                    Line = SessionFile.ReadLine
                    If IsNothing(Line) Then Exit Do
                    If Line.IndexOf("=") = -1 Then Exit Do
                    thisCommand = Line.Substring(0, Line.IndexOf("=")).Trim
                    ' A line ending in "=" gives an empty value rather than a substring past the
                    ' end.
                    If Line.Trim Like "*=" Then
                        thisParameter = ""
                    Else
                        thisParameter = Line.Substring(Line.IndexOf("=") + 1).Trim
                    End If

                    Select Case thisCommand
                        Case "Title"
                            Title = thisParameter
                        Case "SheetName"
                            SheetName = thisParameter
                        Case "NoCharts"
                            NoCharts = thisParameter
                        Case "UseDescriptionsAsLabels"
                            ' The value goes through CBool, so "True", "False" or a number are
                            ' accepted, then it is stored as 1 or 0.
                            UseDescriptionsAsLabels = IIf(CBool(thisParameter), 1, 0)
                        Case "X Axis"
                            DelimeterList = ","
                            ' Tokens are read in order as minimum, maximum, major division, minor
                            ' division and units. Each is assigned only when Q shows that many
                            ' tokens, so "-500,500" changes just the minimum and maximum and
                            ' leaves the other defaults from New.
                            Linetokens = ParseString(thisParameter, DelimeterList, Q, False)
                            With XAxis
                                If Q > 0 Then .Minimum = CSng(Linetokens(0))
                                If Q > 1 Then .Maximum = CSng(Linetokens(1))
                                If Q > 2 Then .MajorDivision = CSng(Linetokens(2))
                                If Q > 3 Then .MinorDivision = CSng(Linetokens(3))
                                If Q > 4 Then .Units = Linetokens(4)
                            End With
                        Case "Series"
    
                            ' Each Series entry appends a new series. Any Line or Marker entries
                            ' after it apply to this series until the next Series entry.
                            Count = Count + 1
                            ReDim Preserve SeriesData(Count)
                            SeriesData(Count) = New tarpPlotCollection.tarpPlotSeries()
                            ' A "/" anywhere in the value switches the separator, so a value such
                            ' as "Sheet1/12/2/Flow" splits on "/" and commas inside fields
                            ' survive. Otherwise commas split the fields.
                            If thisParameter.IndexOf("/") = -1 Then
                                DelimeterList = ","
                                Linetokens = ParseString(thisParameter, DelimeterList, Q, False)
                            Else
                                DelimeterList = "/"
                                Linetokens = ParseString(thisParameter, DelimeterList, Q, False)
                            End If

                            With SeriesData(Count)
                                If Q > 0 Then .SourceSheetName = Linetokens(0)
                                If Q > 1 Then .NodeNo = Linetokens(1)
                                If Q > 2 Then .ChartLocation = Linetokens(2)
                                If Q > 3 Then .LabelText = Linetokens(3)
                            End With

                        ' Targets SeriesData(Count), so a Line entry before any Series uses the
                        ' empty slot 0. Accessing that slot raises an error, which sends control
                        ' to LocalError.
                        Case "Line"
                            DelimeterList = ","
                            Linetokens = ParseString(thisParameter, DelimeterList, Q, False)
                            With SeriesData(Count)
                                If Q > 0 Then .Color = Linetokens(0)
                                If Q > 1 Then .Linetype = Linetokens(1)
                                If Q > 2 Then .Weight = Linetokens(2)
                            End With

                        Case "Marker"
                            DelimeterList = ","
                            Linetokens = ParseString(thisParameter, DelimeterList, Q, False)
                            With SeriesData(Count)

                                If Q > 0 Then .MarkerType = Linetokens(0)
                                If Q > 1 Then .MarkerForeColor = Linetokens(1)
                                If Q > 2 Then .MarkerBackColor = Linetokens(2)
                                If Q > 3 Then .MarkerSize = Linetokens(3)
                                If Q > 4 Then .MarkerFrequency = Linetokens(4)
                                ' The shadow flag is True only for the exact text "Shadow". Any
                                ' other sixth token gives False.
                                If Q > 5 Then .MarkerShadow = IIf(Linetokens(5) = "Shadow", True, False)

                            End With
                        Case Else

                            ' An unrecognised key is reported but does not stop reading. The loop
                            ' carries on with the next line.
                            MsgBox("Unknown parameter " & thisCommand & " found.")
                    End Select

                Loop
                LastCheckPoint = Format(Now, "hh:mm:ss") _
                & ": " & "StripChart" _
                & " Read from Session"

                If DebugPlot Then MsgBox(LastCheckPoint)
                Exit Sub

' Reached from any error in the loop. It shows the last checkpoint, the last line and the error
' text, then leaves the chart with whatever was read so far.
LocalError:
                Dim msg As String
                msg = "Error occurred in tarpPlot.ReadFromSession" + vbCrLf _
                 + "Last known checkpoint was " + LastCheckPoint + vbCrLf _
                 + "Last line read was " + Line + vbCrLf _
                 + Err.Description + vbCrLf _
                 + "Please contact Example Support at support@vendor.example"
                MsgBox(msg)

            End Sub

        
            ''' <summary>
            ''' Sets up one empty slot at index 0 so that ReadFromSession and GetNextAvailablePlot
            ''' can index SeriesData before any series exists. It also sets the default axis range
            ''' and two charts.
            ''' </summary>
            Public Sub New()
                If tarpPreference.DebugPlot Then MsgBox("Creating TARP StripChart")
                ReDim SeriesData(0)
                'XAxis

                XAxis.Minimum = -100000
                XAxis.Maximum = 100000
                XAxis.MajorDivision = 1000
                XAxis.MinorDivision = 200
                NoCharts = 2
                ShowTimeAxisOnEachChart = False

                If tarpPreference.DebugPlot Then MsgBox("TARP StripChart Created")

            End Sub

            Public Sub Properties()

            End Sub
            ''' <summary>
            ''' Chooses a chart location from 1 to 6 for the next series. draw() keeps three slots
            ''' per location: location k uses index k first, then overflow indexes 5+2k and 6+2k, so
            ''' location 1 uses 1, 7 and 8. It returns the location of the first free slot, scanning
            ''' indexes 1 to 18.
            ''' </summary>
            Public Function GetNextAvailablePlot() As Byte
                Dim avail(6) As Byte
                Dim draw(18) As Byte
                Dim i As Byte
                ' Stops at the first empty series and skips the last element of SeriesData, as
                ' well as slot 0. Each examined series fills the next free slot of its own
                ' location; a fourth series at one location marks nothing.
                For i = 1 To SeriesData.GetUpperBound(0) - 1
                    If IsNothing(SeriesData(i)) Then Exit For
                    Select Case SeriesData(i).ChartLocation
                        Case 1
                            If draw(1) <> 1 Then
                                draw(1) = 1
                            ElseIf draw(7) <> 1 Then
                                draw(7) = 1
                            ElseIf draw(8) <> 1 Then
                                draw(8) = 1
                            End If
                        Case 2
                            If draw(2) <> 1 Then
                                draw(2) = 1
                            ElseIf draw(9) <> 1 Then
                                draw(9) = 1
                            ElseIf draw(10) <> 1 Then
                                draw(10) = 1
                            End If
                        Case 3
                            If draw(3) <> 1 Then
                                draw(3) = 1
                            ElseIf draw(11) <> 1 Then
                                draw(11) = 1
                            ElseIf draw(12) <> 1 Then
                                draw(12) = 1
                            End If
                        Case 4
                            If draw(4) <> 1 Then
                                draw(4) = 1
                            ElseIf draw(13) <> 1 Then
                                draw(13) = 1
                            ElseIf draw(14) <> 1 Then
                                draw(14) = 1
                            End If
                        Case 5
                            If draw(5) <> 1 Then
                                draw(5) = 1
                            ElseIf draw(15) <> 1 Then
                                draw(15) = 1
                            ElseIf draw(16) <> 1 Then
                                draw(16) = 1
                            End If
                        Case 6
                            If draw(6) <> 1 Then
                                draw(6) = 1
                            ElseIf draw(17) <> 1 Then
                                draw(17) = 1
                            ElseIf draw(18) <> 1 Then
                                draw(18) = 1
                            End If

                    End Select
                Next i

                ' Indexes 1 to 6 come before every overflow slot, so any location without a series
                ' is chosen before a location gets a second one. For example, series at locations
                ' 1, 1 and 2 mark draw(1), draw(7) and draw(2), so i = 3 is the first zero and
                ' location 3 is returned.
                For i = 1 To 18
                    If draw(i) = 0 Then
                        Select Case i
                            Case 1, 7, 8
                                GetNextAvailablePlot = 1
                                Exit Function
                            Case 2, 9, 10
                                GetNextAvailablePlot = 2
                                Exit Function
                            Case 3, 11, 12
                                ' Locations 3 to 6 raise NoCharts by one when it is below the
                                ' chosen location. Locations 1 and 2 leave it alone, as New
                                ' already starts at two charts.
                                If NoCharts < 3 Then NoCharts = NoCharts + 1
                                GetNextAvailablePlot = 3
                                Exit Function
                            Case 4, 13, 14
                                If NoCharts < 4 Then NoCharts = NoCharts + 1
                                GetNextAvailablePlot = 4
                                Exit Function
                            Case 5, 15, 16
                                If NoCharts < 5 Then NoCharts = NoCharts + 1
                                GetNextAvailablePlot = 5
                                Exit Function
                            Case 6, 17, 18
                                If NoCharts < 6 Then NoCharts = NoCharts + 1
                                GetNextAvailablePlot = 6
                                Exit Function
                        End Select
                    End If

                Next
                If i = 19 Then
                    Debugger.Break()
                ElseIf Not (NoCharts = 6) Then
                    For i = 1 To 6
                        If avail(1) = 0 Then
                        End If
                    Next
                    NoCharts = NoCharts + 1
                    GetNextAvailablePlot = NoCharts
                Else
                    For i = 1 To 6
                        If avail(i) = 1 Then
                        ElseIf avail(i) = 3 Then
                        Else : GetNextAvailablePlot = i
                            Exit Function
                        End If
                    Next
                    If i = 7 Then GetNextAvailablePlot = 1
                End If


            End Function

        End Class


    End Class
    Partial Public Class tarpGroupCollection
        Inherits CollectionBase
        Public NodesResolved As Boolean

        ''' <summary>
        ''' Appends a group under ParentGroupName and returns True only once the group is in the
        ''' list. GroupLevel is the parent's level plus one. FullGroupName joins the ancestors'
        ''' names with ":", built from the ParentGroup links, so adding "C" under "B" whose parent
        ''' is "A" gives "A:B:C". Parents are looked up through the name indexer, so the parent must
        ''' already be in the list.
        ''' </summary>
        Public Function Add(ByVal NewName As String, Optional ByVal ParentGroupName As String = "Root", Optional ByVal DoNotAddToTree As Boolean = False) As Boolean
            Dim NewGroup As New tarpGroup
            Add = False
            ' A positive preference is a hard limit on depth. A negative value means no limit and
            ' records the deepest level reached as a negative number. Zero matches neither test
            ' below, so it neither limits nor changes anything.
            Dim MaxAllowableGroupLevel As Integer = tarpPreference.MaxAllowableGroupLevel

            NewGroup.GroupName = NewName
            NewGroup.ParentGroup = ParentGroupName

            If (Environ("COMPUTERNAME") <> "BRIRENEX2") And 0 Then
                If ParentGroupName = "Root" Then
                    NewGroup.GroupLevel = 1
                    NewGroup.FullGroupName = NewName

                ElseIf Me(ParentGroupName).GroupLevel = 1 Then
                    NewGroup.GroupLevel = 2
                    NewGroup.FullGroupName = ParentGroupName & ":" & NewName

                ElseIf Me(ParentGroupName).GroupLevel = 2 Then
                    NewGroup.GroupLevel = 3
                    NewGroup.FullGroupName = Me(ParentGroupName).ParentGroup & ":" _
                      & ParentGroupName & ":" & NewName
                ElseIf Me(ParentGroupName).GroupLevel = 3 Then
                    MsgBox("Groups may not be added below the third level")
                    Exit Function
                End If

            Else


                If ParentGroupName = "Root" Then
                    NewGroup.GroupLevel = 1
                    NewGroup.FullGroupName = NewName

                ElseIf Me(ParentGroupName).GroupLevel = 1 Then
                    ' With a limit of exactly 1, a second-level group is refused. With the
                    ' negative setting -1, the recorded depth becomes -2.
                    If MaxAllowableGroupLevel <= 1 And MaxAllowableGroupLevel > 0 Then
                        MsgBox("Groups may not be added below the first level.  Change the maximum" & vbCrLf _
                        & "allowable group level under Preferences to greater than one or Auto" & vbCrLf _
                        & "to allow groups to be added below this level")
                        Exit Function
                    ElseIf MaxAllowableGroupLevel >= -1 And MaxAllowableGroupLevel < 0 Then
                        MaxAllowableGroupLevel = -2
                    End If
                    NewGroup.GroupLevel = 2
                    NewGroup.FullGroupName = ParentGroupName & ":" & NewName

                ElseIf Me(ParentGroupName).GroupLevel = 2 Then
                    If MaxAllowableGroupLevel <= 2 And MaxAllowableGroupLevel > 0 Then
                        MsgBox("Groups may not be added below the second level.  Change the maximum" & vbCrLf _
                        & "allowable group level under Preferences to greater than two or Auto" & vbCrLf _
                        & "to allow groups to be added below this level")
                        Exit Function
                    ElseIf MaxAllowableGroupLevel >= -2 And MaxAllowableGroupLevel < 0 Then
                        MaxAllowableGroupLevel = -3
                    End If
                    NewGroup.GroupLevel = 3
                    NewGroup.FullGroupName = Me(ParentGroupName).ParentGroup & ":" _
                      & ParentGroupName & ":" & NewName
                ElseIf Me(ParentGroupName).GroupLevel = 3 Then
                    If MaxAllowableGroupLevel <= 3 And MaxAllowableGroupLevel > 0 Then
                        MsgBox("Groups may not be added below the third level.  Change the maximum" & vbCrLf _
                        & "allowable group level under Preferences to greater than three or Auto" & vbCrLf _
                        & "to allow groups to be added below this level")
                        Exit Function
                    ElseIf MaxAllowableGroupLevel >= -3 And MaxAllowableGroupLevel < 0 Then
                        MaxAllowableGroupLevel = -4
                    End If
                    NewGroup.GroupLevel = 4
                    NewGroup.FullGroupName = Me(Me(ParentGroupName).ParentGroup).ParentGroup _
                    & ":" & Me(ParentGroupName).ParentGroup _
                    & ":" & ParentGroupName _
                    & ":" & NewName
                ElseIf Me(ParentGroupName).GroupLevel = 4 Then
                    If MaxAllowableGroupLevel <= 4 And MaxAllowableGroupLevel > 0 Then
                        MsgBox("Groups may not be added below the fourth level.  Change the maximum" & vbCrLf _
                        & "allowable group level under Preferences to greater than four or Auto" & vbCrLf _
                        & "to allow groups to be added below this level")
                        Exit Function
                    ElseIf MaxAllowableGroupLevel >= -4 And MaxAllowableGroupLevel < 0 Then
                        MaxAllowableGroupLevel = -5
                    End If
                    NewGroup.GroupLevel = 5
                    NewGroup.FullGroupName = Me(Me(Me(ParentGroupName).ParentGroup).ParentGroup).ParentGroup _
                    & ":" & Me(Me(ParentGroupName).ParentGroup).ParentGroup _
                    & ":" & Me(ParentGroupName).ParentGroup _
                    & ":" & ParentGroupName _
                    & ":" & NewName
                Else
                    ' Parents at level 5, or with any level outside 1 to 4, cannot take children,
                    ' which caps the tree at five levels.
                    MsgBox("Groups may not be added below the fifth level.")
                    Exit Function
                End If
                ' Saves the possibly deepened negative value back to the shared preference, so
                ' later calls and MakeGroupsFromSubmodels see it.
                tarpPreference.MaxAllowableGroupLevel = MaxAllowableGroupLevel
            End If

            ' Reached only after every depth check has passed. Each refusal above leaves the list
            ' and tree untouched and returns False.
            List.Add(NewGroup)
            Add = True
            If IsNothing(LinearCombinationCalc) Then
            End If
            If Not DoNotAddToTree Then
                ' Top-level groups hang under the "Groups" tree node, and deeper ones under their
                ' parent's node, whose text is the parent's name. Expanding the new node's parent
                ' keeps the added group visible.
                GetNodeFromName(IIf(NewGroup.GroupLevel = 1, "Groups", ParentGroupName)).Nodes.Add(NewName)
                GetNodeFromName(NewName).Parent.Expand()
            End If

        End Function

        ''' <summary>
        ''' Removes a group by exact name. By default it also drops every descendant. With
        ''' DeleteSubgroups False, the descendants move up one level into the removed group's place,
        ''' both in the list and in the tree.
        ''' </summary>
        Public Sub Remove(ByVal GroupName As String, Optional ByVal DeleteSubgroups As Boolean = True)
            Dim i As Integer
            Dim GroupIndex As Integer
            Dim TreeNodeIndex As Integer
            Dim GroupLevel As Byte
            Dim ParentGroupName As String
            Dim th As TreeNode
            Dim p As TreeNode

            For i = 0 To Count - 1
                If Me(i).GroupName = GroupName Then
                    GroupIndex = i
                    Exit For
                End If
            Next
            ' The search loop runs to Count only when no name matched, which identifies an unknown
            ' group.
            If i = Count Then
                MsgBox(GroupName & " is not defined as a Group")
                Exit Sub
            End If
            If GroupIndex > Count - 1 Or GroupIndex < 0 Then
                MessageBox.Show("Invalid Index")
                Exit Sub
            End If
            ' Removing the tree node also removes the nodes of its subtree, so only the list
            ' entries need clearing afterwards.
            If DeleteSubgroups Then
                TreeViewControl.Nodes.Remove(GetNodeFromName(Me(GroupIndex).GroupName))
                List.RemoveAt(GroupIndex)
                ' The loop runs backwards so that RemoveAt does not shift entries not yet checked.
                ' A leading ":" lets a match on the first segment work too. For example, ":A:B:C"
                ' is like "*:B:*" when removing B.
                For i = Count - 1 To 0 Step -1
                    If (":" & Me(i).FullGroupName) Like "*:" & GroupName & ":*" Then List.RemoveAt(i)
                Next
            Else
                ' The node position, level, parent name and parent node are captured before
                ' removal, because they cannot be read once the group and its node are gone.
                TreeNodeIndex = GetNodeFromName(Me(GroupIndex).GroupName).Index
                GroupLevel = Me(GroupName).GroupLevel

                ParentGroupName = Me(GroupName).ParentGroup
                p = GetNodeFromName(GroupName).Parent
                TreeViewControl.Nodes.Remove(GetNodeFromName(Me(GroupIndex).GroupName))
                List.RemoveAt(GroupIndex)


                ' GetNodeFromName must find each descendant's new parent node when it is re-added.
                ' That works only when a group comes after its parent in the list, which is the
                ' order Add and MakeGroupsFromSubmodels create.
                For i = 0 To Count - 1
                    If (":" & Me(i).FullGroupName) Like "*:" & GroupName & ":*" Then
                        Me(i).GroupLevel = Me(i).GroupLevel - 1
                        ' Drops the removed segment from the path. Removing B from "A:B:C" turns
                        ' ":A:B:C" into ":A:C", and Mid from 2 strips the added colon, giving
                        ' "A:C".
                        Me(i).FullGroupName = Mid(ReplaceString(":" & Me(i).FullGroupName, ":" & GroupName & ":", ":"), 2)
                        If Me(i).ParentGroup = GroupName Then
                            Me(i).ParentGroup = ParentGroupName
                        End If

                        ' Former direct children are reinserted at the removed group's place, in
                        ' list order. Deeper descendants get a tree node under their updated
                        ' parent's node.
                        If Me(i).GroupLevel = GroupLevel Then
                            th = New TreeNode
                            th.Text = Me(i).GroupName
                            p.Nodes.Insert(TreeNodeIndex, th)
                            TreeNodeIndex = TreeNodeIndex + 1
                        Else
                            GetNodeFromName(Me(i).ParentGroup).Nodes.Add(Me(i).GroupName)
                        End If
                    End If
                Next i

            End If

        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As tarpGroup
            Get
                Return CType(List(index), tarpGroup)
            End Get
        End Property

        ''' <summary>
        ''' Case-sensitive linear search by short name that returns the first match. On a miss it
        ''' shows a message and returns a new group that is not in the collection, so changes made
        ''' to it are not kept.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal GroupName As String) As tarpGroup
            Get
                Dim i As Integer
                For i = 0 To Count - 1
                    If CType(List(i), tarpGroup).GroupName = GroupName Then Return CType(List(i), tarpGroup)
                Next
                MsgBox("Group " & GroupName & " not found..")
                Return New tarpGroup
            End Get
        End Property

        Public Sub Properties()
        End Sub
        ''' <summary>
        ''' Builds groups from node names in the data set's sorted list. The text before the first
        ''' "." is a colon-separated group path, and a leading "-" on a segment or node name is
        ''' dropped. Groups are created level by level, each under the group of the previous
        ''' segment. The deepest group receives the nodes that share that prefix. Nothing happens
        ''' while IsRunning is set.
        ''' </summary>
        Public Sub MakeGroupsFromSubmodels(ByRef SelectedDataSet As tarpDataSetCollection.tarpDataSet)

            If IsRunning Then Exit Sub

            On Error GoTo l1
            Dim i, G As Integer
            Dim Group() As String
            Dim tokens() As String
            Dim first() As Integer
            Dim last() As Integer
            Dim NoGroups As Integer
            Dim thisName As String
            ' Group, first and last are parallel arrays. They hold each distinct prefix and the
            ' indexes of its first and last node in NodeListSorted, and grow by 100 whenever they
            ' fill up.
            ReDim Group(500)
            ReDim first(500)
            ReDim last(500)
            NoGroups = 0

            With SelectedDataSet
                If Not IsNothing(.NodeListSorted) Then
                    If Not IsNothing(.NodeListSorted(.NodeListSorted.GetUpperBound(0))) Then
                    Else
                        i = 1
                    End If
                End If
                If i = 1 Then Debugger.Break()
                ' A sorted list with a single entry yields no groups.
                If .NodeListSorted.GetUpperBound(0) = 0 Then Exit Sub
                For i = 0 To .NodeListSorted.GetUpperBound(0)
                    ' Names without a "." belong to no group and are skipped. Prefixes are
                    ' compared without regard to case.
                    If .NodeListSorted(i).IndexOf(".") <> -1 Then
                        thisName = .NodeListSorted(i).Substring(0, .NodeListSorted(i).IndexOf("."))
                        For G = 0 To NoGroups - 1
                            If thisName.ToUpper = Group(G).ToUpper Then Exit For
                        Next

                        'Below this line assumes that if a subnode appears before the Parent, the parent will sorted first.
                        If G = NoGroups Then
                            If NoGroups > Group.GetUpperBound(0) Then
                                ReDim Preserve Group(NoGroups + 100)
                                ReDim Preserve first(NoGroups + 100)
                                ReDim Preserve last(NoGroups + 100)
                            End If
                            Group(NoGroups) = thisName
                            first(NoGroups) = i
                            last(NoGroups) = i
                            NoGroups = NoGroups + 1
                        Else
                            ' Extends the newest group rather than group G. This gives the right
                            ' range only when nodes with the same prefix are adjacent in the
                            ' sorted list.
                            last(NoGroups - 1) = i
                        End If
                    End If
                Next
                ' Trims the arrays to the groups found. With none found, they become empty and the
                ' loops below do nothing.
                ReDim Preserve Group(NoGroups - 1)
                ReDim Preserve first(NoGroups - 1)
                ReDim Preserve last(NoGroups - 1)
                Dim ThisLevel As Byte
                Dim max As Byte
                Dim maxGroupLevel As Integer
                ' The negative setting allows the full five levels. A positive limit stops the
                ' level loop there, and a limit of zero creates no groups.
                If tarpPreference.MaxAllowableGroupLevel < 0 Then
                    max = 5
                Else
                    max = tarpPreference.MaxAllowableGroupLevel
                End If
                Dim SubName As String
                Dim TokensAndDelimiters As String
                Dim PN As String
                Dim ThisHasLevel As Boolean
                Dim ParentExists As Boolean


                ' Working one level at a time across all prefixes means every parent is added
                ' before any of its children. That lets Add find the parent and gives each child
                ' its correct level.
                For ThisLevel = 1 To max

                    For G = 0 To NoGroups - 1
                        TokensAndDelimiters = ":"

                        ' tokens holds the path segments and maxGroupLevel their count. A prefix
                        ' shallower than the current level is skipped on this pass.
                        tokens = ParseString(Group(G), TokensAndDelimiters, maxGroupLevel, True)
                        If maxGroupLevel >= ThisLevel Then

                            SubName = tokens(ThisLevel - 1)
                            ' A leading "-" is removed both from the name used here and from the
                            ' token itself. That keeps a later comparison with the last token
                            ' consistent.
                            If SubName.Substring(0, 1) = "-" Then
                                SubName = SubName.Substring(1)
                                tokens(ThisLevel - 1) = tokens(ThisLevel - 1).Substring(1)
                            End If
                            ' The first segment hangs under "Root", as Add expects. Deeper
                            ' segments use the previous segment, with its own "-" removed, as
                            ' parent.
                            If ThisLevel = 1 Then
                                PN = "Root"
                            Else : PN = tokens(ThisLevel - 2)
                                If PN.StartsWith("-") Then PN = PN.Substring(1)
                            End If

                            ThisHasLevel = False
                            ParentExists = False
                            If PN = "Root" Then ParentExists = True
                            ' Checks in one pass whether the parent is already a group and whether
                            ' this segment exists as a group, matching by exact name.
                            For i = 0 To Me.Count - 1
                                If Me(i).GroupName = PN Then ParentExists = True
                                If Me(i).GroupName = SubName Then ThisHasLevel = True
                            Next i
                            If Count = 0 Then ThisHasLevel = False

                            ' A new group is added with tree nodes. When it is the path's last
                            ' segment it also gets the node names, copied from index 1 onward, so
                            ' a range from 10 to 12 fills NodesInGroup(1) to NodesInGroup(3).
                            If ParentExists And Not ThisHasLevel Then
                                Me.Add(SubName, PN, False)
                                If SubName = tokens(maxGroupLevel - 1) Then
                                    ReDim Preserve Me(Count - 1).NodesInGroup(last(G) - first(G) + 1)
                                    For i = first(G) To last(G)
                                        If Not (.NodeListSorted(i).Substring(0, 1) = "-") Then
                                            Me(Count - 1).NodesInGroup(i + 1 - first(G)) _
                                            = .NodeListSorted(i)
                                        Else
                                            Me(Count - 1).NodesInGroup(i + 1 - first(G)) _
                                            = .NodeListSorted(i).Substring(1)
                                        End If
                                    Next i
                                End If
                            ElseIf ParentExists And SubName = tokens(maxGroupLevel - 1) Then
                                ' For an existing leaf group the node list is reallocated without
                                ' Preserve. It is replaced by this prefix's nodes, not merged with
                                ' them.
                                ReDim Me(SubName).NodesInGroup(last(G) - first(G) + 1)
                                For i = first(G) To last(G)
                                    If Not (.NodeListSorted(i).Substring(0, 1) = "-") Then
                                        Me(SubName).NodesInGroup(i + 1 - first(G)) _
                                        = .NodeListSorted(i)
                                    Else
                                        Me(SubName).NodesInGroup(i + 1 - first(G)) _
                                          = .NodeListSorted(i).Substring(1)
                                    End If
                                Next i
                            End If
                        End If

                    Next G
                Next ThisLevel

            End With
            Exit Sub
' Any runtime error lands here and ends the build, leaving the groups created so far in place.
l1:
            Debugger.Break()
            MsgBox("Error occurred in tarpGroupCollection.MakeGroupsFromSubmodels" & vbCrLf & Err.Description)
        End Sub

    End Class

End Class
