' Saves and restores a graphical table's settings as a plain "Key=Value" text section, and makes
' deep copies of tables; it also adds and removes named sheet entries that are kept in step with
' tree-view nodes. WriteToSession writes a "[GraphicalTable]" header, one line per setting, and a
' closing blank line. ReadFromSession reads lines from the current position until it meets a line
' with no "=", so that blank line ends the section. Each user point is written as a point line
' followed by a "Marker" line, and the reader depends on that order to know which point a Marker
' line belongs to.
Option Explicit On
Imports System
Imports VB = Microsoft.VisualBasic
Imports System.Math
Partial Public Class tarpSession
	Inherits System.Windows.Forms.Control
    Partial Public Class tarpGraphicalTableCollection
        Inherits System.Collections.CollectionBase
        Partial Public Class tarpGraphicalTable
            ''' <summary>
            ''' Node numbers, minimum sheets and maximum sheets are kept 1-based: element 0 is never
            ''' written or read back, and an upper bound of 0 means an empty list.
            ''' </summary>
            Public NodeNos(0) As String
            Public MinSheets(0) As String
            Public MaxSheets(0) As String
            ''' <summary>
            ''' Six fixed user points, each saved as a "UserPointN=" line followed by its own
            ''' indented "Marker=" line.
            ''' </summary>
            Public UserPoint1 As New tarpGTUserPoint
            Public UserPoint2 As New tarpGTUserPoint
            Public UserPoint3 As New tarpGTUserPoint
            Public UserPoint4 As New tarpGTUserPoint
            Public UserPoint5 As New tarpGTUserPoint
            Public UserPoint6 As New tarpGTUserPoint
            Public ErrorBar As New tarpGTErrorBar
            ''' <summary>
            ''' DebugTable is neither saved, read back nor copied by Clone, so it keeps False unless
            ''' set directly.
            ''' </summary>
            Public DebugTable As Boolean = False

            Public Sub New()
                ' These values override tarpGTErrorBar's own defaults of "Continuous" and
                ' "Medium", so a new table starts with a solid, thick, black error bar.
                ErrorBar.LineColor = "Black"
                ErrorBar.LineWeight = "Thick"
                ErrorBar.LineStyle = "Solid"
            End Sub
            Public Sub WriteToSession(ByRef SessionTextStream As IO.StreamWriter)

                SessionTextStream.WriteLine("[GraphicalTable]")
                SessionTextStream.WriteLine("  Title=" & Title)
                SessionTextStream.WriteLine("  SheetName=" & SheetName)
                ' Joins elements 1 to UBound with commas. For NodeNos = {"", "12", "15"} this
                ' builds "  NodeNos=12,15," and the next step trims it to "  NodeNos=12,15"; an
                ' empty list gives "  NodeNos=".
                Dim TheString As String = "  NodeNos="
                Dim I As Integer
                For I = 1 To UBound(NodeNos)
                    TheString = TheString & NodeNos(I) & ","
                Next
                ' Drops only the final trailing comma, and only when the string ends with one, so
                ' an empty list is written unchanged.
                If TheString Like "*," Then TheString = Mid(TheString, 1, Len(TheString) - 1)
                SessionTextStream.WriteLine(TheString)
                SessionTextStream.WriteLine("  LowerOuterLimit=" & LowerOuterLimit)
                SessionTextStream.WriteLine("  LowerInnerLimit=" & LowerInnerLimit)
                ' The key is spelled "MinSheet(s)", with the brackets, and ReadFromSession matches
                ' that exact text.
                TheString = "  MinSheet(s)="
                For I = 1 To UBound(MinSheets)
                    TheString = TheString & MinSheets(I) & ","
                Next
                If TheString Like "*," Then TheString = Mid(TheString, 1, Len(TheString) - 1)
                SessionTextStream.WriteLine(TheString)
                TheString = "  MaxSheet(s)="
                For I = 1 To UBound(MaxSheets)
                    TheString = TheString & MaxSheets(I) & ","
                Next
                If TheString Like "*," Then TheString = Mid(TheString, 1, Len(TheString) - 1)
                SessionTextStream.WriteLine(TheString)
                SessionTextStream.WriteLine("  UpperInnerLimit=" & UpperInnerLimit)
                SessionTextStream.WriteLine("  UpperOuterLimit=" & UpperOuterLimit)
                ' The fields are written in the order colour, style, weight, which is the order
                ' ReadFromSession reads them back by position.
                SessionTextStream.WriteLine("  ErrorBar=" & ErrorBar.LineColor & "," & ErrorBar.LineStyle & "," & ErrorBar.LineWeight)
                With UserPoint1
                    ' The three fields are joined with "/", so a point with all fields empty is
                    ' written as "//". A "/" inside a description would shift the fields when read
                    ' back.
                    SessionTextStream.WriteLine("  UserPoint1=" & .SheetName & "/" & .TimeStep & "/" & .Description)
                    ' Shadow is written as the word "Shadow" or "NoShadow", and on reading only an
                    ' exact "Shadow" restores True.
                    SessionTextStream.WriteLine("    Marker=" & .Symbol & "," & .ForeColor & "," & .BackColor & "," & .Size.ToString & "," & IIf(.Shadow, "Shadow", "NoShadow"))
                End With
                With UserPoint2
                    SessionTextStream.WriteLine("  UserPoint2=" & .SheetName & "/" & .TimeStep & "/" & .Description)
                    SessionTextStream.WriteLine("    Marker=" & .Symbol & "," & .ForeColor & "," & .BackColor & "," & .Size.ToString & "," & IIf(.Shadow, "Shadow", "NoShadow"))
                End With
                With UserPoint3
                    SessionTextStream.WriteLine("  UserPoint3=" & .SheetName & "/" & .TimeStep & "/" & .Description)
                    SessionTextStream.WriteLine("    Marker=" & .Symbol & "," & .ForeColor & "," & .BackColor & "," & .Size.ToString & "," & IIf(.Shadow, "Shadow", "NoShadow"))
                End With
                With UserPoint4
                    SessionTextStream.WriteLine("  UserPoint4=" & .SheetName & "/" & .TimeStep & "/" & .Description)
                    SessionTextStream.WriteLine("    Marker=" & .Symbol & "," & .ForeColor & "," & .BackColor & "," & .Size.ToString & "," & IIf(.Shadow, "Shadow", "NoShadow"))
                End With
                With UserPoint5
                    SessionTextStream.WriteLine("  UserPoint5=" & .SheetName & "/" & .TimeStep & "/" & .Description)
                    SessionTextStream.WriteLine("    Marker=" & .Symbol & "," & .ForeColor & "," & .BackColor & "," & .Size.ToString & "," & IIf(.Shadow, "Shadow", "NoShadow"))
                End With
                With UserPoint6
                    SessionTextStream.WriteLine("  UserPoint6=" & .SheetName & "/" & .TimeStep & "/" & .Description)
                    SessionTextStream.WriteLine("    Marker=" & .Symbol & "," & .ForeColor & "," & .BackColor & "," & .Size.ToString & "," & IIf(.Shadow, "Shadow", "NoShadow"))
                End With

                ' This blank line has no "=", so it is the line that stops ReadFromSession's loop
                ' for this section.
                SessionTextStream.WriteLine("")
            End Sub ' WriteToSession()
            Public Sub ReadFromSession(ByRef SessionTextStream As StreamReaderPlus)
                ' Any runtime error below, such as a short field list, a non-numeric size or a
                ' size outside the Byte range, jumps to ErrorHandler. The settings assigned before
                ' the failing line stay in place, and no further lines are read.
                On Error GoTo ErrorHandler
                Dim ALine As String
                ' The loop runs until ReadLine returns Nothing or gives a line without "=". That
                ' line is consumed, whether it is the closing blank line or a following section
                ' header.
                Do While (1 = 1)
                    ALine = SessionTextStream.ReadLine()
                    If IsNothing(ALine) Then Exit Do
                    If ALine.IndexOf("=") = -1 Then Exit Do
                    ' Trimming the key removes the two- or four-space indent that WriteToSession
                    ' adds, while the value keeps any spaces it had.
                    Dim Parameter As String = Trim(ALine.Substring(0, ALine.IndexOf("=")))
                    Dim ParamValue As String
                    ' A line ending in "=" is treated as having an empty value.
                    If ALine Like "*=" Then
                        ParamValue = ""
                    Else
                        ParamValue = ALine.Substring(ALine.IndexOf("=") + 1)
                    End If
                    Dim NodeString() As String
                    Dim iNode As Integer
                    Dim I As Integer
                    ' In VB a local declared without an initializer inside a loop keeps its value
                    ' across iterations. This lets Marker0 carry the number of the last
                    ' "UserPointN" line to the "Marker" line that follows it; before any point
                    ' line it is 0, and a Marker line then matches no case and is ignored.
                    Dim Marker0 As Integer
                    Select Case Parameter
                        Case "Title"
                            Title = ParamValue
                        Case "SheetName"
                            SheetName = ParamValue

                        Case "LowerOuterLimit"
                            LowerOuterLimit = ParamValue
                        Case "LowerInnerLimit"
                            LowerInnerLimit = ParamValue
                        Case "UpperInnerLimit"
                            UpperInnerLimit = ParamValue
                        Case "UpperOuterLimit"
                            UpperOuterLimit = ParamValue
                        Case "NodeNos"
                            ' iNode is used as the number of comma-separated pieces that
                            ' ParseString gives back. The pieces are stored from index 1 up to
                            ' keep the 1-based layout: "12,15" gives NodeNos(1) = "12" and
                            ' NodeNos(2) = "15".
                            NodeString = ParseString(ParamValue, ",", iNode, True)
                            ' An empty value resets the list to upper bound 0, which is the empty
                            ' form that WriteToSession writes.
                            If ParamValue <> "" Then
                                ReDim NodeNos(iNode)
                                For I = 0 To iNode - 1
                                    NodeNos(I + 1) = NodeString(I)
                                Next
                            Else
                                ReDim NodeNos(0)
                            End If
                        Case "MinSheet(s)"
                            NodeString = ParseString(ParamValue, ",", iNode, True)
                            If ParamValue <> "" Then
                                ReDim MinSheets(iNode)
                                For I = 0 To iNode - 1
                                    MinSheets(I + 1) = NodeString(I)
                                Next
                            Else
                                ReDim MinSheets(0)
                            End If
                        Case "MaxSheet(s)"
                            NodeString = ParseString(ParamValue, ",", iNode, True)
                            If ParamValue <> "" Then
                                ReDim MaxSheets(iNode)
                                For I = 0 To iNode - 1
                                    MaxSheets(I + 1) = NodeString(I)
                                Next
                            Else
                                ReDim MaxSheets(0)
                            End If
                        ' These two keys are accepted but ignored, so they neither change the
                        ' table nor reach the "Unknown parameter" message.
                        Case "SecMinSheet(s)"
                        Case "SecMaxSheet(s)"
                        Case "ErrorBar"
                            ' Exactly three comma-separated fields are needed, in the order
                            ' colour, style, weight; fewer raise an index error that goes to
                            ' ErrorHandler.
                            NodeString = ParseString(ParamValue, ",", iNode, True)
                            ErrorBar.LineColor = NodeString(0)
                            ErrorBar.LineStyle = NodeString(1)
                            ErrorBar.LineWeight = NodeString(2)
                        Case "UserPoint1"
                            ' A non-empty value needs at least two "/" separators, or reading
                            ' NodeString(2) fails. The "//" written for an empty point gives three
                            ' empty fields.
                            NodeString = ParseString(ParamValue, "/", iNode, True)
                            ' Records which user point the following "Marker" line applies to.
                            Marker0 = 1
                            If ParamValue <> "" Then
                                UserPoint1.SheetName = NodeString(0)
                                UserPoint1.TimeStep = NodeString(1)
                                UserPoint1.Description = NodeString(2)
                            Else
                                UserPoint1.SheetName = ""
                                UserPoint1.TimeStep = ""
                                UserPoint1.Description = ""
                            End If
                        Case "UserPoint2"
                            NodeString = ParseString(ParamValue, "/", iNode, True)
                            Marker0 = 2
                            If ParamValue <> "" Then
                                UserPoint2.SheetName = NodeString(0)
                                UserPoint2.TimeStep = NodeString(1)
                                UserPoint2.Description = NodeString(2)
                            Else
                                UserPoint2.SheetName = ""
                                UserPoint2.TimeStep = ""
                                UserPoint2.Description = ""
                            End If
                        Case "UserPoint3"
                            NodeString = ParseString(ParamValue, "/", iNode, True)
                            Marker0 = 3
                            If ParamValue <> "" Then
                                UserPoint3.SheetName = NodeString(0)
                                UserPoint3.TimeStep = NodeString(1)
                                UserPoint3.Description = NodeString(2)
                            Else
                                UserPoint3.SheetName = ""
                                UserPoint3.TimeStep = ""
                                UserPoint3.Description = ""
                            End If
                        Case "UserPoint4"
                            NodeString = ParseString(ParamValue, "/", iNode, True)
                            Marker0 = 4
                            If ParamValue <> "" Then
                                UserPoint4.SheetName = NodeString(0)
                                UserPoint4.TimeStep = NodeString(1)
                                UserPoint4.Description = NodeString(2)
                            Else
                                UserPoint4.SheetName = ""
                                UserPoint4.TimeStep = ""
                                UserPoint4.Description = ""
                            End If
                        Case "UserPoint5"
                            NodeString = ParseString(ParamValue, "/", iNode, True)
                            Marker0 = 5
                            If ParamValue <> "" Then
                                UserPoint5.SheetName = NodeString(0)
                                UserPoint5.TimeStep = NodeString(1)
                                UserPoint5.Description = NodeString(2)
                            Else
                                UserPoint5.SheetName = ""
                                UserPoint5.TimeStep = ""
                                UserPoint5.Description = ""
                            End If
                        Case "UserPoint6"
                            NodeString = ParseString(ParamValue, "/", iNode, True)
                            Marker0 = 6
                            If ParamValue <> "" Then
                                UserPoint6.SheetName = NodeString(0)
                                UserPoint6.TimeStep = NodeString(1)
                                UserPoint6.Description = NodeString(2)
                            Else
                                UserPoint6.SheetName = ""
                                UserPoint6.TimeStep = ""
                                UserPoint6.Description = ""
                            End If
                        Case "Marker"
                            ' A Marker line needs five comma-separated fields: symbol, fore
                            ' colour, back colour, size and shadow. Size is converted with CInt
                            ' and then stored in a Byte, so 256 or more, or a negative number,
                            ' overflows and goes to ErrorHandler.
                            NodeString = ParseString(ParamValue, ",", iNode, True)
                            Select Case Marker0
                                Case 1
                                    UserPoint1.Symbol = NodeString(0)
                                    UserPoint1.ForeColor = NodeString(1)
                                    UserPoint1.BackColor = NodeString(2)
                                    UserPoint1.Size = CInt(NodeString(3))
                                    If NodeString(4) = "Shadow" Then
                                        UserPoint1.Shadow = True
                                    Else
                                        UserPoint1.Shadow = False
                                    End If
                                Case 2
                                    UserPoint2.Symbol = NodeString(0)
                                    UserPoint2.ForeColor = NodeString(1)
                                    UserPoint2.BackColor = NodeString(2)
                                    UserPoint2.Size = CInt(NodeString(3))
                                    If NodeString(4) = "Shadow" Then
                                        UserPoint2.Shadow = True
                                    Else
                                        UserPoint2.Shadow = False
                                    End If
                                Case 3
                                    UserPoint3.Symbol = NodeString(0)
                                    UserPoint3.ForeColor = NodeString(1)
                                    UserPoint3.BackColor = NodeString(2)
                                    UserPoint3.Size = CInt(NodeString(3))
                                    If NodeString(4) = "Shadow" Then
                                        UserPoint3.Shadow = True
                                    Else
                                        UserPoint3.Shadow = False
                                    End If
                                Case 4
                                    UserPoint4.Symbol = NodeString(0)
                                    UserPoint4.ForeColor = NodeString(1)
                                    UserPoint4.BackColor = NodeString(2)
                                    UserPoint4.Size = CInt(NodeString(3))
                                    If NodeString(4) = "Shadow" Then
                                        UserPoint4.Shadow = True
                                    Else
                                        UserPoint4.Shadow = False
                                    End If
                                Case 5
                                    UserPoint5.Symbol = NodeString(0)
                                    UserPoint5.ForeColor = NodeString(1)
                                    UserPoint5.BackColor = NodeString(2)
                                    UserPoint5.Size = CInt(NodeString(3))
                                    If NodeString(4) = "Shadow" Then
                                        UserPoint5.Shadow = True
                                    Else
                                        UserPoint5.Shadow = False
                                    End If
                                Case 6
                                    UserPoint6.Symbol = NodeString(0)
                                    UserPoint6.ForeColor = NodeString(1)
                                    UserPoint6.BackColor = NodeString(2)
                                    UserPoint6.Size = CInt(NodeString(3))
                                    If NodeString(4) = "Shadow" Then
                                        UserPoint6.Shadow = True
                                    Else
                                        UserPoint6.Shadow = False
                                    End If
                            End Select
                        ' An unrecognised key is reported, and reading then carries on with the
                        ' next line.
                        Case Else
                            MsgBox("Unknown parameter " & Parameter & " found.")
                    End Select ' Parameter
                Loop
                Exit Sub
ErrorHandler:
                MsgBox("Error occurred in tarpParameter.ReadFromSession" & vbCrLf & "Last line read was " & ALine & vbCrLf & Err.Description & vbCrLf & "Please contact Sample Engineering Services at support@sample-vendor.example")
            End Sub ' ReadFromSession(ByRef SessionTextStream As StreamReaderPlus)

            Public Sub Properties()
            End Sub ' Properties()

            ''' <summary>
            ''' Produces a copy that shares no objects with this table: the user points and error
            ''' bar are copied through their own Clone methods, and each array is rebuilt.
            ''' </summary>
            Public Function Clone() As tarpGraphicalTable
                Dim NewTable As New tarpGraphicalTable
                Dim I As Long
                With NewTable
                    .LowerOuterLimit = LowerOuterLimit
                    .LowerInnerLimit = LowerInnerLimit
                    .UpperInnerLimit = UpperInnerLimit
                    .UpperOuterLimit = UpperOuterLimit
                    .Title = Title
                    .SheetName = SheetName
                    ' Assigning the cloned objects replaces the instances created by New,
                    ' including the constructor's solid, thick error bar, with copies of this
                    ' table's current values.
                    .UserPoint1 = UserPoint1.Clone
                    .UserPoint2 = UserPoint2.Clone
                    .UserPoint3 = UserPoint3.Clone
                    .UserPoint4 = UserPoint4.Clone
                    .UserPoint5 = UserPoint5.Clone
                    .UserPoint6 = UserPoint6.Clone
                    .ErrorBar = ErrorBar.Clone
                    ' Each new array gets the same upper bound, and only elements 1 and up are
                    ' copied, so element 0 of the copy stays Nothing whatever the source held
                    ' there.
                    .NodeNos = New String(NodeNos.GetUpperBound(0)) {}
                    For I = 1 To .NodeNos.GetUpperBound(0)
                        .NodeNos(I) = NodeNos(I)
                    Next
                    .MinSheets = New String(MinSheets.GetUpperBound(0)) {}
                    For I = 1 To .MinSheets.GetUpperBound(0)
                        .MinSheets(I) = MinSheets(I)
                    Next
                    .MaxSheets = New String(MaxSheets.GetUpperBound(0)) {}
                    For I = 1 To .MaxSheets.GetUpperBound(0)
                        .MaxSheets(I) = MaxSheets(I)
                    Next
                End With
                Return NewTable
            End Function ' Clone()

            ''' <summary>
            ''' Holds one user point as text fields plus a marker size of 0 to 255, starting at 5.
            ''' Every field is a String, Boolean or Byte, so Clone's field-by-field copy shares
            ''' nothing with the source.
            ''' </summary>
            Public Class tarpGTUserPoint
                Public Description As String = ""
                Public SheetName As String = ""
                Public TimeStep As String = ""
                Public Symbol As String = ""
                Public ForeColor As String = ""
                Public BackColor As String = ""
                Public Shadow As Boolean = False
                Public Size As Byte = 5
                Public Function Clone() As tarpGTUserPoint
                    Dim NewUserPoint As New tarpGTUserPoint
                    With NewUserPoint
                        .Description = Description
                        .SheetName = SheetName
                        .TimeStep = TimeStep
                        .Symbol = Symbol
                        .ForeColor = ForeColor
                        .BackColor = BackColor
                        .Size = Size
                        .Shadow = Shadow
                    End With
                    Return NewUserPoint
                End Function
            End Class
            ''' <summary>
            ''' Line settings for the error bar, kept as text. Its defaults apply only where an
            ''' instance is created without the table constructor overriding them.
            ''' </summary>
            Public Class tarpGTErrorBar
                Public LineStyle As String = "Continuous"
                Public LineColor As String = "Black"
                Public LineWeight As String = "Medium"
                Public Function Clone() As tarpGTErrorBar
                    Dim NewErrorBar As New tarpGTErrorBar
                    With NewErrorBar
                        .LineColor = LineColor
                        .LineStyle = LineStyle
                        .LineWeight = LineWeight
                    End With
                    Return NewErrorBar
                End Function
            End Class
        End Class
    End Class
    Partial Public Class tarpRadkManipulationCollection
        Inherits System.Collections.CollectionBase
        ''' <summary>
        ''' Does nothing unless ToCVR.TarpPro is True. Otherwise the new entry is appended to the
        ''' list and a matching child node is added under the "RadkManipulations" tree node, so list
        ''' and tree stay in step.
        ''' </summary>
        Public Sub Add(ByVal SheetName As String)
            'Always add to end
            If ToCVR.TarpPro = False Then Exit Sub
            Dim NewTarpRadkManipulation As New tarpRadkManipulation
            NewTarpRadkManipulation.SheetName = SheetName
            List.Add(NewTarpRadkManipulation)
            GetNodeFromName("RadkManipulations").Nodes.Add(SheetName)
            ' Looks the new node up by its sheet name and expands its parent, so that the added
            ' entry is shown.
            GetNodeFromName(SheetName).Parent.Expand()
        End Sub
        ''' <summary>
        ''' Finds the first entry whose SheetName matches, then removes its tree node before
        ''' removing the list entry.
        ''' </summary>
        Public Sub Remove(ByVal SheetName As String)
            Dim I, ListIndex As Integer
            For I = 0 To Count - 1
                If Me.Item(I).SheetName = SheetName Then
                    ListIndex = I
                    Exit For
                End If
            Next
            If I = Count Then
                MsgBox(SheetName & " is not defined as a RadkManipulation")
                Exit Sub
            End If
            ' ListIndex comes from a match found inside the loop, so here it already lies between
            ' 0 and Count - 1.
            If (ListIndex > (Count - 1)) Or (ListIndex < 0) Then
                MessageBox.Show("Invalid Index")
                Exit Sub
            End If
            ' The node is looked up by sheet name, so if two entries share a name, the node found
            ' is whichever GetNodeFromName returns.
            TreeViewControl.Nodes.Remove(GetNodeFromName(SheetName))
            List.RemoveAt(ListIndex)
        End Sub
        Default Public ReadOnly Property Item(ByVal index As Integer) As tarpRadkManipulation
            Get
                ' Casts the stored object back to tarpRadkManipulation. The index is passed
                ' straight to List, so an index out of range raises an exception from the
                ' underlying list.
                Return CType(List(index), tarpRadkManipulation)
            End Get
        End Property
    End Class
End Class
