' Builds the local-group and local-parameter time series for one data set. The first stage
' flattens a group tree of up to five nesting levels into three parallel lists: group names,
' display levels, and "|"-joined node names. Entries with no nodes are then dropped. For most
' source parameters the second stage sums node data per entry and timestep into LocalGroupData,
' and turns "T" sums into weighted means. It then fills LocalParameterData with difference, min
' and max series, and both outputs are unit-converted. A "Sink" source parameter is handed to
' GroupAndParamCalculationWithArguments, and G, GL and GR get only the flattened lists.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class tarpSession
    Inherits System.Windows.Forms.Control
    Partial Public Class tarpDataSetCollection
        Inherits System.Collections.CollectionBase
        Partial Public Class tarpDataSet
            ''' <summary>
            ''' Reads LocalGroups, NoTimesteps, GetDataPoint and the weighting files. It writes
            ''' LocalGroupList, LocalGroupLevel, LocalGroupData, LocalParameterList and
            ''' LocalParameterData, and creates LocalParameters if it is still Nothing. The group
            ''' lists must be built before the data loops because those loops index the lists by the
            ''' same entry number.
            ''' </summary>
            Public Sub CalculateLocalGroupsAndParameters()
                'This function uses arrays to replace the collections originally used in this function
                Dim NoOfNodes As Integer
                ' Holds one value read from GetDataPoint for a node and timestep before it is
                ' added, compared or subtracted.
                Dim CLine As Single
                Dim CurrentNode As Integer
                ' For "T" this collects unweighted sums next to the weighted ones, so a group
                ' whose weights add to zero can still fall back to a plain mean. It is resized to
                ' match LocalGroupData.
                Dim ConvertData(,) As Single = New Single(0, 0) {}
                'these matrices are used to read (and calc) data in LOCAL groups and LOCAL parameters.
                Dim i, i2, i3, i4, i5 As Integer
                ' ILoc is the next free slot in the flattened lists while the tree is walked.
                ' Afterwards it becomes the last valid index, and the data and parameter loops use
                ' it as their upper bound.
                Dim ILoc As Integer = 0
                ' With no groups or a negative timestep count, the method returns before logging
                ' anything, and any arrays from an earlier run are left as they were.
                If LocalGroups.Count = 0 Then Exit Sub
                If NoTimesteps < 0 Then Exit Sub
                ' Any runtime error after this point jumps to ErrorHandler, which shows a message
                ' box, logs the failure and ends the method. Arrays filled up to that point stay
                ' as they are.
                On Error GoTo ErrorHandler
                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine(SheetName & "-" & SourceParameter & ": CalculateLocalGroupsAndParameters")
                    'write the record type to the log file
                    CoverLogStream.Flush()
                End If

                Dim j, k, l, m As Integer
                ' Each total holds the first slot of the group currently open at that nesting
                ' depth. Deeper loops use it to append their nodes to the offset-0 slot of every
                ' ancestor.
                Dim CumulativeTotal1, CumulativeTotal2, CumulativeTotal3, CumulativeTotal4, CumulativeTotal5 As Integer
                Dim NodeNo As Integer
                Dim ParamNo As Integer
                Dim WeightingNodeIndex As Integer

                'This code is used to fill a list of Local Groups, and level associations

                Dim GroupLevels As Byte
                ' A positive preference value fixes the number of levels. Otherwise the deepest
                ' GroupLevel found among the groups is used, so groups with GroupLevel 0 alone
                ' give zero levels and no slots.
                Select Case tarpPreference.MaxAllowableGroupLevel
                    Case Is > 0
                        GroupLevels = tarpPreference.MaxAllowableGroupLevel

                    Case Else
                        GroupLevels = 0
                        For i = 0 To LocalGroups.Count - 1
                            If GroupLevels < LocalGroups(i).GroupLevel Then GroupLevels = LocalGroups(i).GroupLevel
                        Next i
                End Select

                Dim TempPar() As String
                Dim DataArray() As String
                ' A group at level n takes GroupLevels - n + 1 slots, so Count * GroupLevels
                ' entries are always enough. The arrays are trimmed to the used length once the
                ' tree walk ends.
                ReDim LocalGroupList(LocalGroups.Count * GroupLevels)
                ReDim LocalGroupLevel(LocalGroups.Count * GroupLevels)
                ReDim TempPar(LocalGroups.Count * GroupLevels)
                For i = 0 To LocalGroups.Count - 1
                    ' NodesInGroup keeps its nodes from index 1 upward, so the sorted copy is one
                    ' element shorter and starts at 0. With no nodes, the upper bound is 0 and the
                    ' Else branch replaces the copy with a single "" entry.
                    ReDim LocalGroups(i).SortedNodesInGroup(LocalGroups(i).NodesInGroup.GetUpperBound(0) - 1)
                    If LocalGroups(i).NodesInGroup.GetUpperBound(0) > 0 Then
                        For j = 1 To LocalGroups(i).NodesInGroup.GetUpperBound(0)
                            LocalGroups(i).SortedNodesInGroup(j - 1) = LocalGroups(i).NodesInGroup(j)
                        Next j
                        ' Sorts the 0-based copy in place with the LongThenString comparison. The
                        ' last argument is a label naming this group, passed along with the call.
                        Common.QuickSort(LocalGroups(i).SortedNodesInGroup, 0, LocalGroups(i).SortedNodesInGroup.GetUpperBound(0), True, Common.CompareOptions.LongThenString, SheetName & ":CalculateLocalGroupsAndParameters" & LocalGroups(i).GroupName & ".SortedNodesInGroup")
                    Else
                        ReDim LocalGroups(i).SortedNodesInGroup(0)
                        LocalGroups(i).SortedNodesInGroup(0) = ""
                    End If
                    'this sorts the nodes in the group
                    If LocalGroups(i).GroupLevel = 1 Then
                        ' Only level-1 groups start a walk; deeper groups are reached only through
                        ' a ParentGroup name match. A group whose parent is missing, or whose
                        ' level is above five or above GroupLevels, therefore gets no slot.
                        CumulativeTotal1 = ILoc
                        ILoc = ILoc + GroupLevels
                        ' Every level-1 group takes its slots here, including one with no nodes,
                        ' since the condition is always true. Slots left without nodes are removed
                        ' after the walk.
                        If LocalGroups(i).NodesInGroup.GetUpperBound(0) <> 0 Or 1 = 1 Then
                            ' Slot offset j carries display level j. Each slot starts with the
                            ' group's own nodes, and only offset 0 later also receives every
                            ' descendant's nodes. Example with GroupLevels 2, group A (nodes 1, 2)
                            ' and child B (node 3): slot 0 holds A at level 0 with "|1|2|3", slot
                            ' 1 holds A at level 1 with "|1|2", and slot 2 holds B at level 1 with
                            ' "|3".
                            For j = 0 To GroupLevels - 1
                                LocalGroupList(CumulativeTotal1 + j) = LocalGroups(i).GroupName
                                LocalGroupLevel(CumulativeTotal1 + j) = j
                                For NodeNo = 1 To LocalGroups(i).NodesInGroup.GetUpperBound(0)
                                    TempPar(CumulativeTotal1 + j) = TempPar(CumulativeTotal1 + j) & "|" & LocalGroups(i).NodesInGroup(NodeNo)
                                Next NodeNo
                            Next
                        End If

                        ' Searches the whole collection for level-2 children of group i. Children
                        ' are placed depth-first, in the order they appear in LocalGroups.
                        For i2 = 0 To LocalGroups.Count - 1
                            'level at least 1
                            If LocalGroups(i2).GroupLevel = 2 And _
                                LocalGroups(i2).ParentGroup = LocalGroups(i).GroupName And _
                                GroupLevels > 1 Then
                                'is level 2
                                CumulativeTotal2 = ILoc
                                ' A level-2 group needs one slot fewer than its parent, covering
                                ' display levels 1 to GroupLevels - 1. For example, with
                                ' GroupLevels 3, parent A uses slots 0–2 and child B uses slots
                                ' 3–4.
                                ILoc = ILoc + (GroupLevels - 1)
                                If (LocalGroups(i2).NodesInGroup.GetUpperBound(0) <> 0) Or 1 = 1 Then
                                    For j = 0 To GroupLevels - 2
                                        LocalGroupList(CumulativeTotal2 + j) = LocalGroups(i2).GroupName
                                        LocalGroupLevel(CumulativeTotal2 + j) = j + 1
                                        For NodeNo = 1 To LocalGroups(i2).NodesInGroup.GetUpperBound(0)
                                            TempPar(CumulativeTotal2 + j) = TempPar(CumulativeTotal2 + j) & "|" & LocalGroups(i2).NodesInGroup(NodeNo)
                                            ' Only the child's first slot adds its nodes to the
                                            ' parent's offset-0 slot; otherwise the same nodes
                                            ' would be appended once per child slot.
                                            If j = 0 Then
                                                TempPar(CumulativeTotal1 + j) = TempPar(CumulativeTotal1 + j) & "|" & LocalGroups(i2).NodesInGroup(NodeNo)
                                            End If
                                        Next NodeNo
                                    Next
                                End If

                                For i3 = 0 To LocalGroups.Count - 1
                                    'level at least 2
                                    If LocalGroups(i3).GroupLevel = 3 And _
                                        LocalGroups(i3).ParentGroup = LocalGroups(i2).GroupName And _
                                        GroupLevels > 2 Then
                                        'is level 3
                                        CumulativeTotal3 = ILoc
                                        ' A level-3 group takes GroupLevels - 2 slots, with
                                        ' display levels starting at 2.
                                        ILoc = ILoc + (GroupLevels - 2)
                                        If LocalGroups(i3).NodesInGroup.GetUpperBound(0) <> 0 Or 1 = 1 Then
                                            For j = 0 To GroupLevels - 3
                                                LocalGroupList(CumulativeTotal3 + j) = LocalGroups(i3).GroupName
                                                LocalGroupLevel(CumulativeTotal3 + j) = j + 2
                                                For NodeNo = 1 To LocalGroups(i3).NodesInGroup.GetUpperBound(0)
                                                    TempPar(CumulativeTotal3 + j) = TempPar(CumulativeTotal3 + j) & "|" & LocalGroups(i3).NodesInGroup(NodeNo)
                                                    ' The same j = 0 rule copies level-3 nodes into the
                                                    ' first slot of both the level-2 parent and the
                                                    ' level-1 ancestor. Those slots therefore always
                                                    ' hold the whole subtree.
                                                    If j = 0 Then
                                                        TempPar(CumulativeTotal2 + j) = TempPar(CumulativeTotal2 + j) & "|" & LocalGroups(i3).NodesInGroup(NodeNo)
                                                    End If
                                                    If j = 0 Then
                                                        TempPar(CumulativeTotal1 + j) = TempPar(CumulativeTotal1 + j) & "|" & LocalGroups(i3).NodesInGroup(NodeNo)
                                                    End If
                                                Next NodeNo
                                            Next
                                        End If

                                        For i4 = 0 To LocalGroups.Count - 1
                                            If LocalGroups(i4).GroupLevel = 4 And _
                                                LocalGroups(i4).ParentGroup = LocalGroups(i3).GroupName And _
                                                GroupLevels > 3 Then

                                                CumulativeTotal4 = ILoc
                                                ' A level-4 group takes GroupLevels - 3 slots, with
                                                ' display levels starting at 3.
                                                ILoc = ILoc + (GroupLevels - 3)
                                                If (LocalGroups(i4).NodesInGroup.GetUpperBound(0) <> 0) Or 1 = 1 Then
                                                    For j = 0 To GroupLevels - 4
                                                        LocalGroupList(CumulativeTotal4 + j) = LocalGroups(i4).GroupName
                                                        LocalGroupLevel(CumulativeTotal4 + j) = j + 3
                                                        For NodeNo = 1 To LocalGroups(i4).NodesInGroup.GetUpperBound(0)
                                                            TempPar(CumulativeTotal4 + j) = TempPar(CumulativeTotal4 + j) & "|" & LocalGroups(i4).NodesInGroup(NodeNo)
                                                            ' The level-4 nodes are added once to the offset-0
                                                            ' slot of each of the three ancestors.
                                                            If (j = 0) Then
                                                                TempPar(CumulativeTotal3 + j) = TempPar(CumulativeTotal3 + j) & "|" & LocalGroups(i4).NodesInGroup(NodeNo)
                                                            End If
                                                            If (j = 0) Then
                                                                TempPar(CumulativeTotal2 + j) = TempPar(CumulativeTotal2 + j) & "|" & LocalGroups(i4).NodesInGroup(NodeNo)
                                                            End If
                                                            If j = 0 Then
                                                                TempPar(CumulativeTotal1 + j) = TempPar(CumulativeTotal1 + j) & "|" & LocalGroups(i4).NodesInGroup(NodeNo)
                                                            End If
                                                        Next NodeNo
                                                    Next
                                                End If


                                                For i5 = 0 To LocalGroups.Count - 1
                                                    If LocalGroups(i5).GroupLevel = 5 And _
                                                        LocalGroups(i5).ParentGroup = LocalGroups(i4).GroupName And _
                                                        GroupLevels > 4 Then
                                                        'is level 5
                                                        CumulativeTotal5 = ILoc
                                                        ' A level-5 group takes GroupLevels - 4 slots, with
                                                        ' display levels starting at 4. No deeper level is
                                                        ' searched, so any level-6 group is never placed.
                                                        ILoc = ILoc + (GroupLevels - 4)
                                                        If (LocalGroups(i5).NodesInGroup.GetUpperBound(0) <> 0) Or 1 = 1 Then
                                                            For j = 0 To GroupLevels - 5
                                                                LocalGroupList(CumulativeTotal5 + j) = LocalGroups(i5).GroupName
                                                                LocalGroupLevel(CumulativeTotal5 + j) = j + 4
                                                                For NodeNo = 1 To LocalGroups(i5).NodesInGroup.GetUpperBound(0)
                                                                    TempPar(CumulativeTotal5 + j) = TempPar(CumulativeTotal5 + j) & "|" & LocalGroups(i5).NodesInGroup(NodeNo)
                                                                    ' The level-5 nodes are added once to the offset-0
                                                                    ' slot of each of the four ancestors.
                                                                    If j = 0 Then TempPar(CumulativeTotal4 + j) = TempPar(CumulativeTotal4 + j) & "|" & LocalGroups(i5).NodesInGroup(NodeNo)
                                                                    If j = 0 Then TempPar(CumulativeTotal3 + j) = TempPar(CumulativeTotal3 + j) & "|" & LocalGroups(i5).NodesInGroup(NodeNo)
                                                                    If j = 0 Then TempPar(CumulativeTotal2 + j) = TempPar(CumulativeTotal2 + j) & "|" & LocalGroups(i5).NodesInGroup(NodeNo)
                                                                    If j = 0 Then TempPar(CumulativeTotal1 + j) = TempPar(CumulativeTotal1 + j) & "|" & LocalGroups(i5).NodesInGroup(NodeNo)
                                                                Next NodeNo
                                                            Next
                                                        End If

                                                    End If
                                                Next i5
                                            End If
                                        Next i4
                                    End If
                                Next i3
                            End If
                        Next i2
                    End If
                Next i

                ' ILoc pointed one past the last slot used. Decrementing it gives the last used
                ' index, and the three lists are trimmed to that length. With zero slots, ILoc
                ' becomes -1 and the arrays become empty.
                ILoc = ILoc - 1
                ReDim Preserve LocalGroupList(ILoc)
                ReDim Preserve LocalGroupLevel(ILoc)
                ReDim Preserve TempPar(ILoc)
                ' Each appended node name started with "|", so dropping the first character leaves
                ' a plain "|"-separated list. Slots that never received a node are still Nothing
                ' and become "".
                For i = 0 To ILoc
                    If IsNothing(TempPar(i)) Then
                        TempPar(i) = ""
                    Else : TempPar(i) = TempPar(i).Substring(1)
                    End If
                Next i

                'Remove the entries that have no nodes
                i = 0
                ' Compacts the lists in place while keeping their order: i is the write index and
                ' j the read index. For example, "1|2", "", "3" becomes "1|2", "3", and ILoc ends
                ' at 1. An empty offset-0 slot means the group and all its descendants have no
                ' nodes, so its other slots are empty too.
                For j = 0 To ILoc
                    If TempPar(j) = "" Then
                    Else
                        If j = i Then
                        Else
                            LocalGroupList(i) = LocalGroupList(j)
                            LocalGroupLevel(i) = LocalGroupLevel(j)
                            TempPar(i) = TempPar(j)
                        End If
                        i = i + 1
                    End If
                Next j
                ILoc = i - 1
                ReDim Preserve LocalGroupList(ILoc)
                ReDim Preserve LocalGroupLevel(ILoc)
                ReDim Preserve TempPar(ILoc)

                'This is a subrutine to fill the data array with the values needed for a Local Group calculation
                With Me
                    ' Group series and parameters are computed only for source parameters other
                    ' than G, GL, GR and Sink. Sink is handed off in the ElseIf branch, and G, GL
                    ' and GR keep only the flattened lists.
                    If Not (.SourceParameter = "G" Or .SourceParameter = "GL" Or .SourceParameter = "GR" Or .SourceParameter = "Sink") Then
                        ReDim Preserve .LocalGroupList(ILoc)
                        ReDim Preserve .LocalGroupLevel(ILoc)
                        ' Plain ReDim without Preserve clears both arrays to 0, so the sums below
                        ' start from zero on every call. The arrays are indexed by list entry,
                        ' then timestep.
                        ReDim .LocalGroupData(ILoc, .NoTimesteps - 1)
                        ReDim ConvertData(ILoc, .NoTimesteps - 1)

                        Dim Weighting As Single
                        ' Weightsum and Nodesum are per-entry totals of weight and of found nodes.
                        ' They become the divisors for the weighted and unweighted means.
                        Dim Weightsum() As Single = New Single(ILoc) {}
                        Dim Nodesum() As Single = New Single(ILoc) {}

                        For j = 0 To ILoc
                            'To get to here, we have an array of numbers (TempPar)
                            'which contains the numbers
                            DataArray = Common.ParseString(TempPar(j), "|", NoOfNodes, True)
                            'NoOfNodes here is the number of items in the string

                            For k = 0 To NoOfNodes - 1
                                ' A node name that is not found is retried with a leading "-". A
                                ' node found in neither form adds nothing to the data or to either
                                ' sum.
                                NodeNo = GetNodeIndex(DataArray(k))
                                If NodeNo = -1 Then NodeNo = GetNodeIndex("-" & DataArray(k))
                                If NodeNo = -1 Then
                                    'skip if a node is not found

                                Else
                                    'Do the weighting
                                    'If no weighting file exists, all nodes are equally significant
                                    If IsNothing(AdditionalFiles.WeightingNodes) Then
                                        Weighting = 1.0#
                                    Else
                                        If AdditionalFiles.WeightingNodes(0) = "*" Then
                                            Weighting = 1.0#
                                        Else
                                            'Data has been read in but it may not contain information about the node we are looking at
                                            WeightingNodeIndex = Common.BinarySearch(DataArray(k), tarpSession.AdditionalFiles.WeightingNodes, CType(0, Common.CompareOptions), -1S, 0)
                                            If WeightingNodeIndex = -1 Then
                                                Weighting = 0.0#
                                            Else
                                                Weighting = tarpSession.AdditionalFiles.WeightingValues(WeightingNodeIndex)
                                            End If
                                        End If
                                    End If
                                    ' A zero-weight node still raises Nodesum, so it counts toward
                                    ' the unweighted fallback mean even though it adds nothing to
                                    ' Weightsum.
                                    Weightsum(j) = Weightsum(j) + Weighting
                                    Nodesum(j) = Nodesum(j) + 1.0#

                                    CurrentNode = NodeNo
                                    If CurrentNode = -1 Then System.Diagnostics.Debugger.Break()
                                    For l = 0 To .NoTimesteps - 1
                                        CLine = .GetDataPoint(CurrentNode, l)
                                        ' "T" gathers a weighted sum plus an unweighted sum. Every
                                        ' other parameter gathers a plain sum over the group's
                                        ' nodes and is never divided, so its group value is a
                                        ' total, not a mean.
                                        If .SourceParameter = "T" Then
                                            'Use the weighting value to get a better mean temperature for the group
                                            .LocalGroupData(j, l) = .LocalGroupData(j, l) + CLine * Weighting
                                            ConvertData(j, l) = ConvertData(j, l) + CLine * 1
                                        Else
                                            .LocalGroupData(j, l) = .LocalGroupData(j, l) + CLine
                                        End If
                                    Next l

                                End If
                            Next k
                            'Find the mean value for the group Data
                            If .SourceParameter = "T" Then
                                ' Example: nodes at 10 and 20 with weights 1 and 3 give 70 / 4 =
                                ' 17.5. If both weights are 0 and the preference is set, the
                                ' result is the plain mean 30 / 2 = 15. Without the preference, a
                                ' zero Weightsum gives 0 / 0, which for Single is NaN rather than
                                ' an error.
                                If Weightsum(j) = 0 And tarpPreference.ReturnUnweightedForZeroWeightingSum Then
                                    'This adds the unweighted versions.  A better version would need to use the no cat data
                                    'Nodesum is used here incase all nodes are weighted 0
                                    For l = 0 To .NoTimesteps - 1
                                        .LocalGroupData(j, l) = ConvertData(j, l) / Nodesum(j)
                                    Next l
                                Else
                                    For l = 0 To .NoTimesteps - 1
                                        .LocalGroupData(j, l) = .LocalGroupData(j, l) / Weightsum(j)
                                    Next l
                                End If
                            End If
                            'Convert the data to user set units.
                            For l = 0 To .NoTimesteps - 1
                                'if converting to the same units, don't bother cycling through the routine!
                                'Only the two values that differ need to be checked
                                If ((.ConvertParam1From <> .ConvertParam1To) Or (.ConvertParam2From <> .ConvertParam2To)) Then
                                    ' Temperatures use a linear scale and offset from table 1,
                                    ' such as scale 2 and offset 5 turning 10 into 25. "Q" scales
                                    ' by table 2. "Q""" scales by table 2 for the first unit pair
                                    ' and divides by table 3 for the second pair. "C" scales by
                                    ' table 6.
                                    If .SourceParameter = "T" Then
                                        .LocalGroupData(j, l) = (.LocalGroupData(j, l) * .ConversionArray(1, .ConvertParam1From, .ConvertParam1To, 0)) + .ConversionArray(1, .ConvertParam1From, .ConvertParam1To, 1)
                                    ElseIf .SourceParameter = "Q" Then
                                        .LocalGroupData(j, l) = (.LocalGroupData(j, l) * .ConversionArray(2, .ConvertParam1From, .ConvertParam1To, 0))
                                    ElseIf .SourceParameter = "Q""" Then
                                        .LocalGroupData(j, l) = (.LocalGroupData(j, l) * .ConversionArray(2, .ConvertParam1From, .ConvertParam1To, 0)) / .ConversionArray(3, .ConvertParam2From, .ConvertParam2To, 0)
                                    ElseIf .SourceParameter = "G" Then
                                        If .NodeTypeList(j) = "L" Then
                                            .LocalGroupData(j, l) = .LocalGroupData(j, l) * .ConversionArray(4, .ConvertParam1From, .ConvertParam1To, 0)
                                        Else
                                            .LocalGroupData(j, l) = .LocalGroupData(j, l) * .ConversionArray(3, .ConvertParam1From, .ConvertParam1To, 0)
                                        End If
                                    ElseIf .SourceParameter = "C" Then
                                        .LocalGroupData(j, l) = (.LocalGroupData(j, l) * .ConversionArray(6, .ConvertParam1From, .ConvertParam1To, 0))
                                    End If
                                End If
                            Next l
                        Next j
                        'This next bit is for the local parameters...
                        If IsNothing(LocalParameters) Then

                            LocalParameters = New tarpParameterCollection
                            'fills the local parameters collection with parameters for local groups
                            LocalParameters.MakeMaxMinParameters(LocalGroups)
                        End If
                        ' Plain ReDim clears the parameter arrays on each call, so the seed values
                        ' set next always take effect.
                        ReDim .LocalParameterData(LocalParameters.Count - 1, Me.NoTimesteps - 1)
                        ReDim .LocalParameterList(LocalParameters.Count - 1)
                        For j = 0 To LocalParameters.Count - 1
                            .LocalParameterList(j) = LocalParameters.Item(j).ParameterName
                            For k = 0 To Me.NoTimesteps - 1
                                ' Minimum series start at +infinity and maximum series at
                                ' -infinity, so the first real value replaces the seed. A series
                                ' with no matching node or group keeps its seed. Differences and
                                ' other types start at 0.
                                Select Case LocalParameters(j).ParameterType
                                    Case ParameterTypes.MinGroup, ParameterTypes.MinNodes
                                        .LocalParameterData(j, k) = Single.PositiveInfinity
                                    Case ParameterTypes.MaxGroup, ParameterTypes.MaxNodes
                                        .LocalParameterData(j, k) = Single.NegativeInfinity
                                    Case Else
                                        .LocalParameterData(j, k) = 0.0#
                                End Select
                            Next k
                        Next j
                        'Gather parameter data for all local parameters
                        For ParamNo = 0 To LocalParameters.Count - 1
                            With LocalParameters.Item(ParamNo)
                                Select Case .ParameterType
                                    Case ParameterTypes.Difference
                                        ' NodesInParameter starts at index 1. The first node's
                                        ' value is copied, and each later node's value is
                                        ' subtracted from it: nodes at 50 and 20 give 30. If the
                                        ' first node is missing, the series stays at 0 and the
                                        ' later values are subtracted from 0.
                                        For k = 1 To .NodesInParameter.GetUpperBound(0)
                                            CurrentNode = GetNodeIndex(.NodesInParameter(k))
                                            If CurrentNode = -1 Then
                                            Else
                                                For m = 0 To Me.NoTimesteps - 1
                                                    CLine = GetDataPoint(CurrentNode, m)
                                                    If (k = 1) Then
                                                        Me.LocalParameterData(ParamNo, m) = CLine
                                                    Else
                                                        Me.LocalParameterData(ParamNo, m) = Me.LocalParameterData(ParamNo, m) - CLine
                                                    End If
                                                Next m
                                            End If
                                        Next k
                                    ' Group names are matched without regard to case, against the
                                    ' first list entry with that name. That entry is the group's
                                    ' offset-0 slot, whose nodes include every descendant, so the
                                    ' minimum or maximum spans the whole subtree.
                                    Case ParameterTypes.MinGroup, ParameterTypes.MaxGroup
                                        For k = 1 To .NodesInParameter.GetUpperBound(0)
                                            For i = 0 To ILoc
                                                If .NodesInParameter(k).ToUpper = LocalGroupList(i).ToUpper Then
                                                    Exit For
                                                End If
                                            Next i
                                            ' The loop leaves i at ILoc + 1 only when no name
                                            ' matched. That group is then skipped and the k loop
                                            ' goes on to the parameter's next group.
                                            If i = ILoc + 1 Then
                                                'we didn't find a match on the groupname for this parameter.
                                                Continue For
                                            Else
                                                ' Splits the matched entry's node list on "|";
                                                ' NoOfNodes receives the item count.
                                                DataArray = Common.ParseString(TempPar(i), "|", NoOfNodes, True)
                                                For l = 0 To NoOfNodes - 1
                                                    ' Unlike the group-mean loop, a name that is not
                                                    ' found is not retried with a "-" prefix, and raw
                                                    ' unweighted data points are compared here.
                                                    CurrentNode = GetNodeIndex(DataArray(l))
                                                    If CurrentNode = -1 Then
                                                    Else
                                                        'cycle over all nodes in the group
                                                        For m = 0 To Me.NoTimesteps - 1
                                                            CLine = GetDataPoint(CurrentNode, m)
                                                            If LocalParameters(ParamNo).ParameterType = ParameterTypes.MinGroup Then
                                                                If (Me.LocalParameterData(ParamNo, m) > CLine) Then
                                                                    Me.LocalParameterData(ParamNo, m) = CLine
                                                                End If
                                                            ElseIf LocalParameters(ParamNo).ParameterType = ParameterTypes.MaxGroup Then
                                                                If (Me.LocalParameterData(ParamNo, m) < CLine) Then
                                                                    Me.LocalParameterData(ParamNo, m) = CLine
                                                                End If
                                                            End If
                                                        Next m
                                                    End If
                                                Next l
                                            End If
                                        Next k
                                    ' Node-based minimum and maximum use the parameter's own
                                    ' 1-based node list, not a group entry, with each node looked
                                    ' up directly.
                                    Case ParameterTypes.MinNodes, ParameterTypes.MaxNodes
                                        For k = 1 To .NodesInParameter.GetUpperBound(0)
                                            CurrentNode = GetNodeIndex(.NodesInParameter(k))
                                            If CurrentNode = -1 Then
                                            Else
                                                For m = 0 To Me.NoTimesteps - 1
                                                    CLine = GetDataPoint(CurrentNode, m)
                                                    If (LocalParameters(ParamNo).ParameterType = ParameterTypes.MinNodes) Then
                                                        If (Me.LocalParameterData(ParamNo, m) > CLine) Then
                                                            Me.LocalParameterData(ParamNo, m) = CLine
                                                        End If
                                                    ElseIf (LocalParameters(ParamNo).ParameterType = ParameterTypes.MaxNodes) Then
                                                        If (Me.LocalParameterData(ParamNo, m) < CLine) Then
                                                            Me.LocalParameterData(ParamNo, m) = CLine
                                                        End If
                                                    End If
                                                Next m
                                            End If
                                        Next k
                                    ' Any other parameter type stops in the debugger when one is
                                    ' attached, and its series keeps the 0 seed.
                                    Case Else
                                        Debugger.Break()
                                End Select
                            End With

                        Next ParamNo
                        ' This applies the same unit conversion as for the group means, here
                        ' to the min, max and difference values; a temperature difference takes
                        ' the scale factor only.
                        If ((.ConvertParam1From <> .ConvertParam1To) Or (.ConvertParam2From <> .ConvertParam2To)) Then
                            For j = 0 To .LocalParameterData.GetUpperBound(0)
                                For l = 0 To .LocalParameterData.GetUpperBound(1)
                                    If .SourceParameter = "T" Then
                                        ' Differences leave out the offset: (a − b) × scale is
                                        ' already the converted difference, and adding the offset
                                        ' again would shift it.
                                        If LocalParameters(j).ParameterType = ParameterTypes.Difference Then
                                            .LocalParameterData(j, l) = .LocalParameterData(j, l) * .ConversionArray(1, .ConvertParam1From, .ConvertParam1To, 0)
                                        Else
                                            .LocalParameterData(j, l) = (.LocalParameterData(j, l) * .ConversionArray(1, .ConvertParam1From, .ConvertParam1To, 0)) + .ConversionArray(1, .ConvertParam1From, .ConvertParam1To, 1)
                                        End If
                                    ElseIf .SourceParameter = "Q" Then
                                        .LocalParameterData(j, l) = (.LocalParameterData(j, l) * .ConversionArray(2, .ConvertParam1From, .ConvertParam1To, 0))
                                    ElseIf .SourceParameter = "Q""" Then
                                        .LocalParameterData(j, l) = (.LocalParameterData(j, l) * .ConversionArray(2, .ConvertParam1From, .ConvertParam1To, 0)) / .ConversionArray(3, .ConvertParam2From, .ConvertParam2To, 0)
                                    ElseIf .SourceParameter = "G" Then
                                        If .NodeTypeList(j) = "L" Then
                                            .LocalParameterData(j, l) = .LocalParameterData(j, l) * .ConversionArray(4, .ConvertParam1From, .ConvertParam1To, 0)
                                        Else
                                            .LocalParameterData(j, l) = .LocalParameterData(j, l) * .ConversionArray(3, .ConvertParam1From, .ConvertParam1To, 0)
                                        End If
                                    ElseIf .SourceParameter = "C" Then
                                        .LocalParameterData(j, l) = (.LocalParameterData(j, l) * .ConversionArray(6, .ConvertParam1From, .ConvertParam1To, 0))
                                    End If
                                Next l
                            Next j
                        End If
                    ' For Sink, the work is passed to a helper object that gets this data set, a
                    ' temperature offset, the T4 calculation flag and SourceFile as its weighting
                    ' file.
                    ElseIf .SourceParameter = "Sink" Then
                        'This is the procedure that calculates the SINK VALUE of the net
                        Dim oTemp As New GroupAndParamCalculationWithArguments
                        oTemp.DataSet = Me
                        oTemp.Toffset = 273.15#
                        oTemp.UseT4Calculation = True
                        oTemp.WeightingFile = SourceFile
                        oTemp.CalculateLocalGroupsandParameters()
                    End If
                End With
                ' The completion line is written only on the success path. Exit Sub then stops
                ' execution before it can fall into ErrorHandler.
                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine(SheetName & ": Completed CalculateLocalGroupsAndParameters")
                    CoverLogStream.Flush()
                End If
                Exit Sub
ErrorHandler:
                ' Err.Description holds the message of the error that triggered the jump, and the
                ' method then ends without raising it to the caller.
                MsgBox("Error in CalculateLocalGroupsandParameters Method: " & Err.Description)
                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine(SheetName & ": Error in CalculateLocalGroupsAndParameters")
                    CoverLogStream.Flush()
                End If
            End Sub
        End Class
    End Class
End Class
