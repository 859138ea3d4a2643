Partial Public Class tarpSession
    Inherits System.Windows.Forms.Control

    Private Shared Function NameExists(ByVal NodeName As String) As Boolean
        'This routine does a recursive tree walk through TreeViewControl to find the first
        'instance of NodeName.  If found it returns True.  If not found it returns False
        On Error GoTo NameExistsError
        If IsNothing(TreeViewControl) Then
            MsgBox("No TreeView object defined for Session", MsgBoxStyle.OkOnly)
            ' After the message the function returns False, its default value.
            Exit Function
        End If
        Dim Node As TreeNode
        Dim ReturnNode As TreeNode = Nothing
        ' With no nodes this raises an error, which goes to NameExistsError, and the result is
        ' False.
        Node = TreeViewControl.Nodes(0)
        If Node.Text = NodeName Then
            ReturnNode = Node
            NameExists = True
            Exit Function
        Else
            While Not IsNothing(Node)
                ' The first node whose text equals NodeName ends the walk with True, so later
                ' duplicates are never visited.
                If Node.Text = NodeName Then
                    ReturnNode = Node
                    NameExists = True
                    Exit Function
                End If
                'Does this node have any children?
                If Node.GetNodeCount(False) Then
                    'yes, descend
                    Node = Node.FirstNode
                Else
                    'no, are we on the last top-level node?
                    If Node Is TreeViewControl.Nodes(TreeViewControl.GetNodeCount(False) - 1) Then
                        'yes, no name
                        NameExists = False
                        Exit Function
                    End If
                    'No, ascend
                    If Not IsNothing(Node.Parent) AndAlso Node.Text = Node.Parent.LastNode.Text Then
                        'On the last node for this group...
                        'Identify next appropriate node
                        'See if next node is group node in root level collection
                        If Environ("COMPUTERNAME") = "WORKSTATION2" Or True Then ' We have the same problem on our laptops and haven't exhausted all possibilities yet to get it to work
                            'Because VB sometimes puts the root level group to the end of the treeview and sometimes to the top we have to deal with both situations...
                            'WORKSTATION2...
                            If IsNothing(Node.NextNode) Then
                                'Is this the root level group?
                                If IsNothing(Node.Parent) Then
                                    Debugger.Break()
                                Else
                                    If Not IsNothing(Node.Parent.NextNode) Then
                                        'Go to next node on branch
                                        Node = Node.Parent.NextNode
                                    Else
                                        If IsNothing(Node.Parent.Parent) Then
                                            'Exit loop
                                            Exit While
                                        Else
                                            If Not IsNothing(Node.Parent.Parent.NextNode) Then
                                                Node = Node.Parent.Parent.NextNode
                                            Else
                                                ' Ascent continues upward; the walk
                                                ' resumes at the first ancestor that has a next
                                                ' sibling.
                                                Dim Ancestor As TreeNode = Node.Parent.Parent.Parent
                                                While Not IsNothing(Ancestor) AndAlso IsNothing(Ancestor.NextNode)
                                                    Ancestor = Ancestor.Parent
                                                End While
                                                If Not IsNothing(Ancestor) Then
                                                    Node = Ancestor.NextNode
                                                Else
                                                    'Exit loop
                                                    Exit While
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                ' There is a next sibling, so stay on this level.
                                Node = Node.NextNode
                            End If
                        Else
                            If IsNothing(Node.Parent.NextNode) Then
                                If IsNothing(Node.Parent.Parent.NextNode) Then
                                    Node = Node.Parent.Parent.Parent.NextNode
                                Else
                                    Node = Node.Parent.Parent.NextNode
                                End If
                            Else
                                Node = Node.Parent.NextNode
                            End If
                        End If
                    Else
                        Node = Node.NextNode
                    End If
                End If
            End While
            'all done
            'See if name found
            If IsNothing(ReturnNode) Then
                NameExists = False
            Else
                NameExists = True
            End If
        End If
        Exit Function
' Any runtime error breaks into the debugger and the function then returns False.
NameExistsError:
        Debugger.Break()
    End Function
    Public Sub ResolveGroupFilterDefinitions()
        'We're going to take the filter for each tarpGroup and figure what it means
        'This should be done before saving the XML or running the job
        Dim I As Int32, J As Int32, X As Int32, Y As Int32, TempB As Boolean
        Dim TempS As String
        Dim MatchedGroup As String

        ' One NodeRange per group at the same index, so NRs(X) always pairs with tarpGroups(X).
        ' Filters are stored once here and reused for every node.
        Dim NRs(tarpGroups.Count - 1) As Common.NodeRange
        For I = 0 To tarpGroups.Count - 1
            NRs(I) = New Common.NodeRange
            NRs(I).UseSubmodels = True
            NRs(I).StoreRange(tarpGroups(I).Filter, Nothing)
        Next
        For I = 0 To tarpDataSets.Count - 1
            For J = 0 To tarpDataSets(I).NodeList.GetUpperBound(0)
                TempS = tarpDataSets(I).NodeList(J)
                ' A leading "-" is stripped, so "-N" and "N" count as the same node for both the
                ' group lists and the filters.
                If TempS Like "[-]*" Then TempS = TempS.Substring(1)
                ' TempB turns True if the node is already in any group's NodesInGroup; such a node
                ' skips filter matching entirely.
                TempB = False
                For X = 0 To tarpGroups.Count - 1
                    'See if TempS is in the nodes for this group already
                    For Y = 0 To tarpGroups(X).NodesInGroup.GetUpperBound(0)
                        If tarpGroups(X).NodesInGroup(Y) = TempS Then
                            TempB = True
                            Exit For
                        End If
                    Next
                Next
                If TempB = False Then
                    For X = 0 To tarpGroups.Count - 1
                        ' A group with a blank filter never takes nodes here.
                        If tarpGroups(X).Filter.Trim <> "" Then
                            ' Groups are tried in index order, so the first group whose filter
                            ' accepts the node gets it.
                            If NRs(X).CheckRange(TempS, True) Then
                                If TempB = True Then
                                    ' A second match only warns and stops checking groups; the
                                    ' node stays in the group that took it first.
                                    MsgBox("Node " & TempS & " already met a filter criteria for " & MatchedGroup & vbCrLf &
                                           "and would also meet it for " & tarpGroups(X).GroupName)
                                    Exit For
                                Else
                                    'Add this node to this group
                                    ReDim Preserve tarpGroups(X).NodesInGroup(tarpGroups(X).NodesInGroup.GetUpperBound(0) + 1)
                                    tarpGroups(X).NodesInGroup(tarpGroups(X).NodesInGroup.GetUpperBound(0)) = TempS
                                    TempB = True
                                    MatchedGroup = tarpGroups(X).GroupName
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next
        ' Nodes are only ever added, never removed, so running this again keeps earlier
        ' assignments and only places new nodes.
        tarpGroups.NodesResolved = True
    End Sub

End Class
