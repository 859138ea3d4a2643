Partial Public Class tarpSession
    Inherits Control

    Partial Public Class tarpDataSetCollection
        Inherits System.Collections.CollectionBase

        ''' <summary>
        ''' Appends a new data set named SheetName, and its node under "DataSets" when a TreeView
        ''' is set.
        ''' </summary>
        Public Sub Add(ByVal SheetName As String)
            ' Add does not check for an existing SheetName, so duplicates can be added. Lookups by
            ' name then return only the first of them.
            Dim NewDataSet As New tarpDataSet
            NewDataSet.SheetName = SheetName
            List.Add(NewDataSet)
            ' The tree node is added only when TreeViewControl is set, so the collection can be
            ' filled without a TreeView and the list and tree stay in step only while one is
            ' attached.
            If Not IsNothing(TreeViewControl) Then GetNodeFromName("DataSets").Nodes.Add(SheetName)
        End Sub

        ''' <summary>
        ''' Only the first entry with this SheetName is removed, and the search ends at once, so the
        ''' loop never reads past the list it has just shortened.
        ''' </summary>
        Public Sub Remove(ByVal SheetName As String)
            For i As Integer = 0 To Count - 1
                If Item(i).SheetName = SheetName Then
                    ' The tree node is found by name and removed before the list entry is removed.
                    If Not IsNothing(TreeViewControl) Then TreeViewControl.Nodes.Remove(GetNodeFromName(SheetName))
                    List.RemoveAt(i)
                    Exit Sub
                End If
            Next
            ' Reached only when nothing matched, which includes an empty collection.
            MsgBox(SheetName & " is not defined as a DataSet")
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As tarpDataSet
            Get
                ' An index outside 0 to Count - 1 makes the underlying list throw rather than
                ' return Nothing.
                Return DirectCast(List.Item(index), tarpDataSet)
            End Get
        End Property

        ''' <summary>
        ''' Nothing when no data set has this SheetName.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal SheetName As String) As tarpDataSet
            Get
                ' A linear scan that returns the first match, so with duplicate names the later
                ' entries are reachable only by index.
                For i As Integer = 0 To Count - 1
                    If Item(i).SheetName = SheetName Then Return Item(i)
                Next
                Return Nothing
            End Get
        End Property
    End Class

    Partial Public Class tarpBinaryHeatMapCollection
        Inherits System.Collections.CollectionBase

        ''' <summary>
        ''' Appends a new heat map named ObjectName with empty temperature, heat, conductance and
        ''' capacitance data sets and the whole network as its sub-network, and its node under
        ''' "BinaryHeatMaps" when a TreeView is set.
        ''' </summary>
        Public Sub Add(ByVal ObjectName As String)
            ' Every data set and array is created here, so WriteToSession and other users of a
            ' newly added heat map find no Nothing members among these fields.
            Dim NewHeatMap As New tarpBinaryHeatMap
            With NewHeatMap
                .ObjectName = ObjectName
                .Temps = New tarpDataSetCollection.tarpDataSet
                .Heats = New tarpDataSetCollection.tarpDataSet
                .Conds = New tarpDataSetCollection.tarpDataSet
                .Caps = New tarpDataSetCollection.tarpDataSet
                ' Each array gets a single element at index 0. WriteToSession joins from index 1
                ' with a count of the upper bound, so a new map writes an empty NodeSubNetwork and
                ' BoundaryNodes.
                ReDim .NodeSubNetwork(0)
                ReDim .BoundaryNodes(0)
                ' One sub-network level goes with the single-element sub-network array above.
                .SubNetworkLevels = 1
            End With
            List.Add(NewHeatMap)
            ' As with data sets, the tree node goes under "BinaryHeatMaps" only when a TreeView is
            ' attached.
            If Not IsNothing(TreeViewControl) Then GetNodeFromName("BinaryHeatMaps").Nodes.Add(ObjectName)
        End Sub

        ''' <summary>
        ''' Same rules as data set removal: the first name match only, its tree node before its list
        ''' entry, and a message when nothing matches.
        ''' </summary>
        Public Sub Remove(ByVal ObjectName As String)
            For i As Integer = 0 To Count - 1
                If Item(i).ObjectName = ObjectName Then
                    If Not IsNothing(TreeViewControl) Then TreeViewControl.Nodes.Remove(GetNodeFromName(ObjectName))
                    List.RemoveAt(i)
                    Exit Sub
                End If
            Next
            MsgBox(ObjectName & " is not defined as a Binary HeatMap")
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As tarpBinaryHeatMap
            Get
                ' DirectCast fails at run time if an item in the list is not a tarpBinaryHeatMap.
                Return DirectCast(List.Item(index), tarpBinaryHeatMap)
            End Get
        End Property

        ''' <summary>
        ''' Nothing when no heat map has this ObjectName.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal ObjectName As String) As tarpBinaryHeatMap
            Get
                ' The first heat map with this ObjectName wins, and a missing name gives Nothing
                ' rather than an error.
                For i As Integer = 0 To Count - 1
                    If Item(i).ObjectName = ObjectName Then Return Item(i)
                Next
                Return Nothing
            End Get
        End Property

        Partial Public Class tarpBinaryHeatMap
            ''' <summary>
            ''' Rows of names, types and values of the heat flow tables, indexed (row, column)
            ''' by SetHeatFlowData and (column, row) by SetHeatFlowDataNetwork.
            ''' </summary>
            Public TextMatrix(,) As String
            Public HeatFlowData(,) As String
            Public PercentCompleteGroup As Byte
            Public PercentCompleteSubmodel As Byte

            ' Each node's group at levels 1 to 5 (first index), its name and its data set index.
            Public NodeGroupAssignments(,) As Integer
            Public NodeGroupNames() As String
            Public NodeGroupIndexes() As Integer
            Public NodeSubmodelGroupAssignments(,) As Integer
            Public NodeSubmodelGroupNames() As String
            Public NodeSubmodelGroupIndexes() As Integer
            Public NetworkNodeGroupAssignments(,) As Integer
            Public NetworkNodeGroupNames() As String
            Public NetworkNodeGroupIndexes() As Integer
            Public NetworkNodeSubmodelGroupAssignments(,) As Integer
            Public NetworkNodeSubmodelGroupNames() As String
            Public NetworkNodeSubmodelGroupIndexes() As Integer

            Public MinorSubmodelGroupNames() As String
            Public SubSubmodelGroupNames() As String
            Public Sub2SubmodelGroupNames() As String
            Public Sub3SubmodelGroupNames() As String
            Public NetworkMajorGroupNames() As String
            Public NetworkMinorGroupNames() As String
            Public NetworkSubGroupNames() As String
            Public NetworkSub2GroupNames() As String
            Public NetworkSub3GroupNames() As String
            Public NetworkMajorSubmodelGroupNames() As String
            Public NetworkMinorSubmodelGroupNames() As String
            Public NetworkSubSubmodelGroupNames() As String
            Public NetworkSub2SubmodelGroupNames() As String
            Public NetworkSub3SubmodelGroupNames() As String

            ' (value 0 to 5, time step, group, group), as MajorGroupHeatFlows.
            Public MinorSubmodelGroupHeatFlows(,,,) As Single
            Public SubSubmodelGroupHeatFlows(,,,) As Single
            Public Sub2SubmodelGroupHeatFlows(,,,) As Single
            Public Sub3SubmodelGroupHeatFlows(,,,) As Single
            Public NetworkMajorGroupHeatFlows(,,,) As Single
            Public NetworkMinorGroupHeatFlows(,,,) As Single
            Public NetworkSubGroupHeatFlows(,,,) As Single
            Public NetworkSub2GroupHeatFlows(,,,) As Single
            Public NetworkSub3GroupHeatFlows(,,,) As Single
            Public NetworkMajorSubmodelGroupHeatFlows(,,,) As Single
            Public NetworkMinorSubmodelGroupHeatFlows(,,,) As Single
            Public NetworkSubSubmodelGroupHeatFlows(,,,) As Single
            Public NetworkSub2SubmodelGroupHeatFlows(,,,) As Single
            Public NetworkSub3SubmodelGroupHeatFlows(,,,) As Single

            ''' <summary>
            ''' Writes the heat map as the "[BinaryHeatMap]" block that ReadFromSession reads.
            ''' </summary>
            Public Sub WriteToSession(ByRef SessionTextStream As System.IO.StreamWriter)
                ' Each setting is one "  Key=value" line under the header, and a blank line closes
                ' the block.
                Dim i As Integer
                Dim s As String = ""
                With SessionTextStream
                    .WriteLine("[BinaryHeatMap]")
                    .WriteLine("  ObjectName=" & ObjectName)
                    ' Index 0 is skipped. The join starts at element 1 and takes as many items as
                    ' the upper bound. Example: with upper bound 3, elements 1, 2 and 3 are
                    ' written as "a,b,c". A Nothing array leaves s empty.
                    If Not IsNothing(NodeSubNetwork) Then s = String.Join(",", NodeSubNetwork, 1, NodeSubNetwork.GetUpperBound(0))
                    .WriteLine("  NodeSubNetwork=" & s)
                    .WriteLine("  SubNetworkLevels=" & SubNetworkLevels)
                    ' s is cleared so that a Nothing BoundaryNodes writes an empty value instead
                    ' of repeating the NodeSubNetwork text.
                    s = ""
                    If Not IsNothing(BoundaryNodes) Then s = String.Join(",", BoundaryNodes, 1, BoundaryNodes.GetUpperBound(0))
                    .WriteLine("  BoundaryNodes=" & s)
                    .WriteLine("  TMMInputFileName=" & TMMInputFile)
                    .WriteLine("  TMMOutputFileName=" & TMMOutputFile)
                    .WriteLine("  TMMFormat=" & TMMFormat)
                    .WriteLine("  TempFileName=" & TempFileName)
                    .WriteLine("  TempFormat=" & TempFormat)
                    .WriteLine("  HeatFileName=" & HeatFileName)
                    .WriteLine("  HeatFormat=" & HeatFormat)
                    .WriteLine("  CondFileName=" & CondFileName)
                    .WriteLine("  CondFormat=" & CondFormat)
                    ' "All" is written when the array is Nothing, empty, or holds no False.
                    s = "All"
                    ' Array.IndexOf returns -1 when no element is False, so only a mix of selected
                    ' and skipped steps takes the per-step form.
                    If Not IsNothing(TimestepsToOutput) AndAlso Array.IndexOf(TimestepsToOutput, False) <> -1 Then
                        s = ""
                        For i = 0 To TimestepsToOutput.GetUpperBound(0)
                            ' One character per time step from index 0. Example: True, False, True
                            ' writes "TFT".
                            s &= IIf(TimestepsToOutput(i), "T", "F")
                        Next
                    End If
                    .WriteLine("  TimeStepsToOutput=" & s)
                    ' Sigma and Toffset are turned into text by VB string concatenation, which
                    ' uses the current culture, so the decimal separator follows the machine
                    ' settings.
                    .WriteLine("  Sigma=" & LocalSigma)
                    .WriteLine("  Toffset=" & LocalToffset)
                    .WriteLine("  OnlyReduceTMMNetwork=" & ReduceNetwork)
                    ' The empty line marks the end of this block for the reader.
                    .WriteLine("")
                End With
            End Sub
        End Class
    End Class
End Class
