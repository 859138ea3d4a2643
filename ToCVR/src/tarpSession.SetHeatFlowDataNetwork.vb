Option Strict Off
Option Explicit On

Imports ToCVR.TMCoreDLL
Imports ToCVR.TMNetworkDLL
#Region "Imports"
Imports System
Imports System.Math
Imports System.Drawing
Imports System.Collections
Imports System.Windows.Forms
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
#End Region

Partial Public Class tarpSession
    Inherits System.Windows.Forms.Control
    Partial Public Class tarpBinaryHeatMapCollection
        Inherits System.Collections.CollectionBase
        Partial Public Class tarpBinaryHeatMap
            'Network
            Public Sub SetHeatFlowDataNetwork(ByVal NodeStr As String, ByVal SubmodelStr As String, ByVal GroupStr As String, ByVal GroupLevel As Byte, ByVal SortByValue As String, ByVal MinHeat As Single)
                Dim NodeRow As Integer
                Dim CondRow As Integer
                Dim CondRowJ As Integer
                Dim JRow As Integer
                ' NodeTemp is the selected node's value read from Heats at column 0. Only the node
                ' branch copies it into TempArr, and TempArr feeds row 1 of HeatFlowData under the
                ' heat columns.
                Dim NodeTemp As Single
                Dim Cond As Single
                Dim TempI As Single
                Dim TempJ As Single
                Dim Heat As Single
                Dim GrpKnt As Integer
                Dim HdrKnt As Integer
                Dim NoDtPnts As Integer
                Dim ColNum As Integer
                Dim Knt As Integer
                Dim Knt2 As Integer
                Dim NodeKnt As Integer
                ' IncludeSign is the next HeatFlowData row to fill with a conductor row. It moves
                ' on only when a row is kept, so it ends one past the last kept row.
                Dim IncludeSign As Integer
                Dim IStr As String
                Dim JStr As String
                ' SubNodeStr holds the far end's name in the group and submodel walks. That end's
                ' group indices are looked up by this name, because the node lists are keyed by
                ' name and not by data index.
                Dim SubNodeStr As String
                Dim LastNodeStr As String
                ' HdgArray maps CondType to a type letter: 0 to 4 give "L", 5 to 9 give "R" and 10
                ' to 14 give "Rk". A CondType outside 0 to 14 raises an index error and jumps to
                ' Err_Handler.
                Dim HdgArray(14) As String
                HdgArray(0) = "L"
                HdgArray(1) = "L"
                HdgArray(2) = "L"
                HdgArray(3) = "L"
                HdgArray(4) = "L"
                HdgArray(5) = "R"
                HdgArray(6) = "R"
                HdgArray(7) = "R"
                HdgArray(8) = "R"
                HdgArray(9) = "R"
                HdgArray(10) = "Rk"
                HdgArray(11) = "Rk"
                HdgArray(12) = "Rk"
                HdgArray(13) = "Rk"
                HdgArray(14) = "Rk"

                ' Any runtime error from here on, including an index error on a bad CondType or
                ' node index, jumps to Err_Handler at the end.
                On Error GoTo Err_Handler

                ' Radiative heats are computed with SigmaVal and later rescaled by this ratio. For
                ' example, LocalSigma equal to twice SigmaVal gives 2, doubling the radiative
                ' table values and the radiative totals.
                SigmaMultiplier = LocalSigma / SigmaVal

                ' Five fixed columns, plus one column per timestep for each quantity shown. For
                ' example, 3 timesteps with temperatures and heat flows shown gives 5 + 3 + 3 =
                ' 11.
                NoDtPnts = 5
                ' JRow is the next free TextMatrix row, so after the branches it equals the number
                ' of conductor rows written. Every later sizing step depends on it, from the
                ' TextMatrix trim through the sort arrays to the HeatFlowData height.
                JRow = 0
                ' Temps.NoTimesteps counts every stored timestep, not only those flagged for
                ' output. Each shown quantity therefore adds one column per stored timestep.
                If ShowTemperatures Then
                    NoDtPnts += Temps.NoTimesteps
                End If
                If ShowConductances Then
                    NoDtPnts += Temps.NoTimesteps
                End If
                If ShowHeatFlows Then
                    NoDtPnts += Temps.NoTimesteps
                End If
                ' The first index is the column and the second the row. Rows start at 501 and grow
                ' by 500 whenever JRow passes the end.
                ReDim TextMatrix(0 To NoDtPnts, 0 To 500)
                ' TmpArr holds column headings, TimeArr the time for each column, and TempArr the
                ' selected node's temperature for each column. All three are indexed by TextMatrix
                ' column, so index k always describes TextMatrix column k. Their size, NoDtPnts +
                ' 1, matches TextMatrix's first dimension.
                Dim TmpArr() As String
                ReDim TmpArr(0 To NoDtPnts)
                Dim TimeArr(0 To NoDtPnts) As String
                Dim TempArr(0 To NoDtPnts) As String

                ' Only one source is used, checked in this order: submodel, then group, then node.
                ' The first nonempty argument wins and the others are ignored.
                If SubmodelStr <> "" Then
                    ' GrpKnt2 walks the levels deeper than a group's own, from GroupLevel + 1 up
                    ' to 5. It drives the deeper-level copies of groups that hold nodes.
                    Dim GrpKnt2 As Integer
                    Dim tarpSG As New tarpGroupCollection
                    ' A line is logged only when a CoverLogStream is open. Flush writes the line
                    ' out at once, so it is already in the log if a later step raises an error.
                    If Not IsNothing(CoverLogStream) Then
                        CoverLogStream.WriteLine("Making BHF Submodel HeatFlows")
                        CoverLogStream.Flush()
                    End If

                    ' This re-arms the handler that was already set, so any error in this branch
                    ' still ends at Err_Handler and is raised again there.
                    On Error GoTo Err_Handler

                    ' This assignment replaces the collection created in the declaration, so the
                    ' level lists below are built from the session's submodel groups.
                    tarpSG = Temps.LocalSubmodelGroups
                    ' These five counters first count the names placed in each level list. Once
                    ' the lists are built, the second pass reuses them to hold the current group's
                    ' looked-up index at each level.
                    Dim maj As Integer = 0
                    Dim min As Integer = 0
                    Dim Sub1 As Integer = 0
                    Dim Sub2 As Integer = 0
                    Dim Sub3 As Integer = 0
                    With Me
                        ' Each group enters a given level list at most once, either at its own
                        ' level or through the deeper-level copy below. Count + 1 slots therefore
                        ' always hold every name plus the trailing "Misc".
                        ReDim NetworkMajorSubmodelGroupNames(0 To tarpSG.Count)
                        ReDim NetworkMinorSubmodelGroupNames(0 To tarpSG.Count)
                        ReDim NetworkSubSubmodelGroupNames(0 To tarpSG.Count)
                        ReDim NetworkSub2SubmodelGroupNames(0 To tarpSG.Count)
                        ReDim NetworkSub3SubmodelGroupNames(0 To tarpSG.Count)
                        ' The first pass over the groups only builds the five name lists. Node
                        ' assignment waits for a second pass after sorting, because the lookups
                        ' need sorted lists.
                        For GrpKnt = 0 To tarpSG.Count - 1
                            ' A GroupLevel outside 1 to 5 matches no case, so that group gets no
                            ' entry at its own level.
                            Select Case tarpSG.Item(GrpKnt).GroupLevel
                                Case 1
                                    NetworkMajorSubmodelGroupNames(maj) = tarpSG.Item(GrpKnt).GroupName
                                    maj += 1
                                Case 2
                                    NetworkMinorSubmodelGroupNames(min) = tarpSG.Item(GrpKnt).GroupName
                                    min += 1
                                Case 3
                                    NetworkSubSubmodelGroupNames(Sub1) = tarpSG.Item(GrpKnt).GroupName
                                    Sub1 += 1
                                Case 4
                                    NetworkSub2SubmodelGroupNames(Sub2) = tarpSG.Item(GrpKnt).GroupName
                                    Sub2 += 1
                                Case 5
                                    NetworkSub3SubmodelGroupNames(Sub3) = tarpSG.Item(GrpKnt).GroupName
                                    Sub3 += 1
                            End Select
                            ' NodesInGroup is read from index 1, so an upper bound above 0 means
                            ' the group holds nodes. Such a group is also listed at every deeper
                            ' level. This gives its nodes a bucket at each level even when it has
                            ' no child groups. For example, a level-2 group with nodes appears in
                            ' the minor, sub, sub2 and sub3 lists.
                            If tarpSG.Item(GrpKnt).NodesInGroup.GetUpperBound(0) > 0 Then
                                ' For a level-5 group the range 6 to 5 is empty, so the group
                                ' appears only in its own list. A level-3 group with nodes is also
                                ' added to the sub2 and sub3 lists.
                                For GrpKnt2 = tarpSG.Item(GrpKnt).GroupLevel + 1 To 5
                                    Select Case GrpKnt2
                                        Case 1
                                            NetworkMajorSubmodelGroupNames(maj) = tarpSG.Item(GrpKnt).GroupName
                                            maj += 1
                                        Case 2
                                            NetworkMinorSubmodelGroupNames(min) = tarpSG.Item(GrpKnt).GroupName
                                            min += 1
                                        Case 3
                                            NetworkSubSubmodelGroupNames(Sub1) = tarpSG.Item(GrpKnt).GroupName
                                            Sub1 += 1
                                        Case 4
                                            NetworkSub2SubmodelGroupNames(Sub2) = tarpSG.Item(GrpKnt).GroupName
                                            Sub2 += 1
                                        Case 5
                                            NetworkSub3SubmodelGroupNames(Sub3) = tarpSG.Item(GrpKnt).GroupName
                                            Sub3 += 1
                                    End Select
                                Next
                            End If
                        Next
                        ' "Misc" takes the slot after the last real name as the bucket for nodes
                        ' not found in any group. The ReDim Preserve calls below trim each list to
                        ' its real names plus "Misc".
                        NetworkMajorSubmodelGroupNames(maj) = "Misc"
                        NetworkMinorSubmodelGroupNames(min) = "Misc"
                        NetworkSubSubmodelGroupNames(Sub1) = "Misc"
                        NetworkSub2SubmodelGroupNames(Sub2) = "Misc"
                        NetworkSub3SubmodelGroupNames(Sub3) = "Misc"
                        ReDim Preserve NetworkMajorSubmodelGroupNames(0 To maj)
                        ReDim Preserve NetworkMinorSubmodelGroupNames(0 To min)
                        ReDim Preserve NetworkSubSubmodelGroupNames(0 To Sub1)
                        ReDim Preserve NetworkSub2SubmodelGroupNames(0 To Sub2)
                        ReDim Preserve NetworkSub3SubmodelGroupNames(0 To Sub3)
                        ' With no level-1 group there is nothing to sort or accumulate. The call
                        ' ends before any heat-flow matrix is allocated.
                        If maj = 0 Then
                            Exit Sub
                        End If
                        ' Each sort stops at upper bound - 1, so "Misc" stays in the last slot.
                        ' The code relies on the last index being the "Misc" bucket whenever a
                        ' name is not found.
                        QuickSort(NetworkMajorSubmodelGroupNames, 0, NetworkMajorSubmodelGroupNames.GetUpperBound(0) - 1, True, CompareOptions.LongThenString, "tarpBinaryHeatMap.SetHeatFlowDataNetwork")
                        QuickSort(NetworkMinorSubmodelGroupNames, 0, NetworkMinorSubmodelGroupNames.GetUpperBound(0) - 1, True, CompareOptions.LongThenString, "tarpBinaryHeatMap.SetHeatFlowDataNetwork")
                        QuickSort(NetworkSubSubmodelGroupNames, 0, NetworkSubSubmodelGroupNames.GetUpperBound(0) - 1, True, CompareOptions.LongThenString, "tarpBinaryHeatMap.SetHeatFlowDataNetwork")
                        QuickSort(NetworkSub2SubmodelGroupNames, 0, NetworkSub2SubmodelGroupNames.GetUpperBound(0) - 1, True, CompareOptions.LongThenString, "tarpBinaryHeatMap.SetHeatFlowDataNetwork")
                        QuickSort(NetworkSub3SubmodelGroupNames, 0, NetworkSub3SubmodelGroupNames.GetUpperBound(0) - 1, True, CompareOptions.LongThenString, "tarpBinaryHeatMap.SetHeatFlowDataNetwork")
                        ' The first dimension holds, in order: linear conductance, linear heat,
                        ' "R" conductance, "R" heat, "Rk" conductance and "Rk" heat. The last two
                        ' dimensions are the from and to group indices, including "Misc". In this
                        ' branch only the major-level matrix is written below; the other levels
                        ' are allocated only.
                        ReDim NetworkMajorSubmodelGroupHeatFlows(0 To 5, 0 To Temps.NoTimesteps - 1, 0 To maj, 0 To maj)
                        ReDim NetworkMinorSubmodelGroupHeatFlows(0 To 5, 0 To Temps.NoTimesteps - 1, 0 To min, 0 To min)
                        ReDim NetworkSubSubmodelGroupHeatFlows(0 To 5, 0 To Temps.NoTimesteps - 1, 0 To Sub1, 0 To Sub1)
                        ReDim NetworkSub2SubmodelGroupHeatFlows(0 To 5, 0 To Temps.NoTimesteps - 1, 0 To Sub2, 0 To Sub2)
                        ReDim NetworkSub3SubmodelGroupHeatFlows(0 To 5, 0 To Temps.NoTimesteps - 1, 0 To Sub3, 0 To Sub3)
                        ' These three arrays are parallel and get one row per group and node pair.
                        ' Row k holds the five level indices, the node name and the row's own
                        ' number. They start with 1001 rows.
                        ReDim NetworkNodeSubmodelGroupAssignments(0 To 4, 0 To 1000)
                        ReDim NetworkNodeSubmodelGroupNames(0 To 1000)
                        ReDim NetworkNodeSubmodelGroupIndexes(0 To 1000)
                        ' NodeKnt counts rows across all groups together. It is therefore also the
                        ' next free row in the three parallel arrays.
                        NodeKnt = 0
                        ' In the second pass, each group with nodes resolves its index at all five
                        ' levels, and every node it lists takes those indices.
                        For GrpKnt = 0 To tarpSG.Count - 1
                            If tarpSG.Item(GrpKnt).NodesInGroup.GetUpperBound(0) > 0 Then
                                ' A group without nodes skips this lookup. Its node loop below
                                ' runs from 1 to 0 or less, so it never uses the stale maj to Sub3
                                ' values.
                                Select Case tarpSG.Item(GrpKnt).GroupLevel
                                    ' Indices above a group's own level come from its ancestors,
                                    ' reached by passing ParentGroup back into Item. Indices at
                                    ' and below its level use its own name, which is present
                                    ' through the deeper-level copy. For a level-3 group G under P
                                    ' under M, maj is M's index, min is P's, and Sub1 to Sub3 are
                                    ' G's. Each search stops at upper bound - 1, so "Misc" is
                                    ' never matched and a missing name gives -1.
                                    Case 1
                                        maj = BinarySearch(tarpSG.Item(GrpKnt).GroupName, NetworkMajorSubmodelGroupNames, 0, -1, NetworkMajorSubmodelGroupNames.GetUpperBound(0) - 1)
                                        min = BinarySearch(tarpSG.Item(GrpKnt).GroupName, NetworkMinorSubmodelGroupNames, 0, -1, NetworkMinorSubmodelGroupNames.GetUpperBound(0) - 1)
                                        Sub1 = BinarySearch(tarpSG.Item(GrpKnt).GroupName, NetworkSubSubmodelGroupNames, 0, -1, NetworkSubSubmodelGroupNames.GetUpperBound(0) - 1)
                                        Sub2 = BinarySearch(tarpSG.Item(GrpKnt).GroupName, NetworkSub2SubmodelGroupNames, 0, -1, NetworkSub2SubmodelGroupNames.GetUpperBound(0) - 1)
                                        Sub3 = BinarySearch(tarpSG.Item(GrpKnt).GroupName, NetworkSub3SubmodelGroupNames, 0, -1, NetworkSub3SubmodelGroupNames.GetUpperBound(0) - 1)
                                    Case 2
                                        maj = BinarySearch(tarpSG.Item(GrpKnt).ParentGroup, NetworkMajorSubmodelGroupNames, 0, -1, NetworkMajorSubmodelGroupNames.GetUpperBound(0) - 1)
                                        min = BinarySearch(tarpSG.Item(GrpKnt).GroupName, NetworkMinorSubmodelGroupNames, 0, -1, NetworkMinorSubmodelGroupNames.GetUpperBound(0) - 1)
                                        Sub1 = BinarySearch(tarpSG.Item(GrpKnt).GroupName, NetworkSubSubmodelGroupNames, 0, -1, NetworkSubSubmodelGroupNames.GetUpperBound(0) - 1)
                                        Sub2 = BinarySearch(tarpSG.Item(GrpKnt).GroupName, NetworkSub2SubmodelGroupNames, 0, -1, NetworkSub2SubmodelGroupNames.GetUpperBound(0) - 1)
                                        Sub3 = BinarySearch(tarpSG.Item(GrpKnt).GroupName, NetworkSub3SubmodelGroupNames, 0, -1, NetworkSub3SubmodelGroupNames.GetUpperBound(0) - 1)
                                    Case 3
                                        maj = BinarySearch(tarpSG.Item(tarpSG.Item(GrpKnt).ParentGroup).ParentGroup, NetworkMajorSubmodelGroupNames, 0, -1, NetworkMajorSubmodelGroupNames.GetUpperBound(0) - 1)
                                        min = BinarySearch(tarpSG.Item(GrpKnt).ParentGroup, NetworkMinorSubmodelGroupNames, 0, -1, NetworkMinorSubmodelGroupNames.GetUpperBound(0) - 1)
                                        Sub1 = BinarySearch(tarpSG.Item(GrpKnt).GroupName, NetworkSubSubmodelGroupNames, 0, -1, NetworkSubSubmodelGroupNames.GetUpperBound(0) - 1)
                                        Sub2 = BinarySearch(tarpSG.Item(GrpKnt).GroupName, NetworkSub2SubmodelGroupNames, 0, -1, NetworkSub2SubmodelGroupNames.GetUpperBound(0) - 1)
                                        Sub3 = BinarySearch(tarpSG.Item(GrpKnt).GroupName, NetworkSub3SubmodelGroupNames, 0, -1, NetworkSub3SubmodelGroupNames.GetUpperBound(0) - 1)
                                    Case 4
                                        maj = BinarySearch(tarpSG.Item(tarpSG.Item(tarpSG.Item(GrpKnt).ParentGroup).ParentGroup).ParentGroup, NetworkMajorSubmodelGroupNames, 0, -1, NetworkMajorSubmodelGroupNames.GetUpperBound(0) - 1)
                                        min = BinarySearch(tarpSG.Item(tarpSG.Item(GrpKnt).ParentGroup).ParentGroup, NetworkMinorSubmodelGroupNames, 0, -1, NetworkMinorSubmodelGroupNames.GetUpperBound(0) - 1)
                                        Sub1 = BinarySearch(tarpSG.Item(GrpKnt).ParentGroup, NetworkSubSubmodelGroupNames, 0, -1, NetworkSubSubmodelGroupNames.GetUpperBound(0) - 1)
                                        Sub2 = BinarySearch(tarpSG.Item(GrpKnt).GroupName, NetworkSub2SubmodelGroupNames, 0, -1, NetworkSub2SubmodelGroupNames.GetUpperBound(0) - 1)
                                        Sub3 = BinarySearch(tarpSG.Item(GrpKnt).GroupName, NetworkSub3SubmodelGroupNames, 0, -1, NetworkSub3SubmodelGroupNames.GetUpperBound(0) - 1)
                                    Case 5
                                        maj = BinarySearch(tarpSG.Item(tarpSG.Item(tarpSG.Item(tarpSG.Item(GrpKnt).ParentGroup).ParentGroup).ParentGroup).ParentGroup, NetworkMajorSubmodelGroupNames, 0, -1, NetworkMajorSubmodelGroupNames.GetUpperBound(0) - 1)
                                        min = BinarySearch(tarpSG.Item(tarpSG.Item(tarpSG.Item(GrpKnt).ParentGroup).ParentGroup).ParentGroup, NetworkMinorSubmodelGroupNames, 0, -1, NetworkMinorSubmodelGroupNames.GetUpperBound(0) - 1)
                                        Sub1 = BinarySearch(tarpSG.Item(tarpSG.Item(GrpKnt).ParentGroup).ParentGroup, NetworkSubSubmodelGroupNames, 0, -1, NetworkSubSubmodelGroupNames.GetUpperBound(0) - 1)
                                        Sub2 = BinarySearch(tarpSG.Item(GrpKnt).ParentGroup, NetworkSub2SubmodelGroupNames, 0, -1, NetworkSub2SubmodelGroupNames.GetUpperBound(0) - 1)
                                        Sub3 = BinarySearch(tarpSG.Item(GrpKnt).GroupName, NetworkSub3SubmodelGroupNames, 0, -1, NetworkSub3SubmodelGroupNames.GetUpperBound(0) - 1)
                                End Select
                            End If
                            ' Node names come from NodesInGroup starting at index 1. A node listed
                            ' in two groups gets two assignment rows.
                            For NodeRow = 1 To tarpSG.Item(GrpKnt).NodesInGroup.GetUpperBound(0)
                                ' BinarySearch gives -1 when the name is absent. A missing
                                ' major-level name sends the node to "Misc" at all five levels,
                                ' even if its deeper names were found.
                                If maj = -1 Then
                                    NetworkNodeSubmodelGroupAssignments(0, NodeKnt) = NetworkMajorSubmodelGroupNames.GetUpperBound(0)
                                    ' For a node in "Misc", each level's index is that level
                                    ' list's last slot.
                                    NetworkNodeSubmodelGroupAssignments(1, NodeKnt) = NetworkMinorSubmodelGroupNames.GetUpperBound(0)
                                    NetworkNodeSubmodelGroupAssignments(2, NodeKnt) = NetworkSubSubmodelGroupNames.GetUpperBound(0)
                                    NetworkNodeSubmodelGroupAssignments(3, NodeKnt) = NetworkSub2SubmodelGroupNames.GetUpperBound(0)
                                    NetworkNodeSubmodelGroupAssignments(4, NodeKnt) = NetworkSub3SubmodelGroupNames.GetUpperBound(0)
                                    NetworkNodeSubmodelGroupNames(NodeKnt) = tarpSG.Item(GrpKnt).NodesInGroup(NodeRow)
                                    ' Each row stores its own position, so the index array starts
                                    ' as the identity mapping from row to row.
                                    NetworkNodeSubmodelGroupIndexes(NodeKnt) = NodeKnt
                                Else
                                    NetworkNodeSubmodelGroupAssignments(0, NodeKnt) = maj
                                    NetworkNodeSubmodelGroupAssignments(1, NodeKnt) = min
                                    NetworkNodeSubmodelGroupAssignments(2, NodeKnt) = Sub1
                                    NetworkNodeSubmodelGroupAssignments(3, NodeKnt) = Sub2
                                    NetworkNodeSubmodelGroupAssignments(4, NodeKnt) = Sub3
                                    NetworkNodeSubmodelGroupNames(NodeKnt) = tarpSG.Item(GrpKnt).NodesInGroup(NodeRow)
                                    NetworkNodeSubmodelGroupIndexes(NodeKnt) = NodeKnt
                                End If
                                NodeKnt += 1
                                ' Capacity always stays above NodeKnt. Growing by 1000 at a time
                                ' keeps ReDim Preserve, which copies the whole array, from running
                                ' on every node.
                                If NodeKnt > NetworkNodeSubmodelGroupAssignments.GetUpperBound(1) Then
                                    ReDim Preserve NetworkNodeSubmodelGroupAssignments(0 To 4, 0 To NodeKnt + 1000)
                                    ReDim Preserve NetworkNodeSubmodelGroupNames(0 To NodeKnt + 1000)
                                    ReDim Preserve NetworkNodeSubmodelGroupIndexes(0 To NodeKnt + 1000)
                                End If
                            Next NodeRow
                        Next GrpKnt
                    End With

                    ' The three arrays are trimmed to the NodeKnt rows filled, so their upper
                    ' bound becomes NodeKnt - 1.
                    ReDim Preserve NetworkNodeSubmodelGroupAssignments(0 To 4, 0 To NodeKnt - 1)
                    ReDim Preserve NetworkNodeSubmodelGroupNames(0 To NodeKnt - 1)
                    ReDim Preserve NetworkNodeSubmodelGroupIndexes(0 To NodeKnt - 1)
                    ' The node names are sorted so BinarySearch can find them in the accumulation
                    ' loops below.
                    QuickSort(NetworkNodeSubmodelGroupNames, 0, NetworkNodeSubmodelGroupNames.GetUpperBound(0), True, CompareOptions.LongThenString, NodeSubmodelGroupIndexes, Nothing, Nothing, Nothing, -1, False, "tarpBinaryHeatMap.SetHeatFlowDataNetwork")

                    ' NodeRec and NodeRec2 are data indices into Heats and Conds. INodeIdx and
                    ' JNodeIdx are positions in the sorted node-name list. IMaj and JMaj are the
                    ' two ends' major-level indices into the heat-flow matrix.
                    Dim NodeRec As Integer
                    Dim NodeRec2 As Integer
                    Dim INodeIdx As Integer
                    Dim JNodeIdx As Integer
                    Dim IMaj As Integer
                    Dim JMaj As Integer

                    ColNum = 0
                    ' Only groups whose name matches SubmodelStr ignoring case are walked. If
                    ' several match, all of them add into the same matrices.
                    For GrpKnt = 0 To Temps.LocalSubmodelGroups.Count - 1
                        If Temps.LocalSubmodelGroups.Item(GrpKnt).GroupName.ToUpper = SubmodelStr.ToUpper Then
                            For NodeRow = 1 To Temps.LocalSubmodelGroups.Item(GrpKnt).NodesInGroup.GetUpperBound(0)
                                ' NodeStr is passed ByVal, so reusing it as the current member's
                                ' name leaves the caller's argument unchanged.
                                NodeStr = Temps.LocalSubmodelGroups.Item(GrpKnt).NodesInGroup(NodeRow)
                                ' Without a TMMNetwork object the member is skipped entirely: no
                                ' conductors are walked for it and nothing is added to the
                                ' matrices.
                                If Not IsNothing(TMMNetwork) Then
                                    NodeRec = -1
                                    If Not IsNothing(Temps) Then
                                        NodeRec = Heats.GetNodeIndex(NodeStr)
                                        NodeTemp = Heats.GetDataPoint(NodeRec, 0)
                                    End If
                                    INodeIdx = BinarySearch(NodeStr, NodeSubmodelGroupNames, 0, -1, 0)
                                    If INodeIdx <> -1 Then
                                        ' The position in the sorted name list is mapped through
                                        ' an index array to the node's assignment row. Column 0 of
                                        ' that row is the major-level index.
                                        IMaj = NetworkNodeSubmodelGroupAssignments(0, NodeSubmodelGroupIndexes(INodeIdx))
                                    Else
                                        IMaj = NetworkMajorSubmodelGroupNames.GetUpperBound(0)
                                    End If
                                    ' CondNodeIMaster holds each conductor's I-end node name and
                                    ' is searched as a sorted list. BinarySearch lands somewhere
                                    ' inside the run of entries for this node, so the start of the
                                    ' run still has to be found.
                                    CondRow = BinarySearch(NodeStr, CondNodeIMaster, 0, -1, 0)
                                    If CondRow <> -1 Then
                                        ' BinarySearch can land anywhere inside a run of equal
                                        ' names, so this walks back to the run's first entry. With
                                        ' ["A","B","B","B","C"] and a hit at 3, the walk stops at
                                        ' 0. Index 0 holds "A", so the step below moves forward to
                                        ' 1. If the run itself starts at index 0, the walk stops
                                        ' there on a match and no step is taken.
                                        Do Until CondRow < 0 OrElse CondNodeIMaster(CondRow) <> NodeStr
                                            If CondRow = 0 Then Exit Do
                                            CondRow = CondRow - 1
                                            If CondRow = 0 Then Exit Do
                                        Loop
                                        If CondRow < 0 OrElse CondNodeIMaster(CondRow) <> NodeStr Then
                                            CondRow += 1
                                        End If

                                        ' The run is walked forward while the names still match,
                                        ' stopping at the end of the list. CondNodeICondIndex
                                        ' turns each run position into a CondLinks index. That one
                                        ' conductor record supplies both ends, the type and the
                                        ' Conds row.
                                        Do While CondRow <= CondNodeIMaster.GetUpperBound(0) AndAlso CondNodeIMaster(CondRow) = NodeStr
                                            ' CondIndex is the conductor's row in the Conds data.
                                            ' A value of -1 fails the guard below, so that
                                            ' conductor adds nothing.
                                            NodeRec2 = CondLinks(CondNodeICondIndex(CondRow)).CondIndex
                                            If CondRow <> -1 And CondRowJ <> -1 And NodeRec2 <> -1 Then
                                                ' The far end is the conductor's J end. Its name is
                                                ' turned back from the data index so it can be
                                                ' searched in the name-keyed node list.
                                                SubNodeStr = Temps.GetNodeStr(CondLinks(CondNodeICondIndex(CondRow)).NodeJIndex)
                                                JNodeIdx = BinarySearch(SubNodeStr, NodeSubmodelGroupNames, 0, -1, 0)
                                                ' A conductor is skipped when both ends resolve to
                                                ' the same name index. This includes the case where
                                                ' neither end is in any group, since both are then
                                                ' -1.
                                                If INodeIdx <> JNodeIdx Then
                                                    If JNodeIdx <> -1 Then
                                                        JMaj = NetworkNodeSubmodelGroupAssignments(0, NetworkNodeSubmodelGroupIndexes(JNodeIdx))
                                                    Else
                                                        JMaj = NetworkMajorSubmodelGroupNames.GetUpperBound(0)
                                                    End If
                                                    ' ColNum advances only on timesteps flagged in
                                                    ' OutputTimeStepsBool, so data columns are packed
                                                    ' over output steps only. With flags T,F,T, columns
                                                    ' 0 and 1 are written. The heat arrays are sized for
                                                    ' all NoTimesteps, so any trailing slots stay zero.
                                                    ColNum = 0
                                                    For Knt = 0 To Temps.NoTimesteps - 1
                                                        If Temps.OutputTimeStepsBool(Knt) = True Then
                                                            ' Temperatures are read at the packed column ColNum,
                                                            ' not at the raw timestep Knt. The ToString result
                                                            ' is turned back into a Single by the assignment,
                                                            ' which Option Strict Off permits.
                                                            TempI = Temps.GetDataPoint(CondLinks(CondNodeICondIndex(CondRow)).NodeIIndex, ColNum).ToString
                                                            TempJ = Temps.GetDataPoint(CondLinks(CondNodeICondIndex(CondRow)).NodeJIndex, ColNum).ToString
                                                            ' Once ColNum passes the last conductance column,
                                                            ' the conductance from column 0 is used instead. The
                                                            ' node branch applies the same fallback with Knt.
                                                            If ColNum > Conds.NoTimesteps - 1 Then
                                                                Cond = Conds.GetDataPoint(NodeRec2, 0)
                                                            Else
                                                                Cond = Conds.GetDataPoint(NodeRec2, ColNum)
                                                            End If
                                                            ' Heat = -Cond*(TempI - TempJ) is positive when the
                                                            ' J end is hotter, meaning heat flows into I's
                                                            ' group. It is added at [I,J] and subtracted at
                                                            ' [J,I], so heat stays antisymmetric and conductance
                                                            ' symmetric. For example, Cond 2, TempI 10 and TempJ
                                                            ' 15 give Heat 10, so [I,J] gains 10 and [J,I] loses
                                                            ' 10.
                                                            If HdgArray(CondLinks(CondNodeICondIndex(CondRow)).CondType) = "L" Then
                                                                Heat = -Cond * (TempI - TempJ)
                                                                NetworkMajorSubmodelGroupHeatFlows(0, ColNum, IMaj, JMaj) += Cond
                                                                NetworkMajorSubmodelGroupHeatFlows(1, ColNum, IMaj, JMaj) += Heat
                                                                NetworkMajorSubmodelGroupHeatFlows(0, ColNum, JMaj, IMaj) += Cond
                                                                NetworkMajorSubmodelGroupHeatFlows(1, ColNum, JMaj, IMaj) -= Heat
                                                            ElseIf HdgArray(CondLinks(CondNodeICondIndex(CondRow)).CondType) = "R" Then
                                                                ' Radiative exchange uses the fourth powers of the
                                                                ' offset temperatures, scaled by SigmaVal. If TempI
                                                                ' + Toffset is 2 and TempJ + Toffset is 1, the
                                                                ' bracket is 16 - 1 = 15, so Heat =
                                                                ' -15*Cond*SigmaVal. "R" and "Rk" use the same
                                                                ' formula but accumulate in separate slots.
                                                                Heat = -Cond * SigmaVal * (((TempI + Toffset) ^ 4) - ((TempJ + Toffset) ^ 4))
                                                                NetworkMajorSubmodelGroupHeatFlows(2, ColNum, IMaj, JMaj) += Cond
                                                                NetworkMajorSubmodelGroupHeatFlows(3, ColNum, IMaj, JMaj) += Heat
                                                                NetworkMajorSubmodelGroupHeatFlows(2, ColNum, JMaj, IMaj) += Cond
                                                                NetworkMajorSubmodelGroupHeatFlows(3, ColNum, JMaj, IMaj) -= Heat
                                                            ElseIf HdgArray(CondLinks(CondNodeICondIndex(CondRow)).CondType) = "Rk" Then
                                                                Heat = -Cond * SigmaVal * (((TempI + Toffset) ^ 4) - ((TempJ + Toffset) ^ 4))
                                                                NetworkMajorSubmodelGroupHeatFlows(4, ColNum, IMaj, JMaj) += Cond
                                                                NetworkMajorSubmodelGroupHeatFlows(5, ColNum, IMaj, JMaj) += Heat
                                                                NetworkMajorSubmodelGroupHeatFlows(4, ColNum, JMaj, IMaj) += Cond
                                                                NetworkMajorSubmodelGroupHeatFlows(5, ColNum, JMaj, IMaj) -= Heat

                                                            End If
                                                            ColNum += 1
                                                        End If
                                                    Next Knt
                                                End If
                                            End If
                                            ' This moves to the next entry of the run. The loop
                                            ' condition stops at the first entry with a different
                                            ' name.
                                            CondRow += 1
                                        Loop
                                    End If
                                    ' The second walk covers conductors whose J end is the current
                                    ' node. Together the two walks reach every conductor listed
                                    ' under this node on either side.
                                    CondRowJ = BinarySearch(NodeStr, CondNodeJMaster, 0, -1, 0)
                                    If CondRowJ <> -1 Then
                                        Do Until CondRowJ < 0 OrElse CondNodeJMaster(CondRowJ) <> NodeStr
                                            If CondRowJ = 0 Then Exit Do
                                            CondRowJ = CondRowJ - 1
                                            If CondRowJ = 0 Then Exit Do
                                        Loop
                                        ' This is the same start-of-run correction as in the
                                        ' I-side walk, applied to CondNodeJMaster.
                                        If CondRowJ < 0 OrElse CondNodeJMaster(CondRowJ) <> NodeStr Then
                                            CondRowJ += 1
                                        End If

                                        ' The selected node's group index is found once per node
                                        ' here. The far end's index is looked up per conductor
                                        ' inside the loop.
                                        JNodeIdx = BinarySearch(NodeStr, NodeSubmodelGroupNames, 0, -1, 0)
                                        ' A selected node that is in no group falls into the major
                                        ' "Misc" slot, which is the last index of the major list.
                                        If JNodeIdx <> -1 Then
                                            JMaj = NetworkNodeSubmodelGroupAssignments(0, NetworkNodeSubmodelGroupIndexes(JNodeIdx))
                                        Else
                                            JMaj = NetworkMajorSubmodelGroupNames.GetUpperBound(0)
                                        End If

                                        Do While CondRowJ <= CondNodeJMaster.GetUpperBound(0) AndAlso CondNodeJMaster(CondRowJ) = NodeStr
                                            NodeRec2 = CondLinks(CondNodeJCondIndex(CondRowJ)).CondIndex
                                            If CondRow <> -1 And CondRowJ <> -1 And NodeRec2 <> -1 Then
                                                SubNodeStr = Temps.GetNodeStr(CondLinks(CondNodeJCondIndex(CondRowJ)).NodeIIndex)
                                                INodeIdx = BinarySearch(SubNodeStr, NodeSubmodelGroupNames, 0, -1, 0)
                                                If INodeIdx <> JNodeIdx Then
                                                    If INodeIdx <> -1 Then
                                                        IMaj = NetworkNodeSubmodelGroupAssignments(0, NodeSubmodelGroupIndexes(INodeIdx))
                                                    Else
                                                        IMaj = NetworkMajorSubmodelGroupNames.GetUpperBound(0)
                                                    End If
                                                    ColNum = 0
                                                    For Knt = 0 To Temps.NoTimesteps - 1
                                                        If Temps.OutputTimeStepsBool(Knt) = True Then
                                                            TempI = Temps.GetDataPoint(CondLinks(CondNodeJCondIndex(CondRowJ)).NodeIIndex, ColNum).ToString
                                                            TempJ = Temps.GetDataPoint(CondLinks(CondNodeJCondIndex(CondRowJ)).NodeJIndex, ColNum).ToString
                                                            If ColNum > Conds.NoTimesteps - 1 Then
                                                                Cond = Conds.GetDataPoint(NodeRec2, 0)
                                                            Else
                                                                Cond = Conds.GetDataPoint(NodeRec2, ColNum)
                                                            End If

                                                            If HdgArray(CondLinks(CondNodeJCondIndex(CondRowJ)).CondType) = "L" Then
                                                                Heat = -Cond * (TempI - TempJ)
                                                                NetworkMajorSubmodelGroupHeatFlows(0, ColNum, IMaj, JMaj) += Cond
                                                                NetworkMajorSubmodelGroupHeatFlows(1, ColNum, IMaj, JMaj) += Heat
                                                                NetworkMajorSubmodelGroupHeatFlows(0, ColNum, JMaj, IMaj) += Cond
                                                                NetworkMajorSubmodelGroupHeatFlows(1, ColNum, JMaj, IMaj) -= Heat
                                                            ElseIf HdgArray(CondLinks(CondNodeJCondIndex(CondRowJ)).CondType) = "R" Then
                                                                Heat = -Cond * SigmaVal * (((TempI + Toffset) ^ 4) - ((TempJ + Toffset) ^ 4))
                                                                NetworkMajorSubmodelGroupHeatFlows(2, ColNum, IMaj, JMaj) += Cond
                                                                NetworkMajorSubmodelGroupHeatFlows(3, ColNum, IMaj, JMaj) += Heat
                                                                NetworkMajorSubmodelGroupHeatFlows(2, ColNum, JMaj, IMaj) += Cond
                                                                NetworkMajorSubmodelGroupHeatFlows(3, ColNum, JMaj, IMaj) -= Heat
                                                            ElseIf HdgArray(CondLinks(CondNodeJCondIndex(CondRowJ)).CondType) = "Rk" Then
                                                                Heat = -Cond * SigmaVal * (((TempI + Toffset) ^ 4) - ((TempJ + Toffset) ^ 4))
                                                                NetworkMajorSubmodelGroupHeatFlows(4, ColNum, IMaj, JMaj) += Cond
                                                                NetworkMajorSubmodelGroupHeatFlows(5, ColNum, IMaj, JMaj) += Heat
                                                                NetworkMajorSubmodelGroupHeatFlows(4, ColNum, JMaj, IMaj) += Cond
                                                                NetworkMajorSubmodelGroupHeatFlows(5, ColNum, JMaj, IMaj) -= Heat

                                                            End If
                                                            ColNum += 1
                                                        End If
                                                    Next Knt
                                                End If
                                            End If
                                            CondRowJ += 1
                                        Loop
                                        ' LastNodeStr is updated only for members that have a
                                        ' J-side run. A member with only I-side conductors leaves
                                        ' it as it was.
                                        LastNodeStr = NodeStr
                                    End If
                                End If
                            Next NodeRow
                        End If
                    Next GrpKnt
                    ' This clears the local copy of the last member name. The title cells filled
                    ' at the end take LastNodeStr instead.
                    NodeStr = ""
                ElseIf GroupStr <> "" Then
                    ' This branch repeats the submodel construction on Temps.LocalGroups and
                    ' writes the NetworkXGroup arrays. It uses the same name lists, "Misc" slots,
                    ' sorts and node assignments.
                    Dim GrpKnt2 As Integer
                    Dim tarpG As New tarpGroupCollection
                    If Not IsNothing(CoverLogStream) Then
                        CoverLogStream.WriteLine("Making BHF Group HeatFlows")
                        CoverLogStream.Flush()
                    End If

                    On Error GoTo Err_Handler

                    ' As in the submodel branch, this replaces the freshly created collection with
                    ' the session's groups, and the level lists are built from them.
                    tarpG = Temps.LocalGroups
                    Dim maj As Integer = 0
                    Dim min As Integer = 0
                    Dim Sub1 As Integer = 0
                    Dim Sub2 As Integer = 0
                    Dim Sub3 As Integer = 0
                    With Me
                        ReDim NetworkMajorGroupNames(0 To tarpG.Count)
                        ReDim NetworkMinorGroupNames(0 To tarpG.Count)
                        ReDim NetworkSubGroupNames(0 To tarpG.Count)
                        ReDim NetworkSub2GroupNames(0 To tarpG.Count)
                        ReDim NetworkSub3GroupNames(0 To tarpG.Count)
                        ' A group enters the list for its own level. A group with nodes is also
                        ' copied into every deeper list, so a level-1 group with nodes gets a slot
                        ' at all five levels.
                        For GrpKnt = 0 To tarpG.Count - 1
                            Select Case tarpG.Item(GrpKnt).GroupLevel
                                Case 1
                                    NetworkMajorGroupNames(maj) = tarpG.Item(GrpKnt).GroupName
                                    maj += 1
                                Case 2
                                    NetworkMinorGroupNames(min) = tarpG.Item(GrpKnt).GroupName
                                    min += 1
                                Case 3
                                    NetworkSubGroupNames(Sub1) = tarpG.Item(GrpKnt).GroupName
                                    Sub1 += 1
                                Case 4
                                    NetworkSub2GroupNames(Sub2) = tarpG.Item(GrpKnt).GroupName
                                    Sub2 += 1
                                Case 5
                                    NetworkSub3GroupNames(Sub3) = tarpG.Item(GrpKnt).GroupName
                                    Sub3 += 1
                            End Select
                            If tarpG.Item(GrpKnt).NodesInGroup.GetUpperBound(0) > 0 Then
                                For GrpKnt2 = tarpG.Item(GrpKnt).GroupLevel + 1 To 5
                                    Select Case GrpKnt2
                                        Case 1
                                            NetworkMajorGroupNames(maj) = tarpG.Item(GrpKnt).GroupName
                                            maj += 1
                                        Case 2
                                            NetworkMinorGroupNames(min) = tarpG.Item(GrpKnt).GroupName
                                            min += 1
                                        Case 3
                                            NetworkSubGroupNames(Sub1) = tarpG.Item(GrpKnt).GroupName
                                            Sub1 += 1
                                        Case 4
                                            NetworkSub2GroupNames(Sub2) = tarpG.Item(GrpKnt).GroupName
                                            Sub2 += 1
                                        Case 5
                                            NetworkSub3GroupNames(Sub3) = tarpG.Item(GrpKnt).GroupName
                                            Sub3 += 1
                                    End Select
                                Next
                            End If
                        Next
                        ' The slot just after the last real name becomes "Misc" in each list.
                        ' Names that cannot be found are sent to this bucket.
                        NetworkMajorGroupNames(maj) = "Misc"
                        NetworkMinorGroupNames(min) = "Misc"
                        NetworkSubGroupNames(Sub1) = "Misc"
                        NetworkSub2GroupNames(Sub2) = "Misc"
                        NetworkSub3GroupNames(Sub3) = "Misc"
                        ReDim Preserve NetworkMajorGroupNames(0 To maj)
                        ReDim Preserve NetworkMinorGroupNames(0 To min)
                        ReDim Preserve NetworkSubGroupNames(0 To Sub1)
                        ReDim Preserve NetworkSub2GroupNames(0 To Sub2)
                        ReDim Preserve NetworkSub3GroupNames(0 To Sub3)
                        ' An early exit here leaves HeatFlowData and the five heat-flow matrices
                        ' as they were after the previous call. TextMatrix and the five name
                        ' lists, however, have already been replaced.
                        If maj = 0 Then
                            Exit Sub
                        End If
                        ' Each sort ends at upper bound - 1, so "Misc" stays last. The lookups
                        ' below likewise search only up to upper bound - 1.
                        QuickSort(NetworkMajorGroupNames, 0, NetworkMajorGroupNames.GetUpperBound(0) - 1, True, CompareOptions.LongThenString, "tarpBinaryHeatMap.SetHeatFlowDataNetwork")
                        QuickSort(NetworkMinorGroupNames, 0, NetworkMinorGroupNames.GetUpperBound(0) - 1, True, CompareOptions.LongThenString, "tarpBinaryHeatMap.SetHeatFlowDataNetwork")
                        QuickSort(NetworkSubGroupNames, 0, NetworkSubGroupNames.GetUpperBound(0) - 1, True, CompareOptions.LongThenString, "tarpBinaryHeatMap.SetHeatFlowDataNetwork")
                        QuickSort(NetworkSub2GroupNames, 0, NetworkSub2GroupNames.GetUpperBound(0) - 1, True, CompareOptions.LongThenString, "tarpBinaryHeatMap.SetHeatFlowDataNetwork")
                        QuickSort(NetworkSub3GroupNames, 0, NetworkSub3GroupNames.GetUpperBound(0) - 1, True, CompareOptions.LongThenString, "tarpBinaryHeatMap.SetHeatFlowDataNetwork")
                        ' At this point maj to Sub3 still hold the name counts, which are also the
                        ' "Misc" indices. With 3 major names, maj is 3, and the last two
                        ' dimensions of the major matrix run 0 to 3.
                        ReDim NetworkMajorGroupHeatFlows(0 To 5, 0 To Temps.NoTimesteps - 1, 0 To maj, 0 To maj)
                        ReDim NetworkMinorGroupHeatFlows(0 To 5, 0 To Temps.NoTimesteps - 1, 0 To min, 0 To min)
                        ReDim NetworkSubGroupHeatFlows(0 To 5, 0 To Temps.NoTimesteps - 1, 0 To Sub1, 0 To Sub1)
                        ReDim NetworkSub2GroupHeatFlows(0 To 5, 0 To Temps.NoTimesteps - 1, 0 To Sub2, 0 To Sub2)
                        ReDim NetworkSub3GroupHeatFlows(0 To 5, 0 To Temps.NoTimesteps - 1, 0 To Sub3, 0 To Sub3)
                        ' The node assignment arrays start at 1001 rows. They grow below in steps
                        ' of 1000, as in the submodel branch.
                        ReDim NetworkNodeGroupAssignments(0 To 4, 0 To 1000)
                        ReDim NetworkNodeGroupNames(0 To 1000)
                        ReDim NetworkNodeGroupIndexes(0 To 1000)
                        NodeKnt = 0
                        For GrpKnt = 0 To tarpG.Count - 1
                            If tarpG.Item(GrpKnt).NodesInGroup.GetUpperBound(0) > 0 Then
                                ' Ancestor names come from ParentGroup chains. A level-4 group
                                ' takes its major index from its great-grandparent, its minor
                                ' index from its grandparent and its Sub1 index from its parent.
                                ' Its Sub2 and Sub3 indices use its own name.
                                Select Case tarpG.Item(GrpKnt).GroupLevel
                                    Case 1
                                        maj = BinarySearch(tarpG.Item(GrpKnt).GroupName, NetworkMajorGroupNames, 0, -1, NetworkMajorGroupNames.GetUpperBound(0) - 1)
                                        min = BinarySearch(tarpG.Item(GrpKnt).GroupName, NetworkMinorGroupNames, 0, -1, NetworkMinorGroupNames.GetUpperBound(0) - 1)
                                        Sub1 = BinarySearch(tarpG.Item(GrpKnt).GroupName, NetworkSubGroupNames, 0, -1, NetworkSubGroupNames.GetUpperBound(0) - 1)
                                        Sub2 = BinarySearch(tarpG.Item(GrpKnt).GroupName, NetworkSub2GroupNames, 0, -1, NetworkSub2GroupNames.GetUpperBound(0) - 1)
                                        Sub3 = BinarySearch(tarpG.Item(GrpKnt).GroupName, NetworkSub3GroupNames, 0, -1, NetworkSub3GroupNames.GetUpperBound(0) - 1)
                                    Case 2
                                        maj = BinarySearch(tarpG.Item(GrpKnt).ParentGroup, NetworkMajorGroupNames, 0, -1, NetworkMajorGroupNames.GetUpperBound(0) - 1)
                                        min = BinarySearch(tarpG.Item(GrpKnt).GroupName, NetworkMinorGroupNames, 0, -1, NetworkMinorGroupNames.GetUpperBound(0) - 1)
                                        Sub1 = BinarySearch(tarpG.Item(GrpKnt).GroupName, NetworkSubGroupNames, 0, -1, NetworkSubGroupNames.GetUpperBound(0) - 1)
                                        Sub2 = BinarySearch(tarpG.Item(GrpKnt).GroupName, NetworkSub2GroupNames, 0, -1, NetworkSub2GroupNames.GetUpperBound(0) - 1)
                                        Sub3 = BinarySearch(tarpG.Item(GrpKnt).GroupName, NetworkSub3GroupNames, 0, -1, NetworkSub3GroupNames.GetUpperBound(0) - 1)
                                    Case 3
                                        maj = BinarySearch(tarpG.Item(tarpG.Item(GrpKnt).ParentGroup).ParentGroup, NetworkMajorGroupNames, 0, -1, NetworkMajorGroupNames.GetUpperBound(0) - 1)
                                        min = BinarySearch(tarpG.Item(GrpKnt).ParentGroup, NetworkMinorGroupNames, 0, -1, NetworkMinorGroupNames.GetUpperBound(0) - 1)
                                        Sub1 = BinarySearch(tarpG.Item(GrpKnt).GroupName, NetworkSubGroupNames, 0, -1, NetworkSubGroupNames.GetUpperBound(0) - 1)
                                        Sub2 = BinarySearch(tarpG.Item(GrpKnt).GroupName, NetworkSub2GroupNames, 0, -1, NetworkSub2GroupNames.GetUpperBound(0) - 1)
                                        Sub3 = BinarySearch(tarpG.Item(GrpKnt).GroupName, NetworkSub3GroupNames, 0, -1, NetworkSub3GroupNames.GetUpperBound(0) - 1)
                                    Case 4
                                        maj = BinarySearch(tarpG.Item(tarpG.Item(tarpG.Item(GrpKnt).ParentGroup).ParentGroup).ParentGroup, NetworkMajorGroupNames, 0, -1, NetworkMajorGroupNames.GetUpperBound(0) - 1)
                                        min = BinarySearch(tarpG.Item(tarpG.Item(GrpKnt).ParentGroup).ParentGroup, NetworkMinorGroupNames, 0, -1, NetworkMinorGroupNames.GetUpperBound(0) - 1)
                                        Sub1 = BinarySearch(tarpG.Item(GrpKnt).ParentGroup, NetworkSubGroupNames, 0, -1, NetworkSubGroupNames.GetUpperBound(0) - 1)
                                        Sub2 = BinarySearch(tarpG.Item(GrpKnt).GroupName, NetworkSub2GroupNames, 0, -1, NetworkSub2GroupNames.GetUpperBound(0) - 1)
                                        Sub3 = BinarySearch(tarpG.Item(GrpKnt).GroupName, NetworkSub3GroupNames, 0, -1, NetworkSub3GroupNames.GetUpperBound(0) - 1)
                                    Case 5
                                        maj = BinarySearch(tarpG.Item(tarpG.Item(tarpG.Item(tarpG.Item(GrpKnt).ParentGroup).ParentGroup).ParentGroup).ParentGroup, NetworkMajorGroupNames, 0, -1, NetworkMajorGroupNames.GetUpperBound(0) - 1)
                                        min = BinarySearch(tarpG.Item(tarpG.Item(tarpG.Item(GrpKnt).ParentGroup).ParentGroup).ParentGroup, NetworkMinorGroupNames, 0, -1, NetworkMinorGroupNames.GetUpperBound(0) - 1)
                                        Sub1 = BinarySearch(tarpG.Item(tarpG.Item(GrpKnt).ParentGroup).ParentGroup, NetworkSubGroupNames, 0, -1, NetworkSubGroupNames.GetUpperBound(0) - 1)
                                        Sub2 = BinarySearch(tarpG.Item(GrpKnt).ParentGroup, NetworkSub2GroupNames, 0, -1, NetworkSub2GroupNames.GetUpperBound(0) - 1)
                                        Sub3 = BinarySearch(tarpG.Item(GrpKnt).GroupName, NetworkSub3GroupNames, 0, -1, NetworkSub3GroupNames.GetUpperBound(0) - 1)
                                End Select
                            End If
                            ' NodesInGroup is read from index 1. A group whose upper bound is 0
                            ' therefore never enters this loop and adds no rows.
                            For NodeRow = 1 To tarpG.Item(GrpKnt).NodesInGroup.GetUpperBound(0)
                                ' When the group's major ancestor is not found, all five columns
                                ' point at each level's "Misc" slot.
                                If maj = -1 Then
                                    NetworkNodeGroupAssignments(0, NodeKnt) = NetworkMajorGroupNames.GetUpperBound(0)
                                    NetworkNodeGroupAssignments(1, NodeKnt) = NetworkMinorGroupNames.GetUpperBound(0)
                                    NetworkNodeGroupAssignments(2, NodeKnt) = NetworkSubGroupNames.GetUpperBound(0)
                                    NetworkNodeGroupAssignments(3, NodeKnt) = NetworkSub2GroupNames.GetUpperBound(0)
                                    NetworkNodeGroupAssignments(4, NodeKnt) = NetworkSub3GroupNames.GetUpperBound(0)
                                    NetworkNodeGroupNames(NodeKnt) = tarpG.Item(GrpKnt).NodesInGroup(NodeRow)
                                    NetworkNodeGroupIndexes(NodeKnt) = NodeKnt
                                Else
                                    NetworkNodeGroupAssignments(0, NodeKnt) = maj
                                    NetworkNodeGroupAssignments(1, NodeKnt) = min
                                    NetworkNodeGroupAssignments(2, NodeKnt) = Sub1
                                    NetworkNodeGroupAssignments(3, NodeKnt) = Sub2
                                    NetworkNodeGroupAssignments(4, NodeKnt) = Sub3
                                    NetworkNodeGroupNames(NodeKnt) = tarpG.Item(GrpKnt).NodesInGroup(NodeRow)
                                    NetworkNodeGroupIndexes(NodeKnt) = NodeKnt
                                End If
                                NodeKnt += 1
                                If NodeKnt > NetworkNodeGroupAssignments.GetUpperBound(1) Then
                                    ReDim Preserve NetworkNodeGroupAssignments(0 To 4, 0 To NodeKnt + 1000)
                                    ReDim Preserve NetworkNodeGroupNames(0 To NodeKnt + 1000)
                                    ReDim Preserve NetworkNodeGroupIndexes(0 To NodeKnt + 1000)
                                End If
                            Next NodeRow
                        Next GrpKnt
                    End With

                    ' The arrays are trimmed to the NodeKnt rows filled, as in the submodel
                    ' branch.
                    ReDim Preserve NetworkNodeGroupAssignments(0 To 4, 0 To NodeKnt - 1)
                    ReDim Preserve NetworkNodeGroupNames(0 To NodeKnt - 1)
                    ReDim Preserve NetworkNodeGroupIndexes(0 To NodeKnt - 1)
                    ' The node names are sorted so the BinarySearch lookups in the walks below can
                    ' find each end's assignment row.
                    QuickSort(NetworkNodeGroupNames, 0, NetworkNodeGroupNames.GetUpperBound(0), True, CompareOptions.LongThenString, NodeGroupIndexes, Nothing, Nothing, Nothing, -1, False, "tarpBinaryHeatMap.SetHeatFlowDataNetwork")
                    ' Each end keeps five indices here, one per level, so a single conductor can
                    ' update all five level matrices.
                    Dim NodeRec As Integer
                    Dim NodeRec2 As Integer
                    Dim INodeIdx As Integer
                    Dim JNodeIdx As Integer
                    Dim IMaj As Integer
                    Dim IMin As Integer
                    Dim ISub1 As Integer
                    Dim ISub2 As Integer
                    Dim ISub3 As Integer
                    Dim JMaj As Integer
                    Dim JMin As Integer
                    Dim JSub1 As Integer
                    Dim JSub2 As Integer
                    Dim JSub3 As Integer

                    ColNum = 0
                    ' Unlike the submodel branch, every conductor here adds into all five level
                    ' matrices. Each level uses that end's index at that level, so a table at any
                    ' level can be read directly.
                    For GrpKnt = 0 To Temps.LocalGroups.Count - 1
                        ' Only groups named GroupStr, compared without regard to case, are walked.
                        ' Every matching group adds into the same matrices.
                        If Temps.LocalGroups.Item(GrpKnt).GroupName.ToUpper = GroupStr.ToUpper Then
                            For NodeRow = 1 To Temps.LocalGroups.Item(GrpKnt).NodesInGroup.GetUpperBound(0)
                                ' NodeStr is a ByVal parameter, so reusing it as the current
                                ' member's name does not reach the caller.
                                NodeStr = Temps.LocalGroups.Item(GrpKnt).NodesInGroup(NodeRow)
                                ' Without a TMMNetwork object the member is skipped and
                                ' contributes to no level.
                                If Not IsNothing(TMMNetwork) Then
                                    NodeRec = -1
                                    If Not IsNothing(Temps) Then
                                        NodeRec = Heats.GetNodeIndex(NodeStr)
                                        NodeTemp = Heats.GetDataPoint(NodeRec, 0)
                                    End If
                                    ' A node with no assignment row falls into "Misc" at every
                                    ' level, which is the last index of each list.
                                    INodeIdx = BinarySearch(NodeStr, NodeGroupNames, 0, -1, 0)
                                    If INodeIdx <> -1 Then
                                        IMaj = NetworkNodeGroupAssignments(0, NodeGroupIndexes(INodeIdx))
                                        IMin = NetworkNodeGroupAssignments(1, NodeGroupIndexes(INodeIdx))
                                        ISub1 = NetworkNodeGroupAssignments(2, NodeGroupIndexes(INodeIdx))
                                        ISub2 = NetworkNodeGroupAssignments(3, NodeGroupIndexes(INodeIdx))
                                        ISub3 = NetworkNodeGroupAssignments(4, NodeGroupIndexes(INodeIdx))
                                    Else
                                        IMaj = NetworkMajorGroupNames.GetUpperBound(0)
                                        IMin = NetworkMinorGroupNames.GetUpperBound(0)
                                        ISub1 = NetworkSubGroupNames.GetUpperBound(0)
                                        ISub2 = NetworkSub2GroupNames.GetUpperBound(0)
                                        ISub3 = NetworkSub3GroupNames.GetUpperBound(0)
                                    End If
                                    CondRow = BinarySearch(NodeStr, CondNodeIMaster, 0, -1, 0)
                                    If CondRow <> -1 Then
                                        Do Until CondRow < 0 OrElse CondNodeIMaster(CondRow) <> NodeStr
                                            If CondRow = 0 Then Exit Do
                                            CondRow = CondRow - 1
                                            If CondRow = 0 Then Exit Do
                                        Loop
                                        If CondRow < 0 OrElse CondNodeIMaster(CondRow) <> NodeStr Then
                                            CondRow += 1
                                        End If

                                        Do While CondRow <= CondNodeIMaster.GetUpperBound(0) AndAlso CondNodeIMaster(CondRow) = NodeStr
                                            NodeRec2 = CondLinks(CondNodeICondIndex(CondRow)).CondIndex
                                            If CondRow <> -1 And CondRowJ <> -1 And NodeRec2 <> -1 Then
                                                SubNodeStr = Temps.GetNodeStr(CondLinks(CondNodeICondIndex(CondRow)).NodeJIndex)
                                                ' Looking up the far end's name gives its five level
                                                ' indices. If that name is in no group, the end goes
                                                ' to "Misc" at every level.
                                                JNodeIdx = BinarySearch(SubNodeStr, NodeGroupNames, 0, -1, 0)
                                                If INodeIdx <> JNodeIdx Then
                                                    If JNodeIdx <> -1 Then
                                                        JMaj = NetworkNodeGroupAssignments(0, NetworkNodeGroupIndexes(JNodeIdx))
                                                        JMin = NetworkNodeGroupAssignments(1, NetworkNodeGroupIndexes(JNodeIdx))
                                                        JSub1 = NetworkNodeGroupAssignments(2, NetworkNodeGroupIndexes(JNodeIdx))
                                                        JSub2 = NetworkNodeGroupAssignments(3, NetworkNodeGroupIndexes(JNodeIdx))
                                                        JSub3 = NetworkNodeGroupAssignments(4, NetworkNodeGroupIndexes(JNodeIdx))
                                                    Else
                                                        JMaj = NetworkMajorGroupNames.GetUpperBound(0)
                                                        JMin = NetworkMinorGroupNames.GetUpperBound(0)
                                                        JSub1 = NetworkSubGroupNames.GetUpperBound(0)
                                                        JSub2 = NetworkSub2GroupNames.GetUpperBound(0)
                                                        JSub3 = NetworkSub3GroupNames.GetUpperBound(0)
                                                    End If
                                                    ' ColNum restarts for each conductor and moves only
                                                    ' on output steps. Every level's slots for one
                                                    ' conductor and step are therefore written at the
                                                    ' same packed column.
                                                    ColNum = 0
                                                    For Knt = 0 To Temps.NoTimesteps - 1
                                                        If Temps.OutputTimeStepsBool(Knt) = True Then
                                                            TempI = Temps.GetDataPoint(CondLinks(CondNodeICondIndex(CondRow)).NodeIIndex, ColNum).ToString
                                                            TempJ = Temps.GetDataPoint(CondLinks(CondNodeICondIndex(CondRow)).NodeJIndex, ColNum).ToString
                                                            ' Past the last conductance column, the conductance
                                                            ' from column 0 is used.
                                                            If ColNum > Conds.NoTimesteps - 1 Then
                                                                Cond = Conds.GetDataPoint(NodeRec2, 0)
                                                            Else
                                                                Cond = Conds.GetDataPoint(NodeRec2, ColNum)
                                                            End If
                                                            ' The type letter picks the slot pair. For example,
                                                            ' a CondType of 7 maps to "R", so its conductance
                                                            ' goes to slot 2 and its heat to slot 3 at every
                                                            ' level.
                                                            If HdgArray(CondLinks(CondNodeICondIndex(CondRow)).CondType) = "L" Then
                                                                Heat = -Cond * (TempI - TempJ)
                                                                ' At each level the [I,J] and [J,I] updates keep
                                                                ' conductance symmetric and heat antisymmetric, as
                                                                ' in the submodel branch.
                                                                NetworkMajorGroupHeatFlows(0, ColNum, IMaj, JMaj) += Cond
                                                                NetworkMajorGroupHeatFlows(1, ColNum, IMaj, JMaj) += Heat
                                                                NetworkMajorGroupHeatFlows(0, ColNum, JMaj, IMaj) += Cond
                                                                NetworkMajorGroupHeatFlows(1, ColNum, JMaj, IMaj) -= Heat
                                                                NetworkMinorGroupHeatFlows(0, ColNum, IMin, JMin) += Cond
                                                                NetworkMinorGroupHeatFlows(1, ColNum, IMin, JMin) += Heat
                                                                NetworkMinorGroupHeatFlows(0, ColNum, JMin, IMin) += Cond
                                                                NetworkMinorGroupHeatFlows(1, ColNum, JMin, IMin) -= Heat
                                                                NetworkSubGroupHeatFlows(0, ColNum, ISub1, JSub1) += Cond
                                                                NetworkSubGroupHeatFlows(1, ColNum, ISub1, JSub1) += Heat
                                                                NetworkSubGroupHeatFlows(0, ColNum, JSub1, ISub1) += Cond
                                                                NetworkSubGroupHeatFlows(1, ColNum, JSub1, ISub1) -= Heat
                                                                NetworkSub2GroupHeatFlows(0, ColNum, ISub2, JSub2) += Cond
                                                                NetworkSub2GroupHeatFlows(1, ColNum, ISub2, JSub2) += Heat
                                                                NetworkSub2GroupHeatFlows(0, ColNum, JSub2, ISub2) += Cond
                                                                NetworkSub2GroupHeatFlows(1, ColNum, JSub2, ISub2) -= Heat
                                                                NetworkSub3GroupHeatFlows(0, ColNum, ISub3, JSub3) += Cond
                                                                NetworkSub3GroupHeatFlows(1, ColNum, ISub3, JSub3) += Heat
                                                                NetworkSub3GroupHeatFlows(0, ColNum, JSub3, ISub3) += Cond
                                                                NetworkSub3GroupHeatFlows(1, ColNum, JSub3, ISub3) -= Heat
                                                            ElseIf HdgArray(CondLinks(CondNodeICondIndex(CondRow)).CondType) = "R" Then
                                                                ' Radiative heat in these matrices uses SigmaVal and
                                                                ' is not rescaled. SigmaMultiplier is applied only
                                                                ' to the node-branch table and its totals.
                                                                Heat = -Cond * SigmaVal * (((TempI + Toffset) ^ 4) - ((TempJ + Toffset) ^ 4))
                                                                NetworkMajorGroupHeatFlows(2, ColNum, IMaj, JMaj) += Cond
                                                                NetworkMajorGroupHeatFlows(3, ColNum, IMaj, JMaj) += Heat
                                                                NetworkMajorGroupHeatFlows(2, ColNum, JMaj, IMaj) += Cond
                                                                NetworkMajorGroupHeatFlows(3, ColNum, JMaj, IMaj) -= Heat
                                                                NetworkMinorGroupHeatFlows(2, ColNum, IMin, JMin) += Cond
                                                                NetworkMinorGroupHeatFlows(3, ColNum, IMin, JMin) += Heat
                                                                NetworkMinorGroupHeatFlows(2, ColNum, JMin, IMin) += Cond
                                                                NetworkMinorGroupHeatFlows(3, ColNum, JMin, IMin) -= Heat
                                                                NetworkSubGroupHeatFlows(2, ColNum, ISub1, JSub1) += Cond
                                                                NetworkSubGroupHeatFlows(3, ColNum, ISub1, JSub1) += Heat
                                                                NetworkSubGroupHeatFlows(2, ColNum, JSub1, ISub1) += Cond
                                                                NetworkSubGroupHeatFlows(3, ColNum, JSub1, ISub1) -= Heat
                                                                NetworkSub2GroupHeatFlows(2, ColNum, ISub2, JSub2) += Cond
                                                                NetworkSub2GroupHeatFlows(3, ColNum, ISub2, JSub2) += Heat
                                                                NetworkSub2GroupHeatFlows(2, ColNum, JSub2, ISub2) += Cond
                                                                NetworkSub2GroupHeatFlows(3, ColNum, JSub2, ISub2) -= Heat
                                                                NetworkSub3GroupHeatFlows(2, ColNum, ISub3, JSub3) += Cond
                                                                NetworkSub3GroupHeatFlows(3, ColNum, ISub3, JSub3) += Heat
                                                                NetworkSub3GroupHeatFlows(2, ColNum, JSub3, ISub3) += Cond
                                                                NetworkSub3GroupHeatFlows(3, ColNum, JSub3, ISub3) -= Heat

                                                            ElseIf HdgArray(CondLinks(CondNodeICondIndex(CondRow)).CondType) = "Rk" Then
                                                                Heat = -Cond * SigmaVal * (((TempI + Toffset) ^ 4) - ((TempJ + Toffset) ^ 4))
                                                                NetworkMajorGroupHeatFlows(4, ColNum, IMaj, JMaj) += Cond
                                                                NetworkMajorGroupHeatFlows(5, ColNum, IMaj, JMaj) += Heat
                                                                NetworkMajorGroupHeatFlows(4, ColNum, JMaj, IMaj) += Cond
                                                                NetworkMajorGroupHeatFlows(5, ColNum, JMaj, IMaj) -= Heat
                                                                NetworkMinorGroupHeatFlows(4, ColNum, IMin, JMin) += Cond
                                                                NetworkMinorGroupHeatFlows(5, ColNum, IMin, JMin) += Heat
                                                                NetworkMinorGroupHeatFlows(4, ColNum, JMin, IMin) += Cond
                                                                NetworkMinorGroupHeatFlows(5, ColNum, JMin, IMin) -= Heat
                                                                NetworkSubGroupHeatFlows(4, ColNum, ISub1, JSub1) += Cond
                                                                NetworkSubGroupHeatFlows(5, ColNum, ISub1, JSub1) += Heat
                                                                NetworkSubGroupHeatFlows(4, ColNum, JSub1, ISub1) += Cond
                                                                NetworkSubGroupHeatFlows(5, ColNum, JSub1, ISub1) -= Heat
                                                                NetworkSub2GroupHeatFlows(4, ColNum, ISub2, JSub2) += Cond
                                                                NetworkSub2GroupHeatFlows(5, ColNum, ISub2, JSub2) += Heat
                                                                NetworkSub2GroupHeatFlows(4, ColNum, JSub2, ISub2) += Cond
                                                                NetworkSub2GroupHeatFlows(5, ColNum, JSub2, ISub2) -= Heat
                                                                NetworkSub3GroupHeatFlows(4, ColNum, ISub3, JSub3) += Cond
                                                                NetworkSub3GroupHeatFlows(5, ColNum, ISub3, JSub3) += Heat
                                                                NetworkSub3GroupHeatFlows(4, ColNum, JSub3, ISub3) += Cond
                                                                NetworkSub3GroupHeatFlows(5, ColNum, JSub3, ISub3) -= Heat
                                                            End If
                                                            ColNum += 1
                                                        End If
                                                    Next Knt
                                                End If
                                            End If
                                            CondRow += 1
                                        Loop
                                    End If
                                    ' The second walk covers conductors with this node at their J
                                    ' end.
                                    CondRowJ = BinarySearch(NodeStr, CondNodeJMaster, 0, -1, 0)
                                    If CondRowJ <> -1 Then
                                        Do Until CondRowJ < 0 OrElse CondNodeJMaster(CondRowJ) <> NodeStr
                                            If CondRowJ = 0 Then Exit Do
                                            CondRowJ = CondRowJ - 1
                                            If CondRowJ = 0 Then Exit Do
                                        Loop
                                        If CondRowJ < 0 OrElse CondNodeJMaster(CondRowJ) <> NodeStr Then
                                            CondRowJ += 1
                                        End If

                                        ' The selected node's five indices are fixed for the whole
                                        ' J-side run.
                                        JNodeIdx = BinarySearch(NodeStr, NodeGroupNames, 0, -1, 0)
                                        If JNodeIdx <> -1 Then
                                            JMaj = NetworkNodeGroupAssignments(0, NetworkNodeGroupIndexes(JNodeIdx))
                                            JMin = NetworkNodeGroupAssignments(1, NetworkNodeGroupIndexes(JNodeIdx))
                                            JSub1 = NetworkNodeGroupAssignments(2, NetworkNodeGroupIndexes(JNodeIdx))
                                            JSub2 = NetworkNodeGroupAssignments(3, NetworkNodeGroupIndexes(JNodeIdx))
                                            JSub3 = NetworkNodeGroupAssignments(4, NetworkNodeGroupIndexes(JNodeIdx))
                                        Else
                                            JMaj = NetworkMajorGroupNames.GetUpperBound(0)
                                            JMin = NetworkMinorGroupNames.GetUpperBound(0)
                                            JSub1 = NetworkSubGroupNames.GetUpperBound(0)
                                            JSub2 = NetworkSub2GroupNames.GetUpperBound(0)
                                            JSub3 = NetworkSub3GroupNames.GetUpperBound(0)
                                        End If
                                        Do While CondRowJ <= CondNodeJMaster.GetUpperBound(0) AndAlso CondNodeJMaster(CondRowJ) = NodeStr
                                            NodeRec2 = CondLinks(CondNodeJCondIndex(CondRowJ)).CondIndex
                                            If CondRow <> -1 And CondRowJ <> -1 And NodeRec2 <> -1 Then
                                                SubNodeStr = Temps.GetNodeStr(CondLinks(CondNodeJCondIndex(CondRowJ)).NodeIIndex)
                                                INodeIdx = BinarySearch(SubNodeStr, NodeGroupNames, 0, -1, 0)
                                                If INodeIdx <> JNodeIdx Then
                                                    If INodeIdx <> -1 Then
                                                        IMaj = NetworkNodeGroupAssignments(0, NodeGroupIndexes(INodeIdx))
                                                        IMin = NetworkNodeGroupAssignments(1, NodeGroupIndexes(INodeIdx))
                                                        ISub1 = NetworkNodeGroupAssignments(2, NodeGroupIndexes(INodeIdx))
                                                        ISub2 = NetworkNodeGroupAssignments(3, NodeGroupIndexes(INodeIdx))
                                                        ISub3 = NetworkNodeGroupAssignments(4, NodeGroupIndexes(INodeIdx))
                                                    Else
                                                        IMaj = NetworkMajorGroupNames.GetUpperBound(0)
                                                        IMin = NetworkMinorGroupNames.GetUpperBound(0)
                                                        ISub1 = NetworkSubGroupNames.GetUpperBound(0)
                                                        ISub2 = NetworkSub2GroupNames.GetUpperBound(0)
                                                        ISub3 = NetworkSub3GroupNames.GetUpperBound(0)
                                                    End If
                                                    ColNum = 0
                                                    For Knt = 0 To Temps.NoTimesteps - 1
                                                        If Temps.OutputTimeStepsBool(Knt) = True Then
                                                            TempI = Temps.GetDataPoint(CondLinks(CondNodeJCondIndex(CondRowJ)).NodeIIndex, ColNum).ToString
                                                            TempJ = Temps.GetDataPoint(CondLinks(CondNodeJCondIndex(CondRowJ)).NodeJIndex, ColNum).ToString
                                                            If ColNum > Conds.NoTimesteps - 1 Then
                                                                Cond = Conds.GetDataPoint(NodeRec2, 0)
                                                            Else
                                                                Cond = Conds.GetDataPoint(NodeRec2, ColNum)
                                                            End If

                                                            If HdgArray(CondLinks(CondNodeJCondIndex(CondRowJ)).CondType) = "L" Then
                                                                Heat = -Cond * (TempI - TempJ)
                                                                NetworkMajorGroupHeatFlows(0, ColNum, IMaj, JMaj) += Cond
                                                                NetworkMajorGroupHeatFlows(1, ColNum, IMaj, JMaj) += Heat
                                                                NetworkMajorGroupHeatFlows(0, ColNum, JMaj, IMaj) += Cond
                                                                NetworkMajorGroupHeatFlows(1, ColNum, JMaj, IMaj) -= Heat
                                                                NetworkMinorGroupHeatFlows(0, ColNum, IMin, JMin) += Cond
                                                                NetworkMinorGroupHeatFlows(1, ColNum, IMin, JMin) += Heat
                                                                NetworkMinorGroupHeatFlows(0, ColNum, JMin, IMin) += Cond
                                                                NetworkMinorGroupHeatFlows(1, ColNum, JMin, IMin) -= Heat
                                                                NetworkSubGroupHeatFlows(0, ColNum, ISub1, JSub1) += Cond
                                                                NetworkSubGroupHeatFlows(1, ColNum, ISub1, JSub1) += Heat
                                                                NetworkSubGroupHeatFlows(0, ColNum, JSub1, ISub1) += Cond
                                                                NetworkSubGroupHeatFlows(1, ColNum, JSub1, ISub1) -= Heat
                                                                NetworkSub2GroupHeatFlows(0, ColNum, ISub2, JSub2) += Cond
                                                                NetworkSub2GroupHeatFlows(1, ColNum, ISub2, JSub2) += Heat
                                                                NetworkSub2GroupHeatFlows(0, ColNum, JSub2, ISub2) += Cond
                                                                NetworkSub2GroupHeatFlows(1, ColNum, JSub2, ISub2) -= Heat
                                                                NetworkSub3GroupHeatFlows(0, ColNum, ISub3, JSub3) += Cond
                                                                NetworkSub3GroupHeatFlows(1, ColNum, ISub3, JSub3) += Heat
                                                                NetworkSub3GroupHeatFlows(0, ColNum, JSub3, ISub3) += Cond
                                                                NetworkSub3GroupHeatFlows(1, ColNum, JSub3, ISub3) -= Heat
                                                            ElseIf HdgArray(CondLinks(CondNodeJCondIndex(CondRowJ)).CondType) = "R" Then
                                                                Heat = -Cond * SigmaVal * (((TempI + Toffset) ^ 4) - ((TempJ + Toffset) ^ 4))
                                                                NetworkMajorGroupHeatFlows(2, ColNum, IMaj, JMaj) += Cond
                                                                NetworkMajorGroupHeatFlows(3, ColNum, IMaj, JMaj) += Heat
                                                                NetworkMajorGroupHeatFlows(2, ColNum, JMaj, IMaj) += Cond
                                                                NetworkMajorGroupHeatFlows(3, ColNum, JMaj, IMaj) -= Heat
                                                                NetworkMinorGroupHeatFlows(2, ColNum, IMin, JMin) += Cond
                                                                NetworkMinorGroupHeatFlows(3, ColNum, IMin, JMin) += Heat
                                                                NetworkMinorGroupHeatFlows(2, ColNum, JMin, IMin) += Cond
                                                                NetworkMinorGroupHeatFlows(3, ColNum, JMin, IMin) -= Heat
                                                                NetworkSubGroupHeatFlows(2, ColNum, ISub1, JSub1) += Cond
                                                                NetworkSubGroupHeatFlows(3, ColNum, ISub1, JSub1) += Heat
                                                                NetworkSubGroupHeatFlows(2, ColNum, JSub1, ISub1) += Cond
                                                                NetworkSubGroupHeatFlows(3, ColNum, JSub1, ISub1) -= Heat
                                                                NetworkSub2GroupHeatFlows(2, ColNum, ISub2, JSub2) += Cond
                                                                NetworkSub2GroupHeatFlows(3, ColNum, ISub2, JSub2) += Heat
                                                                NetworkSub2GroupHeatFlows(2, ColNum, JSub2, ISub2) += Cond
                                                                NetworkSub2GroupHeatFlows(3, ColNum, JSub2, ISub2) -= Heat
                                                                NetworkSub3GroupHeatFlows(2, ColNum, ISub3, JSub3) += Cond
                                                                NetworkSub3GroupHeatFlows(3, ColNum, ISub3, JSub3) += Heat
                                                                NetworkSub3GroupHeatFlows(2, ColNum, JSub3, ISub3) += Cond
                                                                NetworkSub3GroupHeatFlows(3, ColNum, JSub3, ISub3) -= Heat
                                                            ElseIf HdgArray(CondLinks(CondNodeJCondIndex(CondRowJ)).CondType) = "Rk" Then
                                                                Heat = -Cond * SigmaVal * (((TempI + Toffset) ^ 4) - ((TempJ + Toffset) ^ 4))
                                                                NetworkMajorGroupHeatFlows(4, ColNum, IMaj, JMaj) += Cond
                                                                NetworkMajorGroupHeatFlows(5, ColNum, IMaj, JMaj) += Heat
                                                                NetworkMajorGroupHeatFlows(4, ColNum, JMaj, IMaj) += Cond
                                                                NetworkMajorGroupHeatFlows(5, ColNum, JMaj, IMaj) -= Heat
                                                                NetworkMinorGroupHeatFlows(4, ColNum, IMin, JMin) += Cond
                                                                NetworkMinorGroupHeatFlows(5, ColNum, IMin, JMin) += Heat
                                                                NetworkMinorGroupHeatFlows(4, ColNum, JMin, IMin) += Cond
                                                                NetworkMinorGroupHeatFlows(5, ColNum, JMin, IMin) -= Heat
                                                                NetworkSubGroupHeatFlows(4, ColNum, ISub1, JSub1) += Cond
                                                                NetworkSubGroupHeatFlows(5, ColNum, ISub1, JSub1) += Heat
                                                                NetworkSubGroupHeatFlows(4, ColNum, JSub1, ISub1) += Cond
                                                                NetworkSubGroupHeatFlows(5, ColNum, JSub1, ISub1) -= Heat
                                                                NetworkSub2GroupHeatFlows(4, ColNum, ISub2, JSub2) += Cond
                                                                NetworkSub2GroupHeatFlows(5, ColNum, ISub2, JSub2) += Heat
                                                                NetworkSub2GroupHeatFlows(4, ColNum, JSub2, ISub2) += Cond
                                                                NetworkSub2GroupHeatFlows(5, ColNum, JSub2, ISub2) -= Heat
                                                                NetworkSub3GroupHeatFlows(4, ColNum, ISub3, JSub3) += Cond
                                                                NetworkSub3GroupHeatFlows(5, ColNum, ISub3, JSub3) += Heat
                                                                NetworkSub3GroupHeatFlows(4, ColNum, JSub3, ISub3) += Cond
                                                                NetworkSub3GroupHeatFlows(5, ColNum, JSub3, ISub3) -= Heat
                                                            End If
                                                            ColNum += 1
                                                        End If
                                                    Next Knt
                                                End If
                                            End If
                                            CondRowJ += 1
                                        Loop
                                        ' As in the submodel branch, LastNodeStr moves only when a
                                        ' member has J-side conductors.
                                        LastNodeStr = NodeStr
                                    End If
                                End If
                            Next NodeRow
                        End If
                    Next GrpKnt
                    ' The local copy is cleared after the walk, as in the submodel branch.
                    NodeStr = ""

                ElseIf NodeStr <> "" Then 'is node
                    ' The node branch is the only one that adds table rows; JRow stays 0 in the
                    ' other two. Each conductor touching NodeStr becomes one row. Column 0 holds
                    ' the far node and column 1 the type letter. From column 2 onward, each
                    ' timestep adds temperature, conductance and heat in that order, as far as
                    ' they are shown.
                    If Not IsNothing(TMMNetwork) Then
                        NodeRow = -1
                        If Not IsNothing(Temps) Then
                            ' NodeRow is reused here. It first gives the Heats index used for
                            ' NodeTemp, which is always read from column 0. It is then overwritten
                            ' with the Temps index. TempJ's value from this block is replaced
                            ' inside the loops.
                            NodeRow = Heats.GetNodeIndex(NodeStr)
                            NodeTemp = Heats.GetDataPoint(NodeRow, 0)
                        End If
                        If Not IsNothing(Temps) Then
                            NodeRow = Temps.GetNodeIndex(NodeStr)
                            TempJ = Temps.GetDataPoint(NodeRow, 0)
                        End If
                        CondRow = BinarySearch(NodeStr, CondNodeIMaster, 0, -1, 0)
                        If CondRow <> -1 Then
                            Do Until CondRow < 0 OrElse CondNodeIMaster(CondRow) <> NodeStr
                                If CondRow = 0 Then Exit Do
                                CondRow = CondRow - 1
                                If CondRow = 0 Then Exit Do
                            Loop
                            If CondRow < 0 OrElse CondNodeIMaster(CondRow) <> NodeStr Then
                                CondRow += 1
                            End If

                            Do While CondRow <= CondNodeIMaster.GetUpperBound(0) AndAlso CondNodeIMaster(CondRow) = NodeStr
                                ' Each conductor row restarts at column 2, just after the node and
                                ' type columns.
                                ColNum = 2
                                For Knt = 0 To Temps.NoTimesteps - 1
                                    TempJ = Temps.GetDataPoint(CondLinks(CondNodeICondIndex(CondRow)).NodeIIndex, Knt)
                                    JStr = Temps.GetNodeStr(CondLinks(CondNodeICondIndex(CondRow)).NodeJIndex)
                                    TempI = Temps.GetDataPoint(CondLinks(CondNodeICondIndex(CondRow)).NodeJIndex, Knt).ToString
                                    ' When the conductance data has fewer timesteps than the
                                    ' temperatures, the extra steps reuse column 0. For example, 1
                                    ' conductance step against 4 temperature steps makes steps 1
                                    ' to 3 use the step-0 conductance.
                                    If Knt > Conds.NoTimesteps - 1 Then
                                        Cond = Conds.GetDataPoint(CondLinks(CondNodeICondIndex(CondRow)).CondIndex, 0)
                                    Else
                                        Cond = Conds.GetDataPoint(CondLinks(CondNodeICondIndex(CondRow)).CondIndex, Knt)
                                    End If

                                    ' The node name and type cells are written again on every
                                    ' timestep pass, with the same values each time.
                                    TextMatrix(0, JRow) = JStr
                                    TextMatrix(1, JRow) = HdgArray(CondLinks(CondNodeICondIndex(CondRow)).CondType)

                                    If ShowTemperatures Then
                                        ' The "Temp j" cell shows the far node's temperature,
                                        ' while TempArr keeps the selected node's temperature for
                                        ' the summary row.
                                        TextMatrix(ColNum, JRow) = TempI
                                        TimeArr(ColNum) = Temps.TimeSteps(Knt)
                                        TempArr(ColNum) = TempJ.ToString
                                        ColNum += 1
                                    End If
                                    If ShowConductances Then
                                        ' Conductance is written as read, with no rounding. Number
                                        ' formats are applied later, once the table has been
                                        ' copied into HeatFlowData.
                                        TextMatrix(ColNum, JRow) = Cond
                                        TimeArr(ColNum) = Temps.TimeSteps(Knt)
                                        ColNum += 1
                                    End If
                                    ' Every type other than "L" uses the radiative formula, so "R"
                                    ' and "Rk" are computed alike.
                                    If TextMatrix(1, JRow) = "L" Then
                                        ' TempJ is the selected node and TempI the far one, so
                                        ' Heat is positive when the far node is hotter. For
                                        ' example, Cond 2 with the selected node at 10 and the far
                                        ' node at 15 gives -2 * (10 - 15) = 10.
                                        Heat = -Cond * (TempJ - TempI)
                                    Else
                                        ' Radiative heat is computed with SigmaVal here. The copy
                                        ' into HeatFlowData multiplies non-"L" heat cells by
                                        ' SigmaMultiplier to move them to LocalSigma.
                                        Heat = -Cond * SigmaVal * (((TempJ + Toffset) ^ 4) - ((TempI + Toffset) ^ 4))
                                    End If

                                    If ShowHeatFlows Then
                                        ' Magnitudes below 1e-4 are written in exponent form so
                                        ' they do not print as 0.00000. For example, 0.00003
                                        ' becomes "3.00E-05".
                                        If Abs(Heat) < 0.0001 Then
                                            TextMatrix(ColNum, JRow) = Format(Heat, "0.00E-00")
                                        Else
                                            TextMatrix(ColNum, JRow) = Format(Heat, "0.00000")
                                        End If
                                        ' Heat columns carry NodeTemp, read once from Heats at
                                        ' column 0, so the same value appears under every
                                        ' timestep.
                                        TempArr(ColNum) = NodeTemp
                                        TimeArr(ColNum) = Temps.TimeSteps(Knt)
                                        ColNum += 1
                                    End If
                                Next Knt
                                JRow += 1
                                ' Growing by 500 when JRow passes the last row keeps the next
                                ' write in range.
                                If JRow > TextMatrix.GetUpperBound(1) Then
                                    ReDim Preserve TextMatrix(0 To TextMatrix.GetUpperBound(0), 0 To TextMatrix.GetUpperBound(1) + 500)
                                End If
                                CondRow += 1
                            Loop
                        End If
                        ' In the J-side walk the selected node is the conductor's J end.
                        CondRowJ = BinarySearch(NodeStr, CondNodeJMaster, 0, -1, 0)
                        If CondRowJ <> -1 Then
                            Do Until CondRowJ < 0 OrElse CondNodeJMaster(CondRowJ) <> NodeStr
                                If CondRowJ = 0 Then Exit Do
                                CondRowJ = CondRowJ - 1
                                If CondRowJ = 0 Then Exit Do
                            Loop
                            If CondRowJ < 0 OrElse CondNodeJMaster(CondRowJ) <> NodeStr Then
                                CondRowJ += 1
                            End If

                            Do While CondRowJ <= CondNodeJMaster.GetUpperBound(0) AndAlso CondNodeJMaster(CondRowJ) = NodeStr
                                ColNum = 2
                                For Knt = 0 To Temps.NoTimesteps - 1
                                    TempJ = Temps.GetDataPoint(CondLinks(CondNodeJCondIndex(CondRowJ)).NodeJIndex, Knt)
                                    IStr = Temps.GetNodeStr(CondLinks(CondNodeJCondIndex(CondRowJ)).NodeIIndex)
                                    TempI = Temps.GetDataPoint(CondLinks(CondNodeJCondIndex(CondRowJ)).NodeIIndex, Knt).ToString
                                    If Knt > Conds.NoTimesteps - 1 Then
                                        Cond = Conds.GetDataPoint(CondLinks(CondNodeJCondIndex(CondRowJ)).CondIndex, 0)
                                    Else
                                        Cond = Conds.GetDataPoint(CondLinks(CondNodeJCondIndex(CondRowJ)).CondIndex, Knt)
                                    End If

                                    TextMatrix(0, JRow) = IStr
                                    TextMatrix(1, JRow) = HdgArray(CondLinks(CondNodeJCondIndex(CondRowJ)).CondType)

                                    If ShowTemperatures Then
                                        TextMatrix(ColNum, JRow) = TempI
                                        TimeArr(ColNum) = Temps.TimeSteps(Knt)
                                        TempArr(ColNum) = TempJ.ToString
                                        ColNum += 1
                                    End If
                                    If ShowConductances Then
                                        TextMatrix(ColNum, JRow) = Cond
                                        TimeArr(ColNum) = Temps.TimeSteps(Knt)
                                        ColNum += 1
                                    End If
                                    If TextMatrix(1, JRow) = "L" Then
                                        Heat = -Cond * (TempJ - TempI)
                                    Else
                                        Heat = -Cond * SigmaVal * (((TempJ + Toffset) ^ 4) - ((TempI + Toffset) ^ 4))
                                    End If

                                    If ShowHeatFlows Then
                                        If Abs(Heat) < 0.0001 Then
                                            TextMatrix(ColNum, JRow) = Format(Heat, "0.00E-00")
                                        Else
                                            TextMatrix(ColNum, JRow) = Format(Heat, "0.00000")
                                        End If
                                        TimeArr(ColNum) = Temps.TimeSteps(Knt)
                                        TempArr(ColNum) = NodeTemp
                                        ColNum += 1
                                    End If
                                Next Knt
                                JRow += 1
                                If JRow > TextMatrix.GetUpperBound(1) Then
                                    ReDim Preserve TextMatrix(0 To TextMatrix.GetUpperBound(0), 0 To TextMatrix.GetUpperBound(1) + 500)
                                End If
                                CondRowJ += 1
                            Loop
                            ' LastNodeStr is set only when the node has J-side conductors. If it
                            ' has none, LastNodeStr stays unassigned.
                            LastNodeStr = NodeStr
                        End If
                    End If
                End If
                ' HeatFlowData rows 0 to 6 are fixed. Row 0 holds times, row 1 temperatures, rows
                ' 2 to 5 the in and out totals, and row 6 the column headings. Conductor rows
                ' therefore start at 7.
                IncludeSign = 7
                ' TextMatrix is trimmed to the JRow rows actually written.
                ReDim Preserve TextMatrix(0 To TextMatrix.GetUpperBound(0), 0 To JRow - 1)
                ' TmpArr is resized to one heading per TextMatrix column, in the same order the
                ' node branch writes its cells. This keeps TmpArr(k) the heading of column k.
                ReDim TmpArr(0 To TextMatrix.GetUpperBound(0))
                ' These are the headings for the two fixed columns. The value headings follow in
                ' the same per-timestep order the node branch used when writing cells.
                TmpArr(0) = "Node"
                TmpArr(1) = "Type"

                ' HdrKnt mirrors ColNum in the node branch. For example, with 2 timesteps and only
                ' heat shown, columns 2 and 3 become "Heat j" for steps 0 and 1.
                HdrKnt = 2
                For Knt = 0 To Temps.NoTimesteps - 1
                    If ShowTemperatures Then
                        TmpArr(HdrKnt) = "Temp j"
                        ' TimeArr is refilled here for every shown column, so its times are set
                        ' even when no conductor rows exist.
                        TimeArr(HdrKnt) = Temps.TimeSteps(Knt)

                        HdrKnt += 1
                    End If
                    If ShowConductances Then
                        TmpArr(HdrKnt) = "Cond j"
                        TimeArr(HdrKnt) = Temps.TimeSteps(Knt)

                        HdrKnt += 1
                    End If
                    If ShowHeatFlows Then
                        TmpArr(HdrKnt) = "Heat j"
                        TimeArr(HdrKnt) = Temps.TimeSteps(Knt)
                        HdrKnt += 1
                    End If
                Next Knt
                Dim LCol As Integer = 0
                ' With JRow 0 these arrays are empty and the loops below do nothing.
                Dim TypeVal(0 To JRow - 1) As String
                Dim OrderArr(0 To JRow - 1) As Integer
                ' TypeVal starts as each row's type letter and OrderArr as the identity. Sorting
                ' TypeVal then groups the rows by type, while OrderArr records which original row
                ' each position came from.
                For GrpKnt = 0 To JRow - 1
                    TypeVal(GrpKnt) = TextMatrix(1, GrpKnt)
                    OrderArr(GrpKnt) = GrpKnt
                Next
                ' A single row needs no sort.
                If JRow > 1 Then
                    ' OrderArr is passed along with TypeVal. After the sort, OrderArr(k) is the
                    ' original TextMatrix row shown at position k, and every later read of a row
                    ' goes through it.
                    QuickSort(TypeVal, 0, JRow - 1, True, CompareOptions.LongThenString, OrderArr, Nothing, Nothing, Nothing, -1, False, "tarpBinaryHeatMap.SetHeatFlowDataNetwork")
                End If
                ' LCol ends as the index of the last "L" entry in the type-sorted list, or stays
                ' -1 when there is none. The two sorts below reorder 0 to LCol and LCol + 1 onward
                ' separately, so no row moves across that boundary.
                LCol = -1
                For GrpKnt = 0 To JRow - 1
                    If TypeVal(GrpKnt) = "L" Then
                        LCol = GrpKnt
                    End If
                    ' OrderArr already carries the type order, and each key is refetched from the
                    ' chosen column of the original row. An unrecognised SortByValue is rewritten
                    ' to "Type then Heat", which sends it to the numeric sort below.
                    Select Case SortByValue
                        ' The key columns are fixed. With all three quantities shown, columns 2, 3
                        ' and 4 are the first timestep's temperature, conductance and heat.
                        Case "Type then Heat"
                            TypeVal(GrpKnt) = TextMatrix(4, OrderArr(GrpKnt))
                        Case "Type then Temp"
                            TypeVal(GrpKnt) = TextMatrix(2, OrderArr(GrpKnt))
                        Case "Type then Node"
                            TypeVal(GrpKnt) = TextMatrix(0, OrderArr(GrpKnt))
                        Case "Type then Cond"
                            TypeVal(GrpKnt) = TextMatrix(3, OrderArr(GrpKnt))
                        Case Else
                            SortByValue = "Type then Heat"
                            TypeVal(GrpKnt) = TextMatrix(4, OrderArr(GrpKnt))
                    End Select
                Next
                ' Node names sort as strings. Every other choice sorts by value.
                If SortByValue = "Type then Node" Then
                    If LCol > -1 Then
                        ' OrderArr is carried along again, so once both sorts finish it holds the
                        ' final display order used when the rows are copied.
                        QuickSort(TypeVal, 0, LCol, True, CompareOptions.LongThenString, OrderArr, Nothing, Nothing, Nothing, -1, False, "tarpBinaryHeatMap.SetHeatFlowDataNetwork")
                    End If
                    ' This needs at least two rows after the boundary; a single trailing row is
                    ' already in place.
                    If LCol + 1 < JRow - 1 Then
                        QuickSort(TypeVal, LCol + 1, JRow - 1, True, CompareOptions.LongThenString, OrderArr, Nothing, Nothing, Nothing, -1, False, "tarpBinaryHeatMap.SetHeatFlowDataNetwork")
                    End If
                Else
                    If LCol > -1 Then
                        ' CompareOptions.Values compares the keys as numbers. A heat of "10.5"
                        ' therefore sorts after "9.8", even though as text it would come first.
                        QuickSort(TypeVal, 0, LCol, True, CompareOptions.Values, OrderArr, Nothing, Nothing, Nothing, -1, False, "tarpBinaryHeatMap.SetHeatFlowDataNetwork")
                    End If
                    If LCol + 1 < JRow - 1 Then
                        QuickSort(TypeVal, LCol + 1, JRow - 1, True, CompareOptions.Values, OrderArr, Nothing, Nothing, Nothing, -1, False, "tarpBinaryHeatMap.SetHeatFlowDataNetwork")
                    End If
                End If

                ' This recomputes the width with the same formula as at the start, so it gives the
                ' same value.
                NoDtPnts = 5
                If ShowTemperatures Then
                    NoDtPnts += Temps.NoTimesteps
                End If
                If ShowConductances Then
                    NoDtPnts += Temps.NoTimesteps
                End If
                If ShowHeatFlows Then
                    NoDtPnts += Temps.NoTimesteps
                End If
                ' HeatFlowData is TextMatrix shifted right by three. Columns 0 to 2 hold the row
                ' number and the "T" and "Q" markers, and column 3 holds the summary labels.
                ' TextMatrix column k lands in column k + 3, so the first value column, 2, becomes
                ' column 5. That is why the loop below starts at 5 and reads ColNum - 3.
                ReDim HeatFlowData(0 To JRow + 7, 0 To NoDtPnts)
                ' The four total arrays are indexed by TextMatrix column, the same index as Knt2
                ' in the loop below. Each slot sums one heat column over the kept rows.
                Dim HeatI(0 To NoDtPnts - 1) As Single
                Dim HeatO(0 To NoDtPnts - 1) As Single
                Dim HeatRI(0 To NoDtPnts - 1) As Single 'Rad in
                Dim HeatRO(0 To NoDtPnts - 1) As Single 'Rad out
                ' KntTot fixes the inner loop's bound at NoDtPnts for every row.
                Dim KntTot As Integer = NoDtPnts
                Dim IsNotZero As Boolean
                ' Rows are taken in sorted order through OrderArr. Each kept row is written to
                ' HeatFlowData row IncludeSign.
                For GrpKnt = 0 To JRow - 1
                    ' Column 0 gets the row's 1-based sorted position, and columns 1 and 2 the
                    ' fixed "T" and "Q" markers.
                    HeatFlowData(IncludeSign, 0) = (GrpKnt + 1).ToString
                    HeatFlowData(IncludeSign, 1) = "T"
                    HeatFlowData(IncludeSign, 2) = "Q"
                    IsNotZero = False
                    ' NoDtPnts - 4 is always the last filled TextMatrix column: two fixed columns,
                    ' plus one per shown quantity per timestep, against NoDtPnts = 5 plus the same
                    ' count. For example, 2 timesteps with all three quantities shown gives
                    ' NoDtPnts 11 and last column 7.
                    For Knt2 = 0 To KntTot - 4
                        ' For any column count below 300000 the first branch runs, so ColNum
                        ' equals Knt2.
                        If Knt2 < 300000 Then
                            ColNum = Knt2
                        Else
                            If ShowTemperatures And ((Knt2 - 3) Mod 3 = 0) Then
                                ColNum = ColNum + 1
                            End If
                            If ShowConductances And ((Knt2 - 3) Mod 3 = 1) Then
                                ColNum = ColNum + 1
                            End If
                            If ShowHeatFlows And ((Knt2 - 3) Mod 3 = 2) Then
                                ColNum = ColNum + 1
                            End If
                        End If
                        ' Linear rows and non-heat columns are copied as written. Heat cells of
                        ' other types are rescaled by SigmaMultiplier.
                        If TextMatrix(1, OrderArr(GrpKnt)) = "L" Or TmpArr(Knt2) <> "Heat j" Then
                            ' When Knt2 is 0 or 1, this copies the far node's name and the type
                            ' letter into columns 3 and 4 of the conductor row.
                            HeatFlowData(IncludeSign, ColNum + 3) = TextMatrix(Knt2, OrderArr(GrpKnt))
                        Else
                            ' The cell text is converted to Single, scaled, and turned back into
                            ' text. For example, with SigmaMultiplier 2, "1.50000" becomes "3".
                            HeatFlowData(IncludeSign, ColNum + 3) = CStr(SigmaMultiplier * CSng(TextMatrix(Knt2, OrderArr(GrpKnt)))).Trim
                        End If
                        ' The first row also fills row 0 with the timestep times and row 6 with
                        ' the column headings.
                        If GrpKnt = 0 Then
                            ' TextMatrix columns 0 and 1 have no time, so TimeArr(0) and
                            ' TimeArr(1) are unset, while TmpArr puts "Node" and "Type" over
                            ' columns 3 and 4. With JRow 0 this never runs, so rows 0 and 6 get no
                            ' times or headings.
                            HeatFlowData(0, ColNum + 3) = TimeArr(ColNum)
                            HeatFlowData(6, ColNum + 3) = TmpArr(ColNum)
                        End If
                        If MinHeat > 0 Or 1 Then
                            ' IsNotZero is set on any heat column, whatever its value. So when
                            ' heat flows are shown, every conductor row is kept and IncludeSign
                            ' advances.
                            If TmpArr(Knt2) = "Heat j" Then
                                IsNotZero = True
                                ' Only heats with magnitude above |MinHeat| enter the totals. The
                                ' value read is the formatted table text before any radiative
                                ' rescaling.
                                If Abs(CSng(TextMatrix(Knt2, OrderArr(GrpKnt)))) > Abs(MinHeat) Then
                                    ' Positive linear heat counts as In and negative as Out, and
                                    ' "R" rows feed the radiative pair the same way. "Rk" rows
                                    ' appear in the table but are added to no total.
                                    If TextMatrix(1, OrderArr(GrpKnt)) = "L" And CSng(TextMatrix(Knt2, OrderArr(GrpKnt))) > 0 Then
                                        ' For example, heats of 2, -3 and 5 from three "L" rows in
                                        ' one column give HeatI 7 and HeatO -3 for that column.
                                        HeatI(Knt2) += CSng(TextMatrix(Knt2, OrderArr(GrpKnt)))
                                    ElseIf TextMatrix(1, OrderArr(GrpKnt)) = "L" And CSng(TextMatrix(Knt2, OrderArr(GrpKnt))) < 0 Then
                                        HeatO(Knt2) += CSng(TextMatrix(Knt2, OrderArr(GrpKnt)))
                                    ElseIf TextMatrix(1, OrderArr(GrpKnt)) = "R" And CSng(TextMatrix(Knt2, OrderArr(GrpKnt))) > 0 Then
                                        HeatRI(Knt2) += CSng(TextMatrix(Knt2, OrderArr(GrpKnt)))
                                    ElseIf TextMatrix(1, OrderArr(GrpKnt)) = "R" And CSng(TextMatrix(Knt2, OrderArr(GrpKnt))) < 0 Then
                                        HeatRO(Knt2) += CSng(TextMatrix(Knt2, OrderArr(GrpKnt)))
                                    End If
                                End If
                            End If
                        End If
                    Next
                    If IsNotZero = True Then
                        IncludeSign += 1
                    End If
                Next
                ' Row 1 gets the selected node's temperature under Temp and Heat columns. Rows 2
                ' to 5 get the totals under Heat columns, with the radiative pair rescaled by
                ' SigmaMultiplier. ColNum - 3 maps back to the TextMatrix column.
                For Knt = 5 To HeatFlowData.GetUpperBound(1) - 1
                    If Knt < 300000 Then
                        ColNum = Knt
                        If HeatFlowData(6, ColNum) = "Temp j" Then
                            'It is a Temp
                            HeatFlowData(1, ColNum) = TempArr(ColNum - 3)
                        End If
                        If HeatFlowData(6, ColNum) = "Heat j" Then
                            HeatFlowData(1, ColNum) = TempArr(ColNum - 3)
                            HeatFlowData(2, ColNum) = HeatI(ColNum - 3)
                            HeatFlowData(3, ColNum) = HeatO(ColNum - 3)
                            ' Only the radiative totals are rescaled here. They were summed from
                            ' the table text before SigmaMultiplier was applied, so this brings
                            ' them in line with the rescaled cells.
                            HeatFlowData(4, ColNum) = HeatRI(ColNum - 3) * SigmaMultiplier
                            HeatFlowData(5, ColNum) = HeatRO(ColNum - 3) * SigmaMultiplier
                        End If
                    Else
                        If ShowTemperatures And ((Knt - 3) Mod 3 = 0) Then
                            ColNum = ColNum + 1
                        End If
                        If ShowConductances And ((Knt - 3) Mod 3 = 1) Then
                            ColNum = ColNum + 1
                        End If
                        If ShowHeatFlows And ((Knt - 3) Mod 3 = 2) Then
                            ColNum = ColNum + 1
                            HeatFlowData(2, ColNum) = HeatI(ColNum)
                            HeatFlowData(3, ColNum) = HeatO(ColNum)
                            HeatFlowData(4, ColNum) = HeatRI(ColNum) * SigmaMultiplier
                            HeatFlowData(5, ColNum) = HeatRO(ColNum) * SigmaMultiplier
                        End If
                    End If
                Next
                ' Rows are trimmed to the last kept conductor row, IncludeSign - 1, and the last
                ' column is dropped. This matches the loop above, which stops one short of it.
                HeatFlowData = RedimArrayPreserve(IncludeSign - 1, HeatFlowData.GetUpperBound(1) - 1, HeatFlowData)
                ' In the group and submodel branches LastNodeStr is the last node that had J-side
                ' conductors. In the node branch it is the selected node.
                HeatFlowData(0, 0) = LastNodeStr
                HeatFlowData(0, 1) = LastNodeStr
                HeatFlowData(0, 2) = LastNodeStr
                ' Row 6 labels the two marker columns "Plot", above the "T" and "Q" cells of each
                ' conductor row.
                HeatFlowData(6, 1) = "Plot"
                HeatFlowData(6, 2) = "Plot"
                ' Column 3 carries the labels for summary rows 1 to 5, next to the temperatures
                ' and totals written above.
                HeatFlowData(1, 3) = "Temp/Source:"
                HeatFlowData(2, 3) = "Lin Heat In:"
                HeatFlowData(3, 3) = "Lin Heat Out:"
                HeatFlowData(4, 3) = "Rad Heat In:"
                HeatFlowData(5, 3) = "Rad Heat Out:"
                ' Row 0 and column 0 hold times, names and row numbers, so they are left
                ' unformatted. Values under 1e-4 or over 1000 use scientific form. Over 100 get
                ' two decimals, over 1 get three, and the rest five. For example, 1234.5 becomes
                ' "1.235E+03", and 0 becomes "0.000E+00".
                For GrpKnt = 0 To HeatFlowData.GetUpperBound(0)
                    For ColNum = 0 To HeatFlowData.GetUpperBound(1)
                        ' IsNumericPlus keeps labels such as "T", "Q" and the heading text away
                        ' from the numeric formats.
                        If Not GrpKnt = 0 And Not ColNum = 0 And IsNumericPlus(HeatFlowData(GrpKnt, ColNum)) Then
                            If Abs(CSng(HeatFlowData(GrpKnt, ColNum))) < 0.0001 Then
                                HeatFlowData(GrpKnt, ColNum) = Format(CSng(HeatFlowData(GrpKnt, ColNum)), "0.000E+00")
                            ElseIf Abs(CSng(HeatFlowData(GrpKnt, ColNum))) > 1000 Then
                                HeatFlowData(GrpKnt, ColNum) = Format(CSng(HeatFlowData(GrpKnt, ColNum)), "0.000E+00")
                            ElseIf Abs(CSng(HeatFlowData(GrpKnt, ColNum))) > 100 Then
                                ' For example, 250.456 gives "250.46", 42.1234 gives "42.123", 5.5
                                ' gives "5.500" and 0.5 gives "0.50000".
                                HeatFlowData(GrpKnt, ColNum) = Format(CSng(HeatFlowData(GrpKnt, ColNum)), "###0.00")
                            ElseIf Abs(CSng(HeatFlowData(GrpKnt, ColNum))) > 10 Then
                                HeatFlowData(GrpKnt, ColNum) = Format(CSng(HeatFlowData(GrpKnt, ColNum)), "##0.000")
                            ElseIf Abs(CSng(HeatFlowData(GrpKnt, ColNum))) > 1 Then
                                HeatFlowData(GrpKnt, ColNum) = Format(CSng(HeatFlowData(GrpKnt, ColNum)), "#0.000")
                            ElseIf Abs(CSng(HeatFlowData(GrpKnt, ColNum))) >= 0.0001 Then
                                HeatFlowData(GrpKnt, ColNum) = Format(CSng(HeatFlowData(GrpKnt, ColNum)), "0.00000")
                            Else
                                HeatFlowData(GrpKnt, ColNum) = Format(CSng(HeatFlowData(GrpKnt, ColNum)), "0.00000")
                            End If
                        End If
                    Next
                Next
                ' Returning here keeps the normal path from falling through into Err_Handler.
                Exit Sub
Err_Handler:
                ' The error is raised again with its original number, source and description, so
                ' the caller receives it. Any arrays filled before the failure keep their partial
                ' contents.
                Err.Raise(Err.Number, Err.Source, Err.Description)
            End Sub
        End Class
    End Class
End Class
