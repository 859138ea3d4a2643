Partial Public Class ThermalModel

    Public tmmNodes As New tmmNodesCollection

    Public tmmConductors As New tmmConductorsCollection

    Public FileName As String = ""
    Public FileType As String = ""
    ''' <summary>
    ''' Adds one or more entries to tmmNodes for a single input line and never touches
    ''' tmmConductors. TextStream is read only while leading lines are being skipped. Errors are
    ''' reported to the user, and to LogStream when it is open, rather than thrown.
    ''' </summary>
    Public Sub GetNode(ByVal InputStr As String, _
           ByVal TextStream As StreamReaderPlus, _
           Optional ByVal CurrentSubmodel As String = "", _
           Optional ByVal CurrentComment As String = "")
        'Receives command line and parses is for both single node definitions
        'and SIV, SIM, DIV, DIM type commands
        'Commands are in the form:
        '		"NODE tmm_Node, temp, capacitance"
        ' or	"SIV tmm_Node, temp_Table, Area, Length"
        ' or	"SIM tmm_Node, numnodes, increm, temp_Table, Area, Length"
        ' or	"DIV tmm_Node, temp_Table, Area1, Leng1, Area2, Leng2"
        ' or	"DIM tmm_Node, numnodes, increm, temp_Table, Area1, leng1, Area2, leng2"
        ' or	"BIV tmm_Node, temp_Table [,capacitance]"
        ' or	"BIM tmm_Node, numnodes, increm, temp_Table [,capacitance]"
        ' or	"SIT tmm_Node, temp_Table [,capacitance]"
        ' or	"CYC tmm_Node, temp_Table [,capacitance]"
        'Notes:
        '	(1)	Commands can be continued across several lines with various abbreviations but these are trivial
        '	(2) Upon entry we expect the InputStr to be fully prepared for parsing;
        '		we assume that blanks and tabs have been stripped, comments removed,
        '		upper/lower rationalized, stuff in ""s fully delimited,
        '		and everything fully qualified as needed
        '	(3)	The tmm_Node number is converted into the Submodel's Name
        '		with "." used instead of ":", e.g. "FPE:SWPUMP:24" becomes "FPE.SWPUMP" "24"
        '	(4)	Each generated node is added to tmmNodes.  In the SIV case, for example, nodes are numbered
        '		from "24" to "24+numnodes-1" so that the last one is "FPE.SWPUMP.34"
        '	(5)	In the DIV/DIM case the two different node regions are joined by user generated conductor
        '		commands which specify an all zero temperature table. Therefore two capacitances
        '		are entered. One way of handling this, used here, is to enter an equation capacitance
        '		in the form 1./(1./c1 + 1./c2).  This is easier than generating a separate conductance
        ' 		for each of the generated nodes.
        '   (6) When a negative numnodes is input, it is expected that the negative sign has already been moved
        '       from the numnodes to the increm field
        'Warning: Needless to say this is not the most efficient way of doing this task

        'Let's componentize the command line since COMMAS and BLANKS are likely

        On Error GoTo BadNode

        'First add a "." to the submodel name if not present
        If CurrentSubmodel <> "" Then
            ' The trailing "." lets IDs be built by plain concatenation, e.g. "FPE.SWPUMP." &
            ' "24". Submodel is stored with this dot. With no submodel, IDs are the bare number.
            CurrentSubmodel = CurrentSubmodel & "."
        End If

        While InputStr.Substring(0).ToUpper = "C" Or InputStr.StartsWith("       REM")
            'Jump over a REM or condenser line
            'it could also be garbage (lines within the ANSI input have been seen, that aren't supposed to be there)
            InputStr = TextStream.ReadLine()
            'No error trapping here if no more stuff was found
            If IsNothing(InputStr) = True Then Exit Sub
            InputStr = InputStr.Trim()
        End While

        'Then remove any comment
        Dim Comment As String
        ' Comment is only assigned here, so with no "$" on the line TrailingComment is set to
        ' Nothing rather than "".
        If InputStr.IndexOf("$") <> -1 Then
            Comment = InputStr.Substring(InputStr.IndexOf("$") + 1).Trim()
            InputStr = InputStr.Substring(0, InputStr.IndexOf("$")).Trim()

        End If

        'Strip out the blanks to avoid problems with remarked conductor commands
        InputStr = ReplaceString(InputStr, " ", "").ToUpper()
        ' When the command keyword is split from the node number by a comma, that comma is dropped
        ' so both land in one field. For example "SIV,24,T1,A,L" becomes "SIV24,T1,A,L", so Lst(0)
        ' is "SIV24" and Substring(3) gives "24". Numeric first fields are left alone because they
        ' are plain node definitions.
        If InputStr.Substring(3, 1) = "," And Not IsNumericPlus(InputStr.Substring(0, 3)) Then
            InputStr = InputStr.Substring(0, 3) & InputStr.Substring(4)
        End If

        Dim Delim As String = ","
        Dim LocIx As Integer
        Dim AllowEmbeddedEnclosures As Boolean = True
        ' Every Lst index used below assumes the field order given in the header for that command.
        ' A line with fewer fields than its form needs fails on the index and goes to BadNode.
        Dim Lst() As String = ParseString(InputStr, Delim, LocIx, AllowEmbeddedEnclosures)


        ' A numeric first field means a plain node definition. Anything else is read as a
        ' three-letter command followed by the node number.
        If IsNumericPlus(Lst(0)) Then
            'Then it's a single Node definition
            'Create a new tmm_Node and assign the properties
            'Post-expressions should have already been processed
            tmmNodes.Add(CurrentSubmodel & IIf(Lst(0).Substring(0, 1) = "-", Lst(0).Substring(1), Lst(0)).ToString)
            ' Add always appends, so the node just created is the one at Count - 1.
            With tmmNodes(tmmNodes.Count - 1)
                .NodeNo = CInt(Lst(0))				'This is the numeric part of the node number
                .Submodel = CurrentSubmodel			'Fully qualified name for the submodel
                .TempExpression = Lst(1)			'Expression for the temperature (supports SVEVars, Matvars, negative node numbers)
                .CapExpression = Lst(2)				'Expression for the Capacitance (supports SVEVars, AVEVars)
                ' Three blanks mark a node read directly from the file. The other branches store
                ' the command keyword instead.
                .NodeGenerationType = "   "			'this single node comes from the input file

                ' NodeType comes from two signs: the capacitance (or sink term) and the node
                ' number. Negative capacitance with a negative node gives H and with a positive
                ' node gives A. Otherwise a negative node gives B and a positive node gives D.
                If .CapExpression Like "-*" Then
                    If .NodeNo < 0 Then
                        .NodeType = "H"		'                                     Fixed Boundary negative Node
                    Else
                        .NodeType = "A"				'                                     Fixed Boundary positive Node
                    End If
                Else							'                                     Otherwise
                    If .NodeNo < 0 Then
                        .NodeType = "B"				'                                     Lumped Arteral Node
                    Else
                        .NodeType = "D"				'                                     Lumped Destination Node
                    End If
                End If

                .TrailingComment = Comment			'These two properties wouldn't be used in a single node "NODE",
                .PreceedingComment = CurrentComment.Trim()		'					 but maybe the CurrentComment is from a "NODE*" GENERATED NODE
            End With
        Else
            'With SIV, SIM, DIV, DIM, BIV, BIM, SIT, or CYC type commands, the first term is expected to be a NUMERIC part
            'followed by an alphabetic command.  There may be no alphabetic commands.  We separate
            Dim Num As String = Lst(0).Substring(3).Trim
            ' Unlike BadNode, this path neither logs nor sets ErrorEncountered. The text shown is
            ' the line after blanks were stripped and case was raised, not the line as read.
            If Not IsNumericPlus(Num) Then
                MsgBox("Illegal value found for Node number.  Must be numeric.  Last line processed was" & vbCrLf & InputStr)
                Exit Sub
            End If
            ' A keyword matching none of these cases adds no node and reports nothing.
            Select Case Lst(0).Substring(0, 3)
                Case "CAL"
                    'It's a user generated thermal node, so just add it
                    tmmNodes.Add(CurrentSubmodel & Num)
                    With tmmNodes(tmmNodes.Count - 1)
                        .NodeNo = CInt(Num)
                        .Submodel = CurrentSubmodel
                        .TempExpression = Lst(1)
                        .CapExpression = Lst(2)
                        .NodeGenerationType = "CAL"

                        If .CapExpression Like "-*" Then
                            If .NodeNo < 0 Then
                                .NodeType = "H"
                            Else
                                .NodeType = "A"
                            End If
                        Else
                            If .NodeNo < 0 Then
                                .NodeType = "B"
                            Else
                                .NodeType = "D"
                            End If
                        End If

                        .TrailingComment = Comment
                        .PreceedingComment = CurrentComment.Trim()
                    End With
                Case "GEN"
                    'It's a generated series of thermal nodes, and expect to find
                    'and increment
                    'We expect to see one or more nodes
                    If CInt(Num) < 0 AndAlso CInt(Lst(2)) > 0 Then Lst(2) = "-" & Lst(2)
                    ' A count of zero or less skips the loop, so no node is added.
                    For i As Integer = 1 To CInt(Lst(1))
                        If CInt(Num) < 0 Then
                            ' Substring(1) drops the minus, so the IDs for that example are "24",
                            ' "26", "28" while NodeNo keeps -24, -26, -28.
                            tmmNodes.Add(CurrentSubmodel & (CInt(Num) + (i - 1) * CInt(Lst(2))).ToString.Substring(1))
                        Else
                            tmmNodes.Add(CurrentSubmodel & (CInt(Num) + (i - 1) * CInt(Lst(2))).ToString)

                        End If
                        With tmmNodes(tmmNodes.Count - 1)
                            ' NodeNo = base + (i - 1) * increment. For example, base 24, increment
                            ' 2, i = 3 gives 28.
                            .NodeNo = CInt(Num) + (i - 1) * CInt(Lst(2))
                            .Submodel = CurrentSubmodel
                            .TempExpression = Lst(3)
                            .CapExpression = Lst(4)
                            .NodeGenerationType = "GEN"
                            If .CapExpression Like "-*" Then
                                If .NodeNo < 0 Then
                                    .NodeType = "H"
                                Else
                                    .NodeType = "A"
                                End If
                            Else
                                If .NodeNo < 0 Then
                                    .NodeType = "B"
                                Else
                                    .NodeType = "D"
                                End If
                            End If
                            .TrailingComment = Comment
                            .PreceedingComment = CurrentComment.Trim()
                            If i = 1 Then
                                .TrailingComment = Comment
                                .PreceedingComment = CurrentComment.Trim()
                            End If
                        End With
                    Next
                Case "SIV", "SPV"
                    'It's a generated Temperature Boundary Node
                    tmmNodes.Add(CurrentSubmodel & Num)
                    With tmmNodes(tmmNodes.Count - 1)
                        .NodeNo = CInt(Num)
                        .Submodel = CurrentSubmodel
                        .TempExpression = Lst(1)
                        'The Area/Length pair constitute the SINK
                        .CapExpression = Lst(2) & "*" & Lst(3)
                        'Need to add the submodel name to the capacitance if there is a node in there, like A31
                        If .CapExpression Like "A#*" Or .CapExpression Like "A(#*)" Then .CapExpression = CurrentSubmodel & .CapExpression
                        'If the tmm_Node is negative then it's fixed
                        If Lst(3) Like "-*" Then
                            If .NodeNo < 0 Then
                                .NodeType = "H"
                            Else
                                .NodeType = "A"
                            End If
                        Else
                            If .NodeNo < 0 Then
                                .NodeType = "B"
                            Else
                                .NodeType = "D"
                            End If
                        End If
                        ' This records the actual keyword, so SIV and SPV nodes can still be told
                        ' apart later.
                        .NodeGenerationType = Lst(0).Substring(0, 3)
                        .TrailingComment = Comment
                        .PreceedingComment = CurrentComment.Trim()
                    End With
                Case "SIM", "SPM"
                    'It's a generated multiple pair of nodes joined by a conductance
                    'We expect to see one or more PAIRS of nodes
                    If CInt(Num) < 0 AndAlso CInt(Lst(2)) > 0 Then Lst(2) = "-" & Lst(2)
                    For i As Integer = 1 To CInt(Lst(1))
                        ' Unlike GEN, the minus sign is kept in the ID here, e.g. "SUB.-24", so
                        ' IDs of negative nodes differ in form between the two paths.
                        tmmNodes.Add(CurrentSubmodel & (CInt(Num) + (i - 1) * CInt(Lst(2))).ToString)
                        With tmmNodes(tmmNodes.Count - 1)
                            .NodeNo = CInt(Num) + (i - 1) * CInt(Lst(2))
                            .Submodel = CurrentSubmodel
                            .TempExpression = Lst(3)
                            'The Area/Length pair constitute the SINK
                            .CapExpression = Lst(4) & "*" & Lst(5)
                            'Need to add the submodel name to the capacitance if there is a node in there, like A31
                            If .CapExpression Like "A#*" Or .CapExpression Like "A(#*)" Then .CapExpression = CurrentSubmodel & .CapExpression
                            'If the tmm_Node is negative then it's fixed
                            If Lst(5) Like "-*" Then
                                If .NodeNo < 0 Then
                                    .NodeType = "H"
                                Else
                                    .NodeType = "A"
                                End If
                            Else
                                If .NodeNo < 0 Then
                                    .NodeType = "B"
                                Else
                                    .NodeType = "D"
                                End If
                            End If
                            .TrailingComment = Comment
                            .PreceedingComment = CurrentComment.Trim()
                            If i = 1 Then
                                .TrailingComment = Comment
                                .PreceedingComment = CurrentComment.Trim()
                            End If
                        End With
                    Next
                Case "DIV", "DPV"
                    'It's a generated pair of nodes joined by a sink
                    tmmNodes.Add(CurrentSubmodel & Num)
                    With tmmNodes(tmmNodes.Count - 1)
                        .NodeNo = CInt(Num)
                        .Submodel = CurrentSubmodel
                        .TempExpression = Lst(1)
                        'The Area/Length pairs constitute the SINKS
                        Dim tmpStr As String
                        tmpStr = Lst(2) & "*" & Lst(3)
                        ' Each Area*Length product is qualified separately, so a node reference in
                        ' either sink gets the submodel prefix.
                        If tmpStr Like "A#*" Or tmpStr Like "A(#*)" Then tmpStr = CurrentSubmodel & tmpStr
                        .CapExpression = "1./(1./(" & tmpStr & ")+1./("
                        tmpStr = Lst(4) & "*" & Lst(5)
                        If tmpStr Like "A#*" Or tmpStr Like "A(#*)" Then tmpStr = CurrentSubmodel & tmpStr
                        .CapExpression = .CapExpression & tmpStr & "))"
                        'If the tmm_Node is negative then it's fixed
                        If Lst(3) Like "-*" Then
                            If .NodeNo < 0 Then
                                .NodeType = "H"
                            Else
                                .NodeType = "A"
                            End If
                        Else
                            If .NodeNo < 0 Then
                                .NodeType = "B"
                            Else
                                .NodeType = "D"
                            End If
                        End If
                        .NodeGenerationType = Lst(0).Substring(0, 3)
                        .TrailingComment = Comment
                        .PreceedingComment = CurrentComment.Trim()
                    End With
                Case "DIM", "DPM"
                    'It's a generated multiple set of nodes joined by sinks
                    If CInt(Num) < 0 AndAlso CInt(Lst(2)) > 0 Then Lst(2) = "-" & Lst(2)
                    For i As Integer = 1 To CInt(Lst(1))
                        tmmNodes.Add(CurrentSubmodel & (CInt(Num) + (i - 1) * CInt(Lst(2))).ToString)
                        With tmmNodes(tmmNodes.Count - 1)
                            .NodeNo = CInt(Num) + (i - 1) * CInt(Lst(2))
                            .Submodel = CurrentSubmodel
                            .TempExpression = Lst(3)
                            'The Area/Length pairs constitute the SINKS
                            Dim tmpStr As String
                            tmpStr = Lst(4) & "*" & Lst(5)
                            If tmpStr Like "A#*" Or tmpStr Like "A(#*)" Then tmpStr = CurrentSubmodel & tmpStr
                            .CapExpression = "1./(1./(" & tmpStr & ")+1./("
                            tmpStr = Lst(6) & "*" & Lst(7)
                            If tmpStr Like "A#*" Or tmpStr Like "A(#*)" Then tmpStr = CurrentSubmodel & tmpStr
                            .CapExpression = .CapExpression & tmpStr & "))"
                            'If the tmm_Node is negative then it's fixed
                            If Lst(5) Like "-*" Then
                                If .NodeNo < 0 Then
                                    .NodeType = "H"
                                Else
                                    .NodeType = "A"
                                End If
                            Else
                                If .NodeNo < 0 Then
                                    .NodeType = "B"
                                Else
                                    .NodeType = "D"
                                End If
                            End If
                            .TrailingComment = Comment
                            .PreceedingComment = CurrentComment.Trim()
                            If i = 1 Then
                                .TrailingComment = Comment
                                .PreceedingComment = CurrentComment.Trim()
                            End If
                        End With
                    Next
                Case "BIV"
                    'It's a generated temperature Branch Arterial Boundary Node
                    tmmNodes.Add(CurrentSubmodel & Num)
                    With tmmNodes(tmmNodes.Count - 1)
                        .NodeNo = CInt(Num)
                        .Submodel = CurrentSubmodel
                        .TempExpression = Lst(1)
                        ' The capacitance is the optional third field, as the forms above give it.
                        If Lst.GetUpperBound(0) >= 2 Then .CapExpression = Lst(2)
                        'If the tmm_Node is negative then it's fixed
                        If .CapExpression Like "-*" Then
                            If .NodeNo < 0 Then
                                .NodeType = "H"
                            Else
                                .NodeType = "A"
                            End If
                        Else
                            If .NodeNo < 0 Then
                                .NodeType = "B"
                            Else
                                .NodeType = "D"
                            End If
                        End If
                        .NodeGenerationType = Lst(0).Substring(0, 3)
                        .TrailingComment = Comment
                        .PreceedingComment = CurrentComment.Trim()
                    End With
                Case "BIM"
                    'It's a generated multiple pair of nodes joined by a conductance
                    'We expect to see one or more PAIRS of nodes
                    If CInt(Num) < 0 AndAlso CInt(Lst(2)) > 0 Then Lst(2) = "-" & Lst(2)
                    For i As Integer = 1 To CInt(Lst(1))
                        tmmNodes.Add(CurrentSubmodel & (CInt(Num) + (i - 1) * CInt(Lst(2))).ToString)
                        With tmmNodes(tmmNodes.Count - 1)
                            .NodeNo = CInt(Num) + (i - 1) * CInt(Lst(2))
                            .Submodel = CurrentSubmodel
                            .TempExpression = Lst(3)
                            ' The capacitance is the optional fifth field, as the form above gives it.
                            If Lst.GetUpperBound(0) >= 4 Then .CapExpression = Lst(4)

                            'If the tmm_Node is negative then it's fixed
                            If .CapExpression Like "-*" Then
                                If .NodeNo < 0 Then
                                    .NodeType = "H"
                                Else
                                    .NodeType = "A"
                                End If
                            Else
                                If .NodeNo < 0 Then
                                    .NodeType = "B"
                                Else
                                    .NodeType = "D"
                                End If
                            End If
                            .TrailingComment = Comment
                            .PreceedingComment = CurrentComment.Trim()
                            If i = 1 Then
                                .TrailingComment = Comment
                                .PreceedingComment = CurrentComment.Trim()
                            End If
                        End With
                    Next
                Case "SIT"
                    'It's a generated Temperature Boundary Node
                    tmmNodes.Add(CurrentSubmodel & Num)
                    With tmmNodes(tmmNodes.Count - 1)
                        .NodeNo = CInt(Num)
                        .Submodel = CurrentSubmodel
                        .TempExpression = Lst(1)
                        ' The capacitance is the optional third field, as the forms above give it.
                        If Lst.GetUpperBound(0) >= 2 Then .CapExpression = Lst(2)
                        'If the tmm_Node is negative then it's fixed
                        If .CapExpression Like "-*" Then
                            If .NodeNo < 0 Then
                                .NodeType = "H"
                            Else
                                .NodeType = "A"
                            End If
                        Else
                            If .NodeNo < 0 Then
                                .NodeType = "B"
                            Else
                                .NodeType = "D"
                            End If
                        End If
                        .NodeGenerationType = Lst(0).Substring(0, 3)
                        .TrailingComment = Comment
                        .PreceedingComment = CurrentComment.Trim()
                    End With
                Case "CYC"
                    'It's an internal cyclic Boundary Condition Node
                    tmmNodes.Add(CurrentSubmodel & Num)
                    With tmmNodes(tmmNodes.Count - 1)
                        .NodeNo = CInt(Num)
                        .Submodel = CurrentSubmodel
                        .TempExpression = Lst(1)
                        ' The capacitance is the optional third field, as the forms above give it.
                        If Lst.GetUpperBound(0) >= 2 Then .CapExpression = Lst(2)
                        'If the tmm_Node is negative then it's fixed
                        If .CapExpression Like "-*" Then
                            If .NodeNo < 0 Then
                                .NodeType = "H"
                            Else
                                .NodeType = "A"
                            End If
                        Else
                            If .NodeNo < 0 Then
                                .NodeType = "B"
                            Else
                                .NodeType = "D"
                            End If
                        End If
                        .NodeGenerationType = Lst(0).Substring(0, 3)
                        .TrailingComment = Comment
                        .PreceedingComment = CurrentComment.Trim()
                    End With
            End Select
        End If
        Exit Sub

' Any runtime error after On Error lands here: a bad CInt, a field index past the end of Lst, or a
' Substring past the end of the line. Nodes added before the failure stay in tmmNodes, so a GEN,
' SIM, DIM or BIM series can end up only partly added.
BadNode:
        MsgBox("Error in ThermalModel.GetNode.  Last line read was " & vbCrLf & InputStr & vbCrLf & Err.Description & vbCrLf & "at line number " & Err.Erl)
        If IsNothing(LogStream) = False Then
            LogStream.WriteLine("Error in ThermalModel.GetNode.  Last line read was " & vbCrLf & InputStr & vbCrLf & Err.Description & vbCrLf & "at line number " & Err.Erl)
        End If
        ' The caller is told of the failure only through this flag; GetNode itself returns
        ' normally.
        ErrorEncountered = True
    End Sub

    'Classes referenced from within ThermalModel
    Public Class tmmNodesCollection
        Inherits CollectionBase

        '***************************************************NODES CLASS*************************************
        'TMM Nodes are modeled as a special case of a Node with only
        'a subset of its properties available for update via the .NodeDef statement

        Public Class tmmNode

            Public PreceedingComment As String ' Comment prior to and associated with instance
            Public TrailingComment As String 'Single line comment associated with instance  (used also as debug info for ICM)
            Public NodeID As String 'Not used, may be used for debugging data value in arterial/initial condition files
            Public Submodel As String 'Name of the containing Submodel for the instance
            Public NodeNo As Integer 'Three digit supplied numeric portion of node number
            Public NodeType As String 'Indicates whether D, H, A, B, or N node.  Same as Node.NodeType.  Added for .TMG creation
            Public NodeGenerationType As String 'Indicates whether derived from origin GEN, SIV, SIM, SPV, SPM, DIV, DIM, DPV, DPM,
            'BIV, BIM, SIT, CYC; or CAL.   Added for .TMG creation
            Public TempExpression As String 'As defined by the user except for addition of the submodel name
            Public TempValue As Single 'Resolved temperature value for current time step
            Public CapExpression As String 'As defined by the user except for addition of the submodel name
            Public CapValue As Single 'Resolved capacitance value
            Public Location As New Pt3D 'Location of the arterial Node, may not be computed



        End Class


        ''' <summary>
        ''' Only NodeID is set here; GetNode fills every other field right after the call. Nothing
        ''' stops two nodes from sharing an ID.
        ''' </summary>
        Public Sub Add(ByVal NodeID As String)
            'Create a new Arterial Thermal Node and add it to the collection
            Dim tmmNode As New tmmNode
            tmmNode.NodeID = NodeID
            List.Add(tmmNode)
        End Sub

        ''' <summary>
        ''' Only the first node with a matching ID is removed.
        ''' </summary>
        Public Sub Remove(ByVal NodeID As String)
            'Remove the Node associated with the NodeID from the collection
            Dim index As Integer
            Dim i As Integer
            For i = 0 To Count - 1
                If Item(i).NodeID = NodeID Then
                    index = i
                    Exit For
                End If
            Next
            ' When no ID matches, the For loop leaves i equal to Count, and that is how the
            ' not-found case is detected. An empty collection always reports not-found.
            If i = Count Then
                MsgBox(NodeID & " is not defined as a Node")
            ElseIf index > Count - 1 Or index < 0 Then
                MessageBox.Show("Invalid Index")
            Else
                List.RemoveAt(index)
            End If
        End Sub

        ''' <summary>
        ''' An out-of-range index returns Nothing instead of raising an error, so callers must test
        ''' the result.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As tmmNode
            Get
                If index < 0 Or index > Count - 1 Then
                    Return Nothing
                Else
                    Return CType(List.Item(index), tmmNode)
                End If
            End Get
        End Property

        ''' <summary>
        ''' This is a linear search that returns the first match. A miss shows a message box and
        ''' returns Nothing, so it should not be used for a quiet existence check.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal NodeID As String) As tmmNode
            Get
                For i As Integer = 0 To Count - 1
                    If CType(List.Item(i), tmmNode).NodeID = NodeID Then
                        Return CType(List.Item(i), tmmNode)
                    End If
                Next
                MsgBox("Node " & NodeID & " not found..")
                Return Nothing
            End Get
        End Property

    End Class

    Partial Public Class tmmConductorsCollection
        Inherits CollectionBase

        '***************************************************CONDUCTORS CLASS*************************************

        Public Sub Add(ByVal CondID As String)
            'Create a new Conductor (ThermalConductor) and add it to the collection

            Dim tmmCond As New tmmConductor
            List.Add(tmmCond)
        End Sub

        ''' <summary>
        ''' The stored conductor is matched on Submodel &amp; "." &amp; CondNo, not on any saved ID.
        ''' Only the first match is removed, and the not-found test works as in the node collection.
        ''' </summary>
        Public Sub Remove(ByVal CondID As String)
            'Remove the Conductor associated with the CondID from the collection
            Dim index As Integer
            Dim i As Integer
            For i = 0 To Count - 1
                If Item(i).Submodel & "." & Item(i).CondNo.ToString = CondID Then
                    index = i
                    Exit For
                End If
            Next
            If i = Count Then
                MsgBox(CondID & " is not defined as a Conductor")
            ElseIf index > Count - 1 Or index < 0 Then
                MessageBox.Show("Invalid Index")
            Else
                List.RemoveAt(index)
            End If
        End Sub

        ''' <summary>
        ''' As with nodes, an out-of-range index returns Nothing rather than raising an error.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As tmmConductor
            Get
                If index < 0 Or index > Count - 1 Then
                    Return Nothing
                Else
                    Return CType(List.Item(index), tmmConductor)
                End If
            End Get
        End Property

    End Class

End Class
