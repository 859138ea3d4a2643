Imports System.Resources
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Partial Public Class tarpSession
    Inherits Control


    Partial Public Class tarpDataSetCollection
        Inherits System.Collections.CollectionBase
        Partial Public Class tarpDataSet


            Public Enum ValidData
                NodesOnly = 1
                TimestepsOnly = 2
                NodesAndTimestepsOnly = 3
                AllData = 4
            End Enum


            Partial Public Class GroupAndParamCalculationWithArguments


                '
                ' Calculate Node and Conductor Groups Within a DataSet - Change the previously
                ' Hard Coded arrays to a variables Length LocalGroupList
                ' THis routine populates a given dataset with local groups if the
                ' Dataset LocalGroups Collection Exists, or it uses the Main
                ' tarpSession.tarpGroups Collection if the LocalGroups
                ' COllection does not exist
                '
                ' New 2/6/06 - remove groups from data set that could not be created.
                ' i.e. sum generated weightings array for each group and if it is zero
                ' do not include in output. DS 200-113
                Public Sub CalculateLocalGroupsandParameters()

                    Dim GroupList As tarpGroupCollection
                    Dim i As Integer
                    Dim Index As Integer
                    Dim SourceArray() As String
                    Dim SearchIndex As Integer
                    Dim TempTNode As Single
                    Dim SortedNodeList() As String
                    Dim SortedWeightingArray() As String
                    Dim MaxGroupLevel As Byte
                    Dim C As Common.FSO2
                    Dim GroupNodeSum(,) As Single = New Single(0, 0) {}
                    Dim G1Start As Integer
                    Dim G2Start As Integer
                    Dim G3Start As Integer
                    Dim G4Start As Integer
                    Dim G5Start As Integer
                    Dim FieldCount As Integer
                    Dim ItemCount As Integer
                    ' Any runtime error, including a missing group collection or an unreadable
                    ' weighting file, lands at LocErr. Arrays already rebuilt on DataSet stay
                    ' in their partly updated state.
                    On Error GoTo LocErr

                    'Initialize Helper Class - this pattern should
                    'be used to avoid generation of unnecessary instances of 
                    'helper classes
                    C = New Common.FSO2

                    ' If the DataSet contains a "local" Groups Collection, clone that
                    ' collection to preserve the original.  If the LocalGroups collection
                    ' is nothing, then use the main groups collection on the tarpSession
                    ' object.  If neither exists, the plot will error out.
                    If Not IsNothing(DataSet.LocalGroups) Then
                        GroupList = DataSet.LocalGroups.Clone
                    Else
                        If Not IsNothing(tarpSession.tarpGroups) Then
                            GroupList = tarpSession.tarpGroups.Clone
                        End If
                    End If

                    ' Set up the SourceArray Just like GetSourceArray Function
                    Dim NodeCount As Integer
                    Dim NodeGrewFlag As Boolean
                    Dim StoreNodeFlag As Boolean
                    Dim DataLine As String
                    Dim k As Integer
                    Dim MaxGroupNumber As Integer = 0
                    Dim m As Integer
                    Dim Line() As String
                    Dim NewGroupList As tarpGroupCollection

                    Dim j As Integer
                    Dim l As Integer
                    Dim b As Integer
                    Dim SR As StreamReaderPlus
                    Dim NodeWeight As Single
                    Dim TempNodeWeighting() As Single
                    Dim TempSumNodeWeighting() As Single

                    ' Need a list of "constant" nodes and varying nodes combined into
                    ' an array to search so that you don't waste time searching the
                    ' varying node array every time.

                    ' 07/25/2001
                    ' We need to be sure to see if the nodes used in this particular
                    ' group actually have a weighting.  If they don't they aren't
                    ' included in the weighting file and if we don't have a weighting
                    ' factor for these nodes the plot will not work.  We will test
                    ' this by searching the current weighting file.  If node has a
                    ' weighting they it will be added to the search array, else we'll
                    ' discard it and search the next node
                    '
                    ' I'm modifying this routine (07/25/2001) so that the "Old" way
                    ' of searching acres all the nodes will be used unless an older
                    ' reference version of "steady.n.sink" is found.  In this case
                    ' the old way of searching across nodes is valid, (mostly because
                    ' all the nodes were included in the weighting file and nodes which
                    ' didn't exist always failed the search)
                    '
                    ' If we use the a new version the search array will not contain
                    ' any nodes which are not actually used in a defined group.

                    If DataSet.NodeWeighting.GetUpperBound(0) > 0 Then
                        ' Load the two arrays based on the prior report format
                        NodeCount = DataSet.NodeWeighting.GetUpperBound(0)
                        ' The flat arrays list constant nodes first, then varying nodes, and
                        ' both read NodeWeighting through the shared running NodeCount.
                        ' NodeWeighting must therefore be in that same order.
                        ReDim SortedNodeList(NodeCount)
                        ReDim SortedWeightingArray(NodeCount)
                        NodeCount = 0
                        ' A Nothing first entry means there are no constant nodes, so only
                        ' varying nodes are loaded.
                        If Not IsNothing(DataSet.ConstantNodeList(0)) Then
                            For i = 0 To DataSet.ConstantNodeList.GetUpperBound(0)

                                SortedNodeList(NodeCount) = DataSet.ConstantNodeList(i)
                                SortedWeightingArray(NodeCount) = DataSet.NodeWeighting(NodeCount)
                                NodeCount += 1
                            Next i
                        End If
                        For i = 0 To DataSet.VaryingNodeList.GetUpperBound(0)
                            SortedNodeList(NodeCount) = DataSet.VaryingNodeList(i)
                            SortedWeightingArray(NodeCount) = DataSet.NodeWeighting(NodeCount)
                            NodeCount += 1
                        Next i
                        NodeCount -= 1
                    Else
                        ' Need to re-read the appropriate weighting file to try to catch the
                        ' active node weightings.
                        WeightingFile = C.GetParentFolderName(WeightingFile) & "\" & C.GetBaseName(WeightingFile) & ".snk"

                        NodeCount = 0

                        ' The .snk file is read in two passes over its sections. Data lines
                        ' after "C Eq Sink Nodes" are only counted. At the "Conductor Sums"
                        ' header the arrays are sized from that count and the rows that follow
                        ' are stored.
                        SR = New StreamReaderPlus(WeightingFile)

                        ' loop through the radk file and push it into the source
                        ' array
                        DataLine = SR.ReadLine
                        StoreNodeFlag = False
                        NodeGrewFlag = False
                        Do While IsNothing(DataLine) = False

                            ' This exact line, spacing included, closes the node sections, so
                            ' later data lines are neither counted nor stored.
                            If DataLine = "M     IF(NSOL.LE.1) THEN    $ Steady State Equivalent Sinks" Then
                                NodeGrewFlag = False
                                StoreNodeFlag = False
                            End If

                            ' Like with no wildcard characters is an exact match. The specific
                            ' header tests must stay ahead of the "C*" test, because every
                            ' header also starts with C.
                            If DataLine Like "C Eq Sink Nodes" Then
                                ' Set flag so we start looking at the steady node section.
                                StoreNodeFlag = True
                            ElseIf DataLine Like "C Eq Sink Conductor Sums from Radk File:*" Then
                                NodeGrewFlag = True
                                StoreNodeFlag = False
                                ReDim SortedNodeList(NodeCount)
                                ReDim SortedWeightingArray(NodeCount)
                                NodeCount = 0

                            ElseIf DataLine Like "C Eq Sink Arrays from Radk File:*" Then
                                NodeGrewFlag = False
                                StoreNodeFlag = False

                            ElseIf DataLine Like "C*" Then
                                GoTo NextLine
                            Else

                                If StoreNodeFlag Then
                                    NodeCount += 1
                                Else
                                    If NodeGrewFlag Then

                                        ' Field 2 holds the node name and field 3 its
                                        ' weighting. An inline "$" note after the weighting is
                                        ' cut off before storing.
                                        Line = Common.ParseString(DataLine, ",", FieldCount, True)


                                        SortedNodeList(NodeCount) = Line(2)
                                        If Line(3).IndexOf("$") <> -1 Then
                                            SortedWeightingArray(NodeCount) = Line(3).Substring(0, Line(3).IndexOf("$")).Trim
                                        Else
                                            SortedWeightingArray(NodeCount) = Line(3)
                                        End If

                                        NodeCount += 1

                                    End If


                                End If
                            End If
NextLine:                       DataLine = SR.ReadLine
                        Loop


                        SR.Close()
                        SR = Nothing

                    End If

                    ' Sort the Weighting File
                    Common.QuickSort(SortedNodeList, 0, SortedNodeList.GetUpperBound(0), True, 0, SortedWeightingArray, Nothing, Nothing, Nothing, -1, False, "GroupAndParameterCalculationWithArguments.CalculateLocalGroupsAndParameters")

                    NewGroupList = New tarpGroupCollection

                    ' Determine the Max Group level for this grouplist depending on how this is used
                    ' if it is in a Table it will use tarpPreference setting.  If it is in a plot, it
                    ' will use the max allowable group level for that plot.
                    If tarpSession.tarpPreference.MaxAllowableGroupLevel > 0 Then
                        MaxGroupLevel = tarpSession.tarpPreference.MaxAllowableGroupLevel
                    Else
                        ' Put MaxGroupLevel to Nothing
                        MaxGroupLevel = Nothing
                        ' Code to determine what the current max group level is does not work
                        ' when exact group is used (ie you can pick all top level groups and only
                        ' go to their second level groups.  This means you loose lower tier groups
                        ' it also overwrites the maxgroup level on the tarpPlot object when you
                        ' refresh.  Therefore, don't set the maxgroup level anywhere, just determine
                        ' the level to generate for this particular datacollection of groups........
                        For i = 0 To GroupList.Count - 1
                            ' With no preference set, the depth is the deepest GroupLevel in
                            ' the list. An empty GroupList leaves it at 0, so no slots are
                            ' reserved.
                            If GroupList(i).GroupLevel > MaxGroupLevel Then
                                MaxGroupLevel = GroupList(i).GroupLevel
                            End If
                        Next
                    End If

                    '
                    ' Dimension the DataSet arrays
                    '

                    ReDim DataSet.LocalGroupList(GroupList.Count * MaxGroupLevel)
                    ' Every group reachable from a level 1 group gets one slot per display
                    ' depth, from its own level down to MaxGroupLevel. A level 1 group gets
                    ' MaxGroupLevel slots, a level 2 group one fewer, and so on. So
                    ' GroupList.Count * MaxGroupLevel is an upper bound. Example: with
                    ' MaxGroupLevel 3, top group A and child B, A takes slots 0-2 at levels 0,
                    ' 1, 2 and B takes slots 3-4 at levels 1, 2.
                    ReDim DataSet.LocalGroupLevel(GroupList.Count * MaxGroupLevel)
                    ReDim SourceArray(GroupList.Count * MaxGroupLevel)

                    ' Dimension each elelement of the group list based on total nodes 
                    ' and total conductor andtotal number of stores to create indeimension

                    For i = 0 To GroupList.Count - 1
                        ' NodesInGroup holds nodes from index 1 up, so the sorted copy is one
                        ' shorter. A group with no nodes gets a single empty entry instead.
                        ReDim GroupList(i).SortedNodesInGroup(GroupList(i).NodesInGroup.GetUpperBound(0) - 1)
                        ' Sort all sub groups for ranged subgroups nodes
                        ' If the group contains nodes then sort them
                        If GroupList(i).NodesInGroup.GetUpperBound(0) > 0 Then
                            For j = 1 To GroupList(i).NodesInGroup.GetUpperBound(0)
                                GroupList(i).SortedNodesInGroup(j - 1) = GroupList(i).NodesInGroup(j)
                            Next
                            Common.QuickSort(GroupList(i).SortedNodesInGroup, 0, GroupList(i).SortedNodesInGroup.GetUpperBound(0), True, Common.CompareOptions.LongThenString, "GroupAndParamCalculation.CalculateLocalGroupsAndParameters-SortedNodesInGroup")
                        Else
                            ReDim GroupList(i).SortedNodesInGroup(0)
                            GroupList(i).SortedNodesInGroup(0) = ""
                        End If
                        ' Find the index number for each group level parameter
                        If GroupList(i).GroupLevel = 1 Then

                            ' Group level 1 sub group index
                            G1Start = MaxGroupNumber

                            MaxGroupNumber = MaxGroupNumber + MaxGroupLevel


                            ' Group Level 2 sub group index
                            ' First set index for top level group
                            ' Add only nodes for this group
                            ' AND Increment the number for the next group
                            ' Level 1 group

                            If GroupList(i).NodesInGroup.GetUpperBound(0) <> 0 Or True Then
                                For k = 0 To MaxGroupLevel - 1
                                    DataSet.LocalGroupList(G1Start + k) = GroupList(i).GroupName
                                    DataSet.LocalGroupLevel(G1Start + k) = k

                                    For l = 1 To GroupList(i).NodesInGroup.GetUpperBound(0)
                                        ' Nodes are joined with a leading "|" and the first
                                        ' one is stripped later. A group's first slot collects
                                        ' its own nodes plus every descendant's nodes, making
                                        ' it the rolled-up total. Its other slots hold only
                                        ' the group's own nodes. In the example, slot 0 holds
                                        ' A and B nodes, slots 1-2 hold A only.
                                        SourceArray(G1Start + k) = SourceArray(G1Start + k) & "|" & GroupList(i).NodesInGroup(l)
                                    Next
                                Next
                            End If


                            For j = 0 To GroupList.Count - 1

                                ' Test whether group is defined for level 1, if so
                                ' create sub element at next level and move to next
                                ' group index
                                If GroupList(j).GroupLevel = 2 And GroupList(j).ParentGroup = GroupList(i).GroupName And MaxGroupLevel > 1 Then

                                    ' Group level 2 sub group index
                                    ' First set index for top level group
                                    ' Add only nodes for this group
                                    ' AND Increment the number for the next group
                                    ' Level 1 group

                                    G2Start = MaxGroupNumber

                                    MaxGroupNumber = MaxGroupNumber + (MaxGroupLevel - 1)

                                    If GroupList(j).NodesInGroup.GetUpperBound(0) <> 0 Or True Then
                                        For k = 0 To MaxGroupLevel - 2
                                            DataSet.LocalGroupList(G2Start + k) = GroupList(j).GroupName
                                            DataSet.LocalGroupLevel(G2Start + k) = k + 1

                                            For l = 1 To GroupList(j).NodesInGroup.GetUpperBound(0)
                                                SourceArray(G2Start + k) = SourceArray(G2Start + k) & "|" & GroupList(j).NodesInGroup(l)
                                                ' Add same nodes to local Level 1 Group.  Only add them once.
                                                If k = 0 Then
                                                    ' Descendant nodes go only into the ancestor's first
                                                    ' slot (offset 0), so each one is counted once in
                                                    ' the total and never in the own-nodes slots.
                                                    SourceArray(G1Start + k) = SourceArray(G1Start + k) & "|" & GroupList(j).NodesInGroup(l)
                                                End If

                                            Next l
                                        Next
                                    End If

                                    ' Group level 3 sub group index
                                    ' First set index for top level group
                                    ' Add only nodes for this group
                                    ' AND Increment the number for the note
                                    ' Level 3 group
                                    For k = 0 To GroupList.Count - 1
                                        If GroupList(k).GroupLevel = 3 And GroupList(k).ParentGroup = GroupList(j).GroupName And MaxGroupLevel > 2 Then
                                            G3Start = MaxGroupNumber

                                            MaxGroupNumber = MaxGroupNumber + (MaxGroupLevel - 2)

                                            If GroupList(k).NodesInGroup.GetUpperBound(0) <> 0 Or True Then
                                                For l = 0 To MaxGroupLevel - 3
                                                    DataSet.LocalGroupList(G3Start + l) = GroupList(k).GroupName
                                                    DataSet.LocalGroupLevel(G3Start + l) = l + 2

                                                    For m = 1 To GroupList(k).NodesInGroup.GetUpperBound(0)
                                                        SourceArray(G3Start + l) = SourceArray(G3Start + l) & "|" & GroupList(k).NodesInGroup(m)
                                                        ' Add same nodes to local Level 1 Group.  Only add them once.
                                                        If l = 0 Then
                                                            SourceArray(G2Start + l) = SourceArray(G2Start + l) & "|" & GroupList(k).NodesInGroup(m)
                                                        End If
                                                        If l = 0 Then
                                                            SourceArray(G1Start + l) = SourceArray(G1Start + l) & "|" & GroupList(k).NodesInGroup(m)
                                                        End If

                                                    Next m
                                                Next l
                                            End If

                                            ' Group level 4 sub group index
                                            ' First set index for top level group
                                            ' Add only nodes for this group
                                            ' AND Increment the number for the next gorup
                                            ' Level 3 group
                                            For L = 0 To GroupList.Count - 1
                                                ' Visual Basic names are case-insensitive, so L here
                                                ' is the same variable as l above. This works only
                                                ' because every inner loop that uses l, k or m has
                                                ' finished before the outer loop reuses it. Keep
                                                ' that nesting when editing.
                                                If GroupList(L).GroupLevel = 4 And GroupList(L).ParentGroup = GroupList(k).GroupName And MaxGroupLevel > 3 Then

                                                    G4Start = MaxGroupNumber
                                                    MaxGroupNumber = MaxGroupNumber + (MaxGroupLevel - 3)
                                                    If GroupList(L).NodesInGroup.GetUpperBound(0) <> 0 Or True Then
                                                        For m = 0 To MaxGroupLevel - 4
                                                            DataSet.LocalGroupList(G4Start + m) = GroupList(L).GroupName
                                                            DataSet.LocalGroupLevel(G4Start + m) = m + 3

                                                            For n As Integer = 1 To GroupList(L).NodesInGroup.GetUpperBound(0)
                                                                SourceArray(G4Start + m) = SourceArray(G4Start + m) & "|" & GroupList(L).NodesInGroup(n)
                                                                ' Add same nodes to local Level 1 Group.  Only add them once.
                                                                If m = 0 Then
                                                                    SourceArray(G3Start + m) = SourceArray(G3Start + m) & "|" & GroupList(L).NodesInGroup(n)
                                                                End If
                                                                If m = 0 Then
                                                                    SourceArray(G2Start + m) = SourceArray(G2Start + m) & "|" & GroupList(L).NodesInGroup(n)
                                                                End If
                                                                If m = 0 Then
                                                                    SourceArray(G1Start + m) = SourceArray(G1Start + m) & "|" & GroupList(L).NodesInGroup(n)
                                                                End If

                                                            Next
                                                        Next
                                                    End If

                                                    ' Group level 5 sub group index
                                                    ' First set index for top level group
                                                    ' Add only nodes for this group
                                                    ' AND Increment the number for the next gorup
                                                    ' Level 3 group

                                                    For r As Integer = 0 To GroupList.Count - 1
                                                        If GroupList(r).GroupLevel = 5 And GroupList(r).ParentGroup = GroupList(L).GroupName And MaxGroupLevel > 4 Then
                                                            G5Start = MaxGroupNumber
                                                            MaxGroupNumber = MaxGroupNumber + (MaxGroupLevel - 4)
                                                            If GroupList(r).NodesInGroup.GetUpperBound(0) <> 0 Or True Then
                                                                For s As Integer = 0 To MaxGroupLevel - 5
                                                                    DataSet.LocalGroupList(G5Start + s) = GroupList(r).GroupName
                                                                    DataSet.LocalGroupLevel(G5Start + s) = s + 4
                                                                    For t As Integer = 1 To GroupList(r).NodesInGroup.GetUpperBound(0)
                                                                        SourceArray(G5Start + s) = SourceArray(G5Start + s) & "|" & GroupList(r).NodesInGroup(t)
                                                                        ' Add same nodes to local Level 1 Group.  Only add them once.
                                                                        If s = 0 Then
                                                                            SourceArray(G4Start + s) = SourceArray(G4Start + s) & "|" & GroupList(r).NodesInGroup(t)
                                                                        End If
                                                                        If s = 0 Then
                                                                            SourceArray(G3Start + s) = SourceArray(G3Start + s) & "|" & GroupList(r).NodesInGroup(t)
                                                                        End If
                                                                        If s = 0 Then
                                                                            SourceArray(G2Start + s) = SourceArray(G2Start + s) & "|" & GroupList(r).NodesInGroup(t)
                                                                        End If
                                                                        If s = 0 Then
                                                                            SourceArray(G1Start + s) = SourceArray(G1Start + s) & "|" & GroupList(r).NodesInGroup(t)
                                                                        End If

                                                                    Next
                                                                Next
                                                            End If
                                                        End If
                                                    Next r


                                                    ' End IF for level 4 groups
                                                End If
                                            Next L

                                            ' End if for level 3 groups
                                        End If

                                    Next k

                                    ' End if for level 2 groups
                                End If

                                ' End for each group
                            Next j

                            ' End If for Group Level 1
                        End If


                    Next i

                    ' Reset MaxGroupNumber to the Maximum Index and then Recalculate the
                    ' Sourcearray after removing all empty elements.

                    MaxGroupNumber = MaxGroupNumber - 1

                    ' MaxGroupNumber is now the last used slot index. With no level 1 groups
                    ' it is -1, and these arrays become empty.
                    ReDim Preserve DataSet.LocalGroupList(MaxGroupNumber)
                    ReDim Preserve DataSet.LocalGroupLevel(MaxGroupNumber)
                    ReDim Preserve SourceArray(MaxGroupNumber)

                    ' Strip off the leading | in the sourcearray

                    For i = 0 To MaxGroupNumber
                        ' A slot that never received a node is still Nothing. Every other slot
                        ' starts with "|", which is removed here.
                        If IsNothing(SourceArray(i)) Then
                            SourceArray(i) = ""
                        Else
                            SourceArray(i) = SourceArray(i).Substring(1)
                        End If
                    Next

                    ' Slots with no nodes are squeezed out, keeping order, and the three
                    ' parallel arrays move together. Example: sources "a", "", "b" become "a",
                    ' "b" with MaxGroupNumber 1. Row j of LocalGroupData therefore matches
                    ' compacted slot j.
                    i = 0
                    For j = 0 To MaxGroupNumber
                        If SourceArray(j) <> "" Then
                            If j <> i Then
                                DataSet.LocalGroupList(i) = DataSet.LocalGroupList(j)
                                DataSet.LocalGroupLevel(i) = DataSet.LocalGroupLevel(j)
                                SourceArray(i) = SourceArray(j)
                            End If
                            i = i + 1
                        End If
                    Next
                    MaxGroupNumber = i - 1
                    ReDim Preserve DataSet.LocalGroupList(MaxGroupNumber)
                    ReDim Preserve DataSet.LocalGroupLevel(MaxGroupNumber)
                    ReDim Preserve SourceArray(MaxGroupNumber)

                    Dim ts As tarpSession.tarpDataSetCollection.tarpDataSet


                    ts = DataSet
                    ' For G, GL and GR this method rebuilds only LocalGroupList and
                    ' LocalGroupLevel; LocalGroupData is left as it was.
                    If Not (ts.SourceParameter = "G" Or ts.SourceParameter = "GL" Or ts.SourceParameter = "GR") Then

                        ts.LocalGroupData = New Single(MaxGroupNumber, ts.NoTimesteps - 1) {}

                        ' Dimension CalcArray - used to calculate weighted averages!!!! Only 
                        ' use this if the group is a weighted average.  Decide this based on
                        ' whether the value is "T" or not.

                        GroupNodeSum = New Single(MaxGroupNumber, ts.NoTimesteps - 1) {}

                        ReDim TempNodeWeighting(MaxGroupNumber)
                        ReDim TempSumNodeWeighting(MaxGroupNumber)
                        i = 0

                        For j = 0 To MaxGroupNumber
                            Line = Common.ParseString(SourceArray(j), "|", ItemCount, True)

                            For i = 0 To ItemCount - 1

                                ' A group node is looked up under its own name and then with a
                                ' leading "-". Nodes missing from the dataset add nothing to
                                ' the sums or to the node count.
                                b = DataSet.GetNodeIndex(Line(i))
                                If b = -1 Then
                                    b = DataSet.GetNodeIndex("-" & Line(i))
                                End If
                                If b <> -1 Then

                                    ' BinarySearch needs SortedNodeList in sorted order. The
                                    ' index it returns is used directly into
                                    ' SortedWeightingArray, so both arrays must stay in step
                                    ' through the earlier sort.
                                    SearchIndex = Common.BinarySearch(Line(i), SortedNodeList, 0, -1, 0)
                                    If SearchIndex = -1 Then
                                        SearchIndex = Common.BinarySearch("-" & Line(i), SortedNodeList, 0, -1, 0)
                                    End If

                                    If SearchIndex <> -1 Then
                                    NodeWeight = SortedWeightingArray(SearchIndex)

                                    TempNodeWeighting(j) += NodeWeight
                                    ' TempNodeWeighting sums the weights; TempSumNodeWeighting
                                    ' counts the nodes found, which is the divisor of the
                                    ' unweighted fallback.
                                    TempSumNodeWeighting(j) += 1.0

                                    ' Debugging -
                                    Index = b

                                    If Index = -1 Then
                                        Stop
                                    End If
                                    ' End debugging
                                    For k = 0 To ts.NoTimesteps - 1
                                        TempTNode = ts.GetDataPoint(Index, k)
                                        If ts.SourceParameter = "T" Or ts.SourceParameter = "Sink" Then
                                            If UseT4Calculation = True Then
                                                ' The T4 path averages (T + |Toffset|)^4 weighted by
                                                ' NodeWeight, then takes the fourth root and removes
                                                ' the offset. Example: weights 1 and 1, temperatures
                                                ' 0 and 100, Toffset 273. The result is about 61.1,
                                                ' against 50 from the linear mean, so hotter nodes
                                                ' dominate.
                                                ts.LocalGroupData(j, k) += (((TempTNode + Math.Abs(Toffset)) ^ 4) * NodeWeight)
                                            Else
                                                ts.LocalGroupData(j, k) = ts.LocalGroupData(j, k) + (TempTNode * NodeWeight)
                                            End If
                                            ' GroupNodeSum keeps a plain unweighted sum of the
                                            ' raw values. It is only read by the zero-weight
                                            ' fallback below.
                                            GroupNodeSum(j, k) = GroupNodeSum(j, k) + (TempTNode * 1.0)

                                        Else
                                            ' Parameters other than T and Sink are summed, not
                                            ' averaged, because the division block below is
                                            ' skipped for them. Example: nodes with Q of 2 and 3
                                            ' give a group value of 5.
                                            ts.LocalGroupData(j, k) = ts.LocalGroupData(j, k) + TempTNode
                                            GroupNodeSum(j, k) = GroupNodeSum(j, k) + (TempTNode * 1.0)
                                        End If
                                    Next
                                    End If
                                End If
                            Next

                            If ts.SourceParameter = "T" Or ts.SourceParameter = "Sink" Then

                                ' Modification to handle new option for zero valued conductance sums
                                ' DS  112
                                If TempNodeWeighting(j) = 0 And tarpSession.tarpPreference.ReturnUnweightedForZeroWeightingSum <> 0 Then
                                    ' If the weights of the found nodes sum to zero and the
                                    ' preference is set, the row becomes an unweighted mean:
                                    ' GroupNodeSum divided by the count of nodes found.
                                    For k = 0 To ts.NoTimesteps - 1
                                        If UseT4Calculation = True Then
                                            ts.LocalGroupData(j, k) = (GroupNodeSum(j, k) / TempSumNodeWeighting(j))
                                        Else
                                            ts.LocalGroupData(j, k) = (GroupNodeSum(j, k) / TempSumNodeWeighting(j))
                                        End If
                                    Next
                                Else
                                    ' With the preference at zero, a zero weight sum reaches
                                    ' this division. Single division by zero raises no error,
                                    ' so that row holds NaN or infinity rather than going to
                                    ' LocErr.
                                    For k = 0 To ts.NoTimesteps - 1
                                        If UseT4Calculation = True Then
                                            ts.LocalGroupData(j, k) = (((ts.LocalGroupData(j, k) / TempNodeWeighting(j)) ^ 0.25) - Math.Abs(Toffset))
                                        Else
                                            ts.LocalGroupData(j, k) = ts.LocalGroupData(j, k) / TempNodeWeighting(j)
                                        End If
                                    Next
                                End If

                            End If

                            For k = 0 To ts.NoTimesteps - 1
                                ' Conversion runs after averaging. For T4 this order is
                                ' required, because the affine offset does not carry through
                                ' the fourth power. T is converted as value * factor + offset,
                                ' e.g. factor 2 and offset 5 turn 10 into 25. The other
                                ' branches use the factor only. Sink has no branch, so it
                                ' stays in source units.
                                If Not (ts.ConvertParam1From = ts.ConvertParam1To) Or Not (ts.ConvertParam2From = ts.ConvertParam2To) Then
                                    If ts.SourceParameter = "T" Then
                                        ts.LocalGroupData(j, k) = (ts.LocalGroupData(j, k) * ts.ConversionArray(1, ts.ConvertParam1From, ts.ConvertParam1To, 0) + ts.ConversionArray(1, ts.ConvertParam1From, ts.ConvertParam1To, 1))
                                    ElseIf ts.SourceParameter = "Q" Then
                                        ts.LocalGroupData(j, k) = (ts.LocalGroupData(j, k) * ts.ConversionArray(2, ts.ConvertParam1From, ts.ConvertParam1To, 0))
                                    ElseIf ts.SourceParameter = "Q""" Then
                                        ' "Q""" is the escaped literal Q". Its value is scaled
                                        ' by the Param1 factor and divided by a Param2 factor.
                                        ts.LocalGroupData(j, k) = ((ts.LocalGroupData(j, k) * ts.ConversionArray(2, ts.ConvertParam1From, ts.ConvertParam1To, 0)) / ts.ConversionArray(3, ts.ConvertParam2From, ts.ConvertParam2To, 0))
                                    ElseIf ts.SourceParameter = "G" Then
                                        If ts.NodeTypeList(j) = "L" Then
                                            ts.LocalGroupData(j, k) = (ts.LocalGroupData(j, k) * ts.ConversionArray(4, ts.ConvertParam1From, ts.ConvertParam1To, 0))
                                        Else
                                            ts.LocalGroupData(j, k) = (ts.LocalGroupData(j, k) * ts.ConversionArray(3, ts.ConvertParam1From, ts.ConvertParam1To, 0))
                                        End If
                                    ElseIf ts.SourceParameter = "C" Then
                                        ts.LocalGroupData(j, k) = ts.LocalGroupData(j, k) * ts.ConversionArray(6, ts.ConvertParam1From, ts.ConvertParam1To, 0)
                                    End If
                                End If


                            Next

                        Next

                    End If
                    ts = Nothing

                    ' Exit Sub keeps the normal path from falling into the error message.
                    Exit Sub
LocErr:

                    If Not IsNothing(SR) Then SR.Close()
                    MsgBox("Error in CalculateGroupsandParameters Wrapper Function: " & Err.Description)
                End Sub

            End Class


        End Class
    End Class


    Partial Public Class tarpTableCollection
        Inherits System.Collections.CollectionBase
        ''' <summary>
        ''' The sheet name must not already be used by any dataset, plot, table, graphical table
        ''' or RadkCompare. On a clash a message is shown and nothing is added.
        ''' </summary>
        Public Sub Add(ByVal SheetName As String)
            Dim i As Integer
            Dim i1 As Integer
            Dim i2 As Integer
            Dim i3 As Integer
            Dim i4 As Integer
            Dim NewTable As tarpTableCollection.tarpTable

            ' Verify that sheetname is not already a dataset
            For i = 0 To tarpSession.tarpDataSets.Count - 1
                If tarpSession.tarpDataSets(i).SheetName = SheetName Then
                    MsgBox(SheetName & " is already defined as a DataSet")
                    Exit Sub
                End If

            Next i

            ' Verify that sheetname is not already a plot
            For i1 = 0 To tarpSession.tarpPlots.Count - 1
                If tarpSession.tarpPlots(i1).SheetName = SheetName Then
                    MsgBox(SheetName & " is already defined as a Plot")
                    Exit Sub
                End If

            Next i1


            ' Verify that sheetname is not already a table
            For i2 = 0 To tarpSession.tarpTables.Count - 1
                If tarpSession.tarpTables(i2).SheetName = SheetName Then
                    MsgBox(SheetName & " is already defined as a Table")
                    Exit Sub
                End If

            Next i2

            ' Verify that sheetname is not already a graphical table
            For i3 = 0 To tarpSession.tarpGraphicalTables.Count - 1
                If tarpSession.tarpGraphicalTables(i3).SheetName = SheetName Then
                    MsgBox(SheetName & " is already defined as a GraphicalTable")
                    Exit Sub
                End If

            Next i3

            ' Verify that sheetname is not already a radkcompare
            For i4 = 0 To tarpSession.tarpRadkCompares.Count - 1
                If tarpSession.tarpRadkCompares(i4).SheetName = SheetName Then
                    MsgBox(SheetName & " is already defined as a RadkCompare")
                    Exit Sub
                End If

            Next i4


            NewTable = New tarpTable
            NewTable.SheetName = SheetName
            ' Add data to object
            List.Add(NewTable)
            ' The tree node must be added before the next line, which finds it by its sheet
            ' name to expand its parent.
            tarpSession.GetNodeFromName("Tables").Nodes.Add(SheetName)
            tarpSession.GetNodeFromName(SheetName).Parent.Expand()
        End Sub
        Public Sub Remove(ByVal SheetName As String)
            Dim i As Integer
            Dim DataSetIndex As Integer

            ' A match jumps out with i below Count. If the loop runs to the end, i equals
            ' Count. Example: three tables and no match leave i at 3, and an empty collection
            ' leaves it at 0.
            For i = 0 To Me.Count - 1
                If Me.Item(i).SheetName = SheetName Then
                    DataSetIndex = i
                    GoTo FoundIt
                End If

            Next i
FoundIt:        ' Verify that sheetname is defined as a table

            If i = Me.Count Then
                MsgBox(SheetName & " is not defined as a Table")
                Exit Sub
            End If

            ' The tree node is looked up by sheet name, so it is removed while the table is
            ' still in the list.
            If DataSetIndex > Me.Count - 1 Or DataSetIndex < 0 Then
                MessageBox.Show("Invalid Index")
                Exit Sub
            End If
            ' Delete treenode
            TreeViewControl.Nodes.Remove(tarpSession.GetNodeFromName(SheetName))
            ' Remove data to object
            List.RemoveAt(DataSetIndex)

        End Sub
        Default Public ReadOnly Property Item(ByVal index As Integer) As tarpTableCollection.tarpTable
            Get
                Return CType(List.Item(index), tarpTableCollection.tarpTable)
            End Get
        End Property
    End Class

End Class
