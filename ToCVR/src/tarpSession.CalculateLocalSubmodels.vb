' Builds the local submodel series and the min, max and difference parameter series for one data
' set, from its node data and the group tree in LocalSubmodelGroups. A first pass starts at each
' level-1 group and walks its descendants down to level 5. Each group gets a block of slots, one
' for each level from its own down to MaxLevel, and each slot records the group name, a zero-based
' level and a bar-joined list of node names. Empty slots are then compacted out, keeping
' LocalSubmodelList, LocalSubmodelLevel and the node lists aligned by index. For parameters other
' than G, GL and GR, a second pass sums or weight-averages each slot's node series into
' LocalSubmodelData, then rebuilds LocalSubmodelParameters and fills LocalSubmodelParameterData,
' converting units when the from and to units differ.
Imports System.Math
Imports System.ComponentModel

Imports System.Drawing
Imports System.IO

Partial Public Class tarpSession
    Inherits Control

#Region "Classes and Collections"

    Partial Public Class tarpDataSetCollection
        Inherits CollectionBase

        Partial Public Class tarpDataSet

            ''' <summary>
            ''' Needs LocalSubmodelGroups, NoTimesteps and the node data behind GetNodeIndex and
            ''' GetDataPoint to be set first. It reallocates LocalSubmodelList, LocalSubmodelLevel,
            ''' LocalSubmodelData and the parameter arrays instead of adding to what an earlier call
            ''' left in them.
            ''' </summary>
            Public Sub CalculateLocalSubmodelsAndParameters()
                Dim _SourceNodeCount As Integer

                ' Holds the unweighted sum of each slot for parameter T, used as the fallback when
                ' the weights of a slot sum to zero. It is reallocated to one row per slot and one
                ' column per timestep before use.
                Dim LocalData(,) As Single = New Single(0, 0) {}

                Dim j As Integer
                Dim k As Integer
                Dim p As Integer
                ' Despite its name, this is a cursor into the slot arrays and not a timestep.
                ' While the slots are built it is the next free slot. After the walk and the
                ' compaction it is the upper bound of the used slots.
                Dim TimeStepIndex As Integer = 0

                ' From here on, any runtime error jumps to ErrorHandler. A failure part-way
                ' through leaves the arrays that were already reallocated in their partly filled
                ' state.
                On Error GoTo ErrorHandler

                ' With no groups, or with a negative NoTimesteps, the method returns before
                ' anything is reallocated. The arrays from an earlier call are then left as they
                ' were.
                If LocalSubmodelGroups.Count = 0 Then
                    Exit Sub
                End If
                If NoTimesteps < 0 Then
                    Exit Sub
                End If

                ' Logging happens only when the log stream is open. Each write is flushed at once,
                ' so the entry is on disk before the work it announces starts.
                If Not IsNothing(ToCVR.CoverLogStream) Then
                    ToCVR.CoverLogStream.WriteLine(SheetName & "-" & SourceParameter & ": CalculateLocalSubmodelsAndParameters")
                    ToCVR.CoverLogStream.Flush()
                End If

                Dim i, _
                    m, _
                    n As Integer
                Dim MaxLevel As Byte
                Dim _TempArray() As String

                Dim _TempGroupCollection As New tarpSession.tarpGroupCollection
                Dim _SourceNodes() As String
                Dim WeightingFactors() As Single
                Dim _SourceNodeIndex As Integer
                Dim WeightingTotal() As Single
                Dim _WeightingFactor As Single

                Dim sn As Integer
                Dim _level1sm As Integer
                Dim _level2sm As Integer
                Dim _level3sm As Integer
                Dim _level4sm As Integer
                Dim _level5sm As Integer

                Dim DataPointToAdd As Single

                'Local submodel is just the data pattern read from BDT file; therefore, its length will be NoTimesteps.

                'Reallocate arrays for local submodels
                'Adjust i for the group level
                If tarpPreference.MaxAllowableGroupLevel > 0 Then
                    ' A positive preference fixes the depth. Otherwise the deepest GroupLevel
                    ' among all groups sets it. Each deeper level below also tests MaxLevel, so
                    ' groups deeper than MaxLevel get no slots.
                    MaxLevel = tarpPreference.MaxAllowableGroupLevel
                Else
                    MaxLevel = 0
                    For i = 0 To LocalSubmodelGroups.Count - 1
                        If LocalSubmodelGroups.Item(i).GroupLevel > MaxLevel Then
                            MaxLevel = LocalSubmodelGroups.Item(i).GroupLevel
                        End If
                    Next i
                End If

                ' The upper bound Count*MaxLevel covers the worst case, in which every group gets
                ' MaxLevel slots. For example, 4 groups with MaxLevel 3 give 13 elements. All
                ' three arrays are trimmed once the real number of slots is known.
                ReDim LocalSubmodelList(LocalSubmodelGroups.Count * MaxLevel)
                ReDim LocalSubmodelLevel(LocalSubmodelGroups.Count * MaxLevel)
                ReDim _TempArray(LocalSubmodelGroups.Count * MaxLevel)
                'MakeLocalSubmodels for each group
                'First loop: group level 1 level 2 level 3
                For i = 0 To LocalSubmodelGroups.Count - 1
                    ' SortedNodesInGroup gets the node names from positions 1 and up of
                    ' NodesInGroup, shifted down by one, because position 0 is not copied. It is
                    ' sorted with the LongThenString comparison and is not read again in this
                    ' method.
                    ReDim LocalSubmodelGroups.Item(i).SortedNodesInGroup(LocalSubmodelGroups.Item(i).NodesInGroup.GetUpperBound(0) - 1)

                    If LocalSubmodelGroups.Item(i).NodesInGroup.GetUpperBound(0) > 0 Then
                        For m = 1 To LocalSubmodelGroups.Item(i).NodesInGroup.GetUpperBound(0)
                            LocalSubmodelGroups.Item(i).SortedNodesInGroup(m - 1) = LocalSubmodelGroups.Item(i).NodesInGroup(m)
                        Next m
                        QuickSort(LocalSubmodelGroups(i).SortedNodesInGroup, 0, LocalSubmodelGroups(i).SortedNodesInGroup.GetUpperBound(0), True, CompareOptions.LongThenString, "CalculateLocalSubmodelsAndParameters")
                    Else
                        ' A group with no nodes gets a one-element sorted array holding an empty
                        ' string instead of an empty array.
                        ReDim LocalSubmodelGroups.Item(i).SortedNodesInGroup(0)
                        LocalSubmodelGroups.Item(i).SortedNodesInGroup(0) = ""
                    End If

                    ' Only level-1 groups start a walk. Deeper groups are reached only through the
                    ' ParentGroup chain, so a group whose chain does not lead up to a level-1
                    ' group gets no slot.
                    If LocalSubmodelGroups.Item(i).GroupLevel = 1 Then 'If level-1 group then only loop once for this level

                        '-------------------------------------------------------
                        ' Begin level 1
                        '-------------------------------------------------------

                        _level1sm = TimeStepIndex
                        'We make space enough for a whole submodel group for each timestep because that's the easiest way to handle it
                        TimeStepIndex = TimeStepIndex + MaxLevel

                        ' A level-L group owns MaxLevel-L+1 consecutive slots, with levels from
                        ' L-1 to MaxLevel-1. Every slot repeats the group name and starts with the
                        ' group's own nodes.
                        If LocalSubmodelGroups.Item(i).NodesInGroup.GetUpperBound(0) <> 0 Or 1 = 1 Then
                            For k = 0 To MaxLevel - 1
                                'Only store the group name for level 1 because without any tarp timestep grouping, each group name is unique before we start adding timesteps -- this is true for all levels because no tarp timestep grouping exists yet

                                LocalSubmodelList(_level1sm + k) = LocalSubmodelGroups.Item(i).GroupName
                                ' Levels are stored zero-based, so the first slot of a level-1
                                ' group has level 0 and its last slot has level MaxLevel-1.
                                LocalSubmodelLevel(_level1sm + k) = CType(k, Byte)

                                For sn = 1 To LocalSubmodelGroups.Item(i).NodesInGroup.GetUpperBound(0)

                                    ' Names are joined with a leading bar, for example "|N1|N2".
                                    ' The leading bar is stripped once every slot has been filled.
                                    _TempArray(_level1sm + k) = _TempArray(_level1sm + k) & "|" & LocalSubmodelGroups.Item(i).NodesInGroup(sn)
                                Next sn

                            Next k
                        End If
                        '-------------------------------------------------------
                        ' End level 1
                        '-------------------------------------------------------

                        '-------------------------------------------------------
                        ' Begin level 2
                        '-------------------------------------------------------

                        For j = 0 To LocalSubmodelGroups.Count - 1
                            ' Each level-2 child of group i gets its own block right after the
                            ' slots already taken. A subtree's blocks therefore follow one another
                            ' in depth-first order: a group's block first, then those of its
                            ' descendants, then those of its next sibling.
                            If LocalSubmodelGroups.Item(j).GroupLevel = 2 And LocalSubmodelGroups.Item(j).ParentGroup = LocalSubmodelGroups.Item(i).GroupName And MaxLevel > 1 Then

                                _level2sm = TimeStepIndex
                                ' A level-2 group takes one slot fewer than a level-1 group
                                ' because its levels start at 1.
                                TimeStepIndex = TimeStepIndex + MaxLevel - 1

                                If LocalSubmodelGroups.Item(j).NodesInGroup.GetUpperBound(0) <> 0 Or 1 = 1 Then
                                    For k = 0 To MaxLevel - 2

                                        LocalSubmodelList(_level2sm + k) = LocalSubmodelGroups.Item(j).GroupName
                                        LocalSubmodelLevel(_level2sm + k) = CType(k + 1, Byte)

                                        For sn = 1 To LocalSubmodelGroups.Item(j).NodesInGroup.GetUpperBound(0)
                                            'Because this is a level 2 group, we know this to be the first group with these nodes.
                                            _TempArray(_level2sm + k) = _TempArray(_level2sm + k) & "|" & LocalSubmodelGroups.Item(j).NodesInGroup(sn)

                                            'Because this is the lowest level group found for these nodes, its index 0 value becomes the next higher group with exactly these nodes.
                                            If k = 0 Then
                                                ' The first slot of an ancestor's block also
                                                ' collects the child's nodes, so it holds the union
                                                ' of a group and all its descendants, while the
                                                ' later slots keep only the group's own nodes.
                                                ' Example with MaxLevel 3 and A (level 1) > B > C:
                                                ' slot 0 (A, level 0) = A+B+C, slot 1 (A, 1) = A,
                                                ' slot 2 (A, 2) = A, slot 3 (B, 1) = B+C, slot 4 (B,
                                                ' 2) = B, slot 5 (C, 2) = C.
                                                _TempArray(_level1sm + k) = _TempArray(_level1sm + k) & "|" & LocalSubmodelGroups.Item(j).NodesInGroup(sn)
                                            End If
                                        Next
                                    Next k
                                End If
                                '-------------------------------------------------------
                                ' End level 2
                                '-------------------------------------------------------

                                '-------------------------------------------------------
                                ' Begin level 3
                                '-------------------------------------------------------

                                For k = 0 To LocalSubmodelGroups.Count - 1

                                    ' k is reused here as the index of the level-3 group. The slot
                                    ' loop above that also used k has already finished, so its old
                                    ' value is not needed.
                                    If LocalSubmodelGroups.Item(k).GroupLevel = 3 And LocalSubmodelGroups.Item(k).ParentGroup = LocalSubmodelGroups.Item(j).GroupName And MaxLevel > 2 Then
                                        _level3sm = TimeStepIndex
                                        ' A level-3 group takes MaxLevel-2 slots, with levels 2 to
                                        ' MaxLevel-1.
                                        TimeStepIndex = TimeStepIndex + MaxLevel - 2

                                        If LocalSubmodelGroups.Item(k).NodesInGroup.GetUpperBound(0) <> 0 Or 1 = 1 Then
                                            For m = 0 To MaxLevel - 3
                                                LocalSubmodelList(_level3sm + m) = LocalSubmodelGroups.Item(k).GroupName
                                                LocalSubmodelLevel(_level3sm + m) = CType(m + 2, Byte)

                                                For sn = 1 To LocalSubmodelGroups.Item(k).NodesInGroup.GetUpperBound(0)
                                                    _TempArray(_level3sm + m) = _TempArray(_level3sm + m) & "|" & LocalSubmodelGroups.Item(k).NodesInGroup(sn)

                                                    If m = 0 Then
                                                        ' m is 0 here, so the nodes go only into the first
                                                        ' slot of the parent's block and of the level-1
                                                        ' ancestor's block.
                                                        _TempArray(_level2sm + m) = _TempArray(_level2sm + m) & "|" & LocalSubmodelGroups.Item(k).NodesInGroup(sn)
                                                    End If
                                                    If m = 0 Then
                                                        _TempArray(_level1sm + m) = _TempArray(_level1sm + m) & "|" & LocalSubmodelGroups.Item(k).NodesInGroup(sn)
                                                    End If
                                                Next
                                            Next
                                        End If


                                        '---------------------------------------------------------
                                        ' Begin level 4
                                        '---------------------------------------------------------

                                        For m = 0 To LocalSubmodelGroups.Count - 1

                                            ' m now indexes the level-4 group, since the level-3
                                            ' slot loop over m has ended. A level-4 group adds its
                                            ' nodes to the first slot of each of its three
                                            ' ancestors' blocks.
                                            If LocalSubmodelGroups.Item(m).GroupLevel = 4 And LocalSubmodelGroups.Item(m).ParentGroup = LocalSubmodelGroups.Item(k).GroupName And MaxLevel > 3 Then
                                                _level4sm = TimeStepIndex
                                                ' A level-4 group takes MaxLevel-3 slots.
                                                TimeStepIndex = TimeStepIndex + MaxLevel - 3

                                                If LocalSubmodelGroups.Item(m).NodesInGroup.GetUpperBound(0) <> 0 Or 1 = 1 Then
                                                    For n = 0 To MaxLevel - 4
                                                        LocalSubmodelList(_level4sm + n) = LocalSubmodelGroups.Item(m).GroupName
                                                        LocalSubmodelLevel(_level4sm + n) = CType(n + 3, Byte)

                                                        For sn = 1 To LocalSubmodelGroups.Item(m).NodesInGroup.GetUpperBound(0)
                                                            _TempArray(_level4sm + n) = _TempArray(_level4sm + n) & "|" & LocalSubmodelGroups.Item(m).NodesInGroup(sn)

                                                            If n = 0 Then
                                                                _TempArray(_level3sm + n) = _TempArray(_level3sm + n) & "|" & LocalSubmodelGroups.Item(m).NodesInGroup(sn)
                                                            End If
                                                            If n = 0 Then
                                                                _TempArray(_level2sm + n) = _TempArray(_level2sm + n) & "|" & LocalSubmodelGroups.Item(m).NodesInGroup(sn)
                                                            End If
                                                            If n = 0 Then
                                                                _TempArray(_level1sm + n) = _TempArray(_level1sm + n) & "|" & LocalSubmodelGroups.Item(m).NodesInGroup(sn)
                                                            End If
                                                        Next
                                                    Next
                                                End If

                                                '----------------------------------------------------
                                                ' Begin level 5
                                                '----------------------------------------------------

                                                For n = 0 To LocalSubmodelGroups.Count - 1

                                                    ' Level 5 is the deepest level walked. A group with
                                                    ' a GroupLevel above 5 never gets a slot, whatever
                                                    ' MaxLevel is.
                                                    If LocalSubmodelGroups.Item(n).GroupLevel = 5 And LocalSubmodelGroups.Item(n).ParentGroup = LocalSubmodelGroups.Item(m).GroupName And MaxLevel > 4 Then

                                                        _level5sm = TimeStepIndex
                                                        TimeStepIndex = TimeStepIndex + MaxLevel - 4

                                                        If LocalSubmodelGroups.Item(n).NodesInGroup.GetUpperBound(0) <> 0 Or 1 = 1 Then
                                                            ' With MaxLevel 5, a level-5 group gets exactly one
                                                            ' slot, at level 4, and its nodes also go into the
                                                            ' first slot of each of its four ancestors' blocks.
                                                            For p = 0 To MaxLevel - 5
                                                                LocalSubmodelList(_level5sm + p) = LocalSubmodelGroups.Item(n).GroupName
                                                                LocalSubmodelLevel(_level5sm + p) = CType(p + 4, Byte)

                                                                For sn = 1 To LocalSubmodelGroups.Item(n).NodesInGroup.GetUpperBound(0)
                                                                    _TempArray(_level5sm + p) = _TempArray(_level5sm + p) & "|" & LocalSubmodelGroups.Item(n).NodesInGroup(sn)

                                                                    If p = 0 Then
                                                                        _TempArray(_level4sm + p) = _TempArray(_level4sm + p) & "|" & LocalSubmodelGroups.Item(n).NodesInGroup(sn)
                                                                    End If
                                                                    If p = 0 Then
                                                                        _TempArray(_level3sm + p) = _TempArray(_level3sm + p) & "|" & LocalSubmodelGroups.Item(n).NodesInGroup(sn)
                                                                    End If
                                                                    If p = 0 Then
                                                                        _TempArray(_level2sm + p) = _TempArray(_level2sm + p) & "|" & LocalSubmodelGroups.Item(n).NodesInGroup(sn)
                                                                    End If
                                                                    If p = 0 Then
                                                                        _TempArray(_level1sm + p) = _TempArray(_level1sm + p) & "|" & LocalSubmodelGroups.Item(n).NodesInGroup(sn)
                                                                    End If
                                                                Next
                                                            Next
                                                        End If
                                                    End If
                                                Next n
                                                '----------------------------------------------------
                                                ' End level 5
                                                '----------------------------------------------------
                                            End If
                                        Next m
                                        '---------------------------------------------------------
                                        ' End level 4
                                        '---------------------------------------------------------

                                    End If
                                Next k
                                '-------------------------------------------------------
                                ' End level 3
                                '-------------------------------------------------------

                            End If
                        Next j
                    End If
                Next i

                ' The cursor pointed at the next free slot, so subtracting one gives the last used
                ' index. If there is no level-1 group it becomes -1, and the arrays become empty.
                TimeStepIndex = TimeStepIndex - 1
                ReDim Preserve LocalSubmodelList(TimeStepIndex)
                ReDim Preserve LocalSubmodelLevel(TimeStepIndex)
                ReDim Preserve _TempArray(TimeStepIndex)

                ' Slots that got no nodes are still Nothing and become empty strings, so the
                ' compaction below treats them the same way. Filled slots lose the leading bar.
                For i = 0 To TimeStepIndex
                    If IsNothing(_TempArray(i)) Then
                        _TempArray(i) = ""
                    Else
                        _TempArray(i) = _TempArray(i).Substring(1)
                    End If
                Next i

                i = 0
                'This loop eliminates all empty positions by shifting the text from any non-empty positions down one (or more) position until there are no more empty positions left before the last (the last is always empty, and we'll strip that after the loop).  When we're done, i will be the new TimeStepIndex value.
                For j = 0 To TimeStepIndex
                    ' An empty slot is dropped. Such a slot belongs to a group with no nodes of
                    ' its own, and if it is the first slot of a block, its descendants have no
                    ' nodes either. The first slot of a group that has no nodes but does have
                    ' node-bearing descendants is kept.
                    If _TempArray(j) = "" Then
                    Else
                        ' i trails j by the number of empty slots seen so far. Copying slot j down
                        ' to i keeps the order and moves all three arrays in step.
                        If Not j = i Then
                            _TempArray(i) = _TempArray(j)
                            LocalSubmodelList(i) = LocalSubmodelList(j)
                            LocalSubmodelLevel(i) = LocalSubmodelLevel(j)
                        End If

                        ' i counts the kept slots, so after the loop it is the new length.
                        i += 1
                    End If
                Next j

                ' Example: the trimmed slots "a", "", "b" leave i at 2, so the new upper bound is
                ' 1 and the kept slots are "a" and "b".
                TimeStepIndex = i - 1


                ' _TempArray, LocalSubmodelList and LocalSubmodelLevel were shifted together by
                ' the compaction above, and are cut to the new length here.
                ReDim Preserve LocalSubmodelList(TimeStepIndex)
                ReDim Preserve LocalSubmodelLevel(TimeStepIndex)
                ReDim Preserve _TempArray(TimeStepIndex)

                '*-*-*-*-*-*-*-*-*-* Start new version of variable assignment routine -*-*-*-*-*-*-*-*-*-*-*-*-*


                'Now, we find which of the Local submodels are defined for each of the learning slices


                'Need to establish here a local submodel definition for each variable and add it to each variable class
                With Me


                    ' For G, GL and GR only the slot lists are rebuilt. No submodel data or
                    ' parameter data is computed for them.
                    If .SourceParameter = "G" Or .SourceParameter = "GL" Or .SourceParameter = "GR" Then
                        'Do nothing
                    Else

                        ReDim Preserve .LocalSubmodelList(TimeStepIndex)
                        ReDim Preserve .LocalSubmodelLevel(TimeStepIndex)
                        ' One row per kept slot and one column per timestep. New Single arrays
                        ' start at zero, which the running sums below rely on.
                        .LocalSubmodelData = New Single(TimeStepIndex, .NoTimesteps - 1) {}
                        LocalData = New Single(TimeStepIndex, .NoTimesteps - 1) {}

                        ' For each slot, WeightingFactors collects the sum of the node weights and
                        ' WeightingTotal the number of nodes found.
                        WeightingFactors = New Single(TimeStepIndex) {}
                        WeightingTotal = New Single(TimeStepIndex) {}

                        i = 0
                        For m = 0 To TimeStepIndex

                            ' ParseString splits the slot's bar-joined names, and the loop runs
                            ' over the node count returned in _SourceNodeCount.
                            _SourceNodes = ParseString(_TempArray(m), "|", _SourceNodeCount, True)

                            For n = 0 To _SourceNodeCount - 1

                                _SourceNodeIndex = GetNodeIndex(_SourceNodes(n))

                                If _SourceNodeIndex = -1 Then
                                    ' A name that is not found as written is tried again with a
                                    ' leading minus. A name found neither way adds no data to the
                                    ' slot and does not count toward WeightingTotal.
                                    _SourceNodeIndex = GetNodeIndex("-" & _SourceNodes(n))
                                End If

                                If _SourceNodeIndex = -1 Then
                                    Continue For
                                End If

                                ' Each node weighs 1 when there is no weighting list or the list
                                ' starts with "*". Otherwise the weight is the value paired with
                                ' the node in WeightingNodes, found by a binary search, and a node
                                ' missing from the list weighs 0.
                                If IsNothing(AdditionalFiles.WeightingNodes) Then
                                    _WeightingFactor = 1
                                Else
                                    If AdditionalFiles.WeightingNodes(0) = "*" Then
                                        _WeightingFactor = 1
                                    Else
                                        Dim _TempIndex As Integer = BinarySearch(_SourceNodes(n), AdditionalFiles.WeightingNodes, 0, -1, 0)

                                        If _TempIndex = -1 Then
                                            _WeightingFactor = 0
                                        Else
                                            _WeightingFactor = AdditionalFiles.WeightingValues(_TempIndex)
                                        End If
                                    End If
                                End If

                                WeightingFactors(m) += _WeightingFactor
                                ' WeightingTotal counts the nodes that were found, not their
                                ' weights. It is the divisor for the unweighted fallback.
                                WeightingTotal(m) += 1.0

                                Dim NodeIndex As Integer

                                NodeIndex = _SourceNodeIndex

                                If NodeIndex = -1 Then
                                    System.Diagnostics.Debugger.Break()
                                End If
                                ' The node's whole series is added into row m, one column per
                                ' timestep.
                                For j = 0 To .NoTimesteps - 1
                                    DataPointToAdd = .GetDataPoint(NodeIndex, j)
                                    ' Only T is weighted, and it also keeps an unweighted sum in
                                    ' LocalData. Every other parameter gets a plain sum over the
                                    ' slot's nodes.
                                    If .SourceParameter = "T" Then
                                        .LocalSubmodelData(m, j) += DataPointToAdd * _WeightingFactor
                                        LocalData(m, j) += (DataPointToAdd * 1)  '1 is weighting factor
                                    Else
                                        .LocalSubmodelData(m, j) += DataPointToAdd
                                    End If
                                Next j
                            Next n

                            If .SourceParameter = "T" Then
                                ' Example for T: nodes at 10 and 20 with weights 1 and 3 give
                                ' (10+60)/4 = 17.5. If both weights are 0 and the preference is
                                ' set, the unweighted mean (10+20)/2 = 15 is used instead.
                                If WeightingFactors(m) = 0 And tarpSession.tarpPreference.ReturnUnweightedForZeroWeightingSum Then
                                    For j = 0 To .NoTimesteps - 1
                                        .LocalSubmodelData(m, j) = LocalData(m, j) / WeightingTotal(m)
                                    Next j
                                Else
                                    For j = 0 To .NoTimesteps - 1
                                        ' The weighted sum is divided by the weight sum, giving a
                                        ' weighted mean per timestep.
                                        .LocalSubmodelData(m, j) = .LocalSubmodelData(m, j) / WeightingFactors(m)
                                    Next j
                                End If
                            End If

                            For j = 0 To .NoTimesteps - 1
                                ' Converts only when one of the from/to unit pairs differs. T gets
                                ' a scale from entry 0 and an offset from entry 1 of its
                                ' ConversionArray table. Q and C are only scaled, and Q" is scaled
                                ' by the ratio of two tables.
                                If .ConvertParam1From <> .ConvertParam1To Or .ConvertParam2From <> .ConvertParam2To Then   'Means we are not converting from A to A.
                                    If .SourceParameter = "T" Then
                                        ' Example with scale 2 and offset 5: a stored 10 becomes
                                        ' 25.
                                        .LocalSubmodelData(m, j) = .LocalSubmodelData(m, j) * .ConversionArray(1, .ConvertParam1From, .ConvertParam1To, 0) + .ConversionArray(1, .ConvertParam1From, .ConvertParam1To, 1)
                                    ElseIf .SourceParameter = "Q" Then
                                        .LocalSubmodelData(m, j) = .LocalSubmodelData(m, j) * .ConversionArray(2, .ConvertParam1From, .ConvertParam1To, 0)
                                    ElseIf .SourceParameter = "Q""" Then
                                        ' The Q" conversion uses the first unit pair for the
                                        ' numerator table and the second pair for the divisor
                                        ' table.
                                        .LocalSubmodelData(m, j) = .LocalSubmodelData(m, j) * .ConversionArray(2, .ConvertParam1From, .ConvertParam1To, 0) / .ConversionArray(3, .ConvertParam2From, .ConvertParam2To, 0)
                                    ElseIf .SourceParameter = "G" Then
                                        ' Conversion for specific gravity.
                                        If .NodeTypeList(m) = "L" Then
                                            .LocalSubmodelData(m, j) = .LocalSubmodelData(m, j) * .ConversionArray(4, .ConvertParam1From, .ConvertParam1To, 0)
                                        Else
                                            .LocalSubmodelData(m, j) = .LocalSubmodelData(m, j) * .ConversionArray(3, .ConvertParam1From, .ConvertParam1To, 0)
                                        End If
                                    ElseIf .SourceParameter = "C" Then
                                        .LocalSubmodelData(m, j) = .LocalSubmodelData(m, j) * .ConversionArray(6, .ConvertParam1From, .ConvertParam1To, 0)
                                    End If
                                End If

                            Next j

                        Next m


                        '*-*-*-*-*-*-*-*-*-*-*-* Also fix Local Submodel Parameter Storage -*-*-*-*-*-*-*-*-*-*-*-*-*
                        LocalSubmodelParameters = Nothing
                        ' LocalSubmodelParameters was cleared just above, so it is always rebuilt
                        ' here from the groups by MakeMaxMinParameters.
                        If IsNothing(LocalSubmodelParameters) Then
                            'This is for all the max min paramaters LocalSubmodelParameters = to MaxMinParameters
                            LocalSubmodelParameters = New tarpParameterCollection

                            LocalSubmodelParameters.MakeMaxMinParameters(LocalSubmodelGroups)

                        End If

                        ' One row per parameter and one column per timestep.
                        ' LocalSubmodelParameterList keeps the parameter names in the same row
                        ' order.
                        .LocalSubmodelParameterData = New Single(LocalSubmodelParameters.Count - 1, NoTimesteps - 1) {}
                        .LocalSubmodelParameterList = New String(LocalSubmodelParameters.Count - 1) {}

                        For m = 0 To LocalSubmodelParameters.Count - 1

                            .LocalSubmodelParameterList(m) = LocalSubmodelParameters.Item(m).ParameterName

                            For j = 0 To NoTimesteps - 1
                                ' Max rows start at negative infinity and min rows at positive
                                ' infinity, so the first data point compared always replaces the
                                ' start value. All other types start at 0.
                                Select Case LocalSubmodelParameters.Item(m).ParameterType
                                Case tarpSession.ParameterTypes.MaxNodes, tarpSession.ParameterTypes.MaxGroup
                                    .LocalSubmodelParameterData(m, j) = Single.NegativeInfinity
                                Case tarpSession.ParameterTypes.MinNodes, tarpSession.ParameterTypes.MinGroup
                                    .LocalSubmodelParameterData(m, j) = Single.PositiveInfinity
                                Case Else
                                    .LocalSubmodelParameterData(m, j) = 0
                                End Select
                            Next j

                        Next m

                        For m = 0 To LocalSubmodelParameters.Count - 1

                            With LocalSubmodelParameters.Item(m)
                                Select Case .ParameterType
                                    Case tarpSession.ParameterTypes.Difference
                                        ' For Difference, the node at position 1 sets the series
                                        ' and each later node is subtracted, so 50, 20 and 5 give
                                        ' 25. If the node at position 1 has no index, the later
                                        ' nodes are subtracted from the starting 0.
                                        For n = 1 To .NodesInParameter.GetUpperBound(0)
                                            k = GetNodeIndex(.NodesInParameter(n))

                                            If k = -1 Then Continue For

                                            For j = 0 To NoTimesteps - 1
                                                DataPointToAdd = GetDataPoint(k, j)
                                                If n = 1 Then
                                                    LocalSubmodelParameterData(m, j) = DataPointToAdd
                                                Else
                                                    LocalSubmodelParameterData(m, j) = LocalSubmodelParameterData(m, j) - DataPointToAdd
                                                End If
                                            Next j
                                        Next n
                                    ' For MinGroup and MaxGroup, each name in NodesInParameter is
                                    ' a group name, looked up in LocalSubmodelList without regard
                                    ' to case.
                                    Case tarpSession.ParameterTypes.MinGroup, tarpSession.ParameterTypes.MaxGroup
                                        For n = 1 To .NodesInParameter.GetUpperBound(0)
                                            'Compute minimum and maximum of submodel

                                            'Find out which local submodel is for these nodes
                                            For p = 0 To TimeStepIndex
                                                ' The first matching slot is taken. That is the
                                                ' first kept slot of the group's block, which is the
                                                ' one that also holds its descendants' nodes.
                                                If .NodesInParameter(n).ToUpper = LocalSubmodelList(p).ToUpper Then
                                                    Exit For
                                                End If
                                            Next p

                                            ' A For counter ends one past its bound when no Exit
                                            ' For ran, so this means no slot matched. That name is
                                            ' then skipped and the n loop goes on to the next name
                                            ' in NodesInParameter.
                                            If p = TimeStepIndex + 1 Then
                                                Continue For
                                            End If

                                            ' _TempArray still holds the compacted, bar-joined
                                            ' node list of each slot, aligned with
                                            ' LocalSubmodelList, so slot p gives the group's
                                            ' nodes.
                                            _SourceNodes = ParseString(_TempArray(p), "|", _SourceNodeCount, True)

                                            ' i, j and k take new roles here: node index, position
                                            ' in the slot's node list, and timestep.
                                            For j = 0 To _SourceNodeCount - 1

                                                ' Unlike the submodel sums, no retry with a leading
                                                ' minus is made here, so a name found only with a
                                                ' minus adds nothing.
                                                i = GetNodeIndex(_SourceNodes(j))

                                                If i = -1 Then
                                                    Continue For
                                                End If

                                                For k = 0 To NoTimesteps - 1

                                                    DataPointToAdd = GetDataPoint(i, k)

                                                    If LocalSubmodelParameters.Item(m).ParameterType = tarpSession.ParameterTypes.MinGroup Then
                                                        ' A smaller value replaces the current minimum, so
                                                        ' each column ends as the smallest value over all
                                                        ' nodes of all listed groups.
                                                        If LocalSubmodelParameterData(m, k) > DataPointToAdd Then
                                                            LocalSubmodelParameterData(m, k) = DataPointToAdd
                                                        End If
                                                    ElseIf LocalSubmodelParameters.Item(m).ParameterType = tarpSession.ParameterTypes.MaxGroup Then
                                                        If LocalSubmodelParameterData(m, k) < DataPointToAdd Then
                                                            LocalSubmodelParameterData(m, k) = DataPointToAdd
                                                        End If
                                                    End If

                                                Next k
                                            Next j
                                        Next n
                                    Case tarpSession.ParameterTypes.MinNodes, tarpSession.ParameterTypes.MaxNodes

                                        ' MinNodes and MaxNodes use the listed node names directly
                                        ' instead of going through a submodel slot.
                                        For n = 1 To .NodesInParameter.GetUpperBound(0)

                                            i = GetNodeIndex(.NodesInParameter(n))

                                            If i = -1 Then
                                                Continue For
                                            End If

                                            For j = 0 To NoTimesteps - 1
                                                DataPointToAdd = GetDataPoint(i, j)

                                                If LocalSubmodelParameters.Item(m).ParameterType = tarpSession.ParameterTypes.MinNodes Then
                                                    ' Each column of the row keeps the running minimum
                                                    ' or maximum over the listed nodes at that timestep.
                                                    If LocalSubmodelParameterData(m, j) > DataPointToAdd Then
                                                        LocalSubmodelParameterData(m, j) = DataPointToAdd
                                                    End If
                                                ElseIf LocalSubmodelParameters.Item(m).ParameterType = tarpSession.ParameterTypes.MaxNodes Then
                                                    If LocalSubmodelParameterData(m, j) < DataPointToAdd Then
                                                        LocalSubmodelParameterData(m, j) = DataPointToAdd
                                                    End If
                                                End If
                                            Next j
                                        Next n
                                    ' Any other parameter type calls Debugger.Break and leaves its
                                    ' row at the starting 0.
                                    Case Else
                                        System.Diagnostics.Debugger.Break()
                                End Select
                            End With
                        Next m

                        'Now we have the parameter values for each submodel group
                        '-------------------------------------------------------------
                        'Fix conversions for parameters

                        If .ConvertParam1From <> .ConvertParam1To Or .ConvertParam2From <> .ConvertParam2To Then   'Means we are not converting from A to A.
                            ' Applies to the parameter rows the same unit conversions that were
                            ' applied to the submodel data.
                            For m = 0 To .LocalParameterData.GetUpperBound(0)
                                For j = 0 To .LocalParameterData.GetUpperBound(1)
                                    If .SourceParameter = "T" Then
                                        ' Converting two T values and taking their difference
                                        ' cancels the offset: (x1·a+b) − (x2·a+b) = (x1−x2)·a.
                                        ' Difference rows are therefore only scaled. With a = 2
                                        ' and b = 5, a difference of 10 becomes 20, not 25.
                                        If LocalSubmodelParameters.Item(m).ParameterType = tarpSession.ParameterTypes.Difference Then
                                            .LocalSubmodelParameterData(m, j) = .LocalSubmodelParameterData(m, j) * .ConversionArray(1, .ConvertParam1From, .ConvertParam1To, 0)
                                        Else
                                            ' Min and max rows hold actual values, so they get
                                            ' both the scale and the offset.
                                            .LocalSubmodelParameterData(m, j) = .LocalSubmodelParameterData(m, j) * .ConversionArray(1, .ConvertParam1From, .ConvertParam1To, 0) + .ConversionArray(1, .ConvertParam1From, .ConvertParam1To, 1)
                                        End If
                                    ElseIf .SourceParameter = "Q" Then
                                        .LocalSubmodelParameterData(m, j) = .LocalSubmodelParameterData(m, j) * .ConversionArray(2, .ConvertParam1From, .ConvertParam1To, 0)
                                    ElseIf .SourceParameter = "Q""" Then
                                        ' As for the submodel data, the numerator and divisor
                                        ' tables are chosen by the first and the second unit pair.
                                        .LocalSubmodelParameterData(m, j) = .LocalSubmodelParameterData(m, j) * .ConversionArray(2, .ConvertParam1From, .ConvertParam1To, 0) / .ConversionArray(3, .ConvertParam2From, .ConvertParam2To, 0)
                                    ElseIf .SourceParameter = "G" Then
                                        ' Conversion for specific gravity.
                                        If .NodeTypeList(m) = "L" Then
                                            ' It's for lime, liquid.
                                            .LocalSubmodelParameterData(m, j) = .LocalSubmodelParameterData(m, j) * .ConversionArray(4, .ConvertParam1From, .ConvertParam1To, 0)
                                        Else
                                            ' It's for solids.
                                            .LocalSubmodelParameterData(m, j) = .LocalSubmodelParameterData(m, j) * .ConversionArray(3, .ConvertParam1From, .ConvertParam1To, 0)
                                        End If
                                    ElseIf .SourceParameter = "C" Then
                                        .LocalSubmodelParameterData(m, j) = .LocalSubmodelParameterData(m, j) * .ConversionArray(6, .ConvertParam1From, .ConvertParam1To, 0)
                                    End If
                                Next j
                            Next m
                        End If


                    End If

                End With

                '*-*-*-*-*-*-*-*-*-* End new version of variable assignment routine -*-*-*-*-*-*-*-*-*-*-*-*-*-*-*


                If Not IsNothing(ToCVR.CoverLogStream) Then
                    ToCVR.CoverLogStream.WriteLine(SheetName & ": Completed CalculateLocalSubmodelsAndParameters")
                    ToCVR.CoverLogStream.Flush()
                End If

                ' This line is reached only when no error occurred. Exit Sub keeps the handler
                ' below from running after a successful pass.
                Exit Sub
ErrorHandler:
                ' The error is shown to the user and logged but not rethrown, so the caller sees a
                ' normal return with the arrays possibly only partly rebuilt.
                MsgBox("Error in CalculateLocalSubmodelsAndParameters Method: " & Err.Description)
                If Not IsNothing(ToCVR.CoverLogStream) Then
                    ToCVR.CoverLogStream.WriteLine(SheetName & ": Error In CalculateLocalSubmodelsAndParameters")
                    ToCVR.CoverLogStream.Flush()
                End If

            End Sub

        End Class

    End Class

#End Region

End Class
