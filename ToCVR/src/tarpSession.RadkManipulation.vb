' Stores and saves the settings for two kinds of session sheets: a RADK manipulation sheet and a
' RADK compare sheet. The manipulation sheet holds input and output files, a list of conductor
' actions with node ranges, column widths and output flags. WriteToSession saves a manipulation as
' a "[RadkManipulation]" block of Name=Value lines. ReadFromSession parses those lines back,
' rebuilding the parallel Action/Value/FromRange/ToRange arrays from the readable action phrases
' that WriteToSession writes. Both collections look up entries by sheet name. Adding a compare
' sheet first checks the name against the session's other sheet collections, then registers it in
' the list and in the tree view.
Option Strict On
Option Explicit On
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Partial Public Class tarpSession
   Inherits System.Windows.Forms.Control
   Partial Public Class tarpRadkManipulationCollection
      Inherits CollectionBase
      ''' <summary>
      ''' Linear search by SheetName, so the earliest entry wins if names repeat. When nothing
      ''' matches, it shows a message and returns a new default object that is not added to the
      ''' collection, so changes made to it are not kept.
      ''' </summary>
      Default Public ReadOnly Property Item(ByVal SheetName As String) As tarpRadkManipulation
         Get
            Dim IndexLoop As Integer

            For IndexLoop = 0 To Count - 1
               If CType(List(IndexLoop), tarpRadkManipulation).SheetName = SheetName Then
                  Return CType(List(IndexLoop), tarpRadkManipulation)
               End If
            Next
            MsgBox("RadkManipulation " & SheetName & " not found..")
            Return New tarpRadkManipulation
         End Get
      End Property
      Public Class tarpRadkManipulation
#Region " Variable Declarations "
         Public SheetName As String
         ''' <summary>
         ''' Action, Value, FromRange and ToRange are parallel arrays indexed by action number. Slot
         ''' 0 is a placeholder that neither WriteToSession nor ReadFromSession touches; real
         ''' actions start at index 1, so all four arrays must grow together.
         ''' </summary>
         Public Action(0) As RadkManipulationActions
         Public Value(0) As String
         Public FromRange(0) As String
         Public ToRange(0) As String
         Public InputRadkFile As String
         Public OutputRadkFile As String
         ''' <summary>
         ''' Column widths default to 20, both in the constructor and as the fallback when a saved
         ''' value is not numeric.
         ''' </summary>
         Public CondNoWidth, NodeIWidth, NodeJWidth, CondValWidth As Long
         Public OutputOnlyConductorData As Boolean = True
         Public CommentNodeHeader As Boolean = False
         Public CommentCondHeader As Boolean = False
         ''' <summary>
         ''' The session file stores each action as a text phrase, not as these numbers.
         ''' </summary>
         Public Enum RadkManipulationActions
            RemoveSubmodel = 0
            [Delete] = 1
            Comment = 2
            ListToFile = 3
            ListToExcel = 4
            Sum = 5
            Renumber = 6
            Scale = 7
         End Enum

#End Region
#Region " Subroutines "
         ''' <summary>
         ''' SheetName is left as Nothing; only the widths and file names get starting values here.
         ''' </summary>
         Public Sub New()
            CondNoWidth = 20
            NodeIWidth = 20
            NodeJWidth = 20
            CondValWidth = 20
            InputRadkFile = ""
            OutputRadkFile = ""
         End Sub
         Public Sub WriteToSession(ByRef SessionTextStream As System.IO.StreamWriter)
            Dim ActionString As String
            SessionTextStream.WriteLine("[RadkManipulation]")
            SessionTextStream.WriteLine("  SheetName=" & SheetName)
            SessionTextStream.WriteLine("  InputRadkFile=" & InputRadkFile)
            SessionTextStream.WriteLine("  OutputRadkFile=" & OutputRadkFile)
            ' Starts at 1 to skip the placeholder slot 0.
            For ActionIndex As Integer = 1 To Action.GetUpperBound(0)
               Select Case Action(ActionIndex)
                  Case RadkManipulationActions.Comment : ActionString = "COMMENT OUT "
                  Case RadkManipulationActions.Delete : ActionString = "DELETE "
                  ' Actions that need a value are dropped when that value is blank, so no Action
                  ' line is written and the action is absent after a reload.
                  Case RadkManipulationActions.ListToExcel : ActionString = "LIST TO EXCEL " & Value(ActionIndex) : If Value(ActionIndex).Trim = "" Then ActionString = ""
                  Case RadkManipulationActions.ListToFile : ActionString = "LIST TO FILE " & Value(ActionIndex) : If Value(ActionIndex).Trim = "" Then ActionString = ""
                  Case RadkManipulationActions.RemoveSubmodel : ActionString = "REMOVE SUBMODEL "
                  Case RadkManipulationActions.Renumber : ActionString = "RENUMBER STARTING WITH " & Value(ActionIndex) : If Value(ActionIndex).Trim = "" Then ActionString = ""
                  Case RadkManipulationActions.Scale : ActionString = "SCALE BY " & Value(ActionIndex) : If Value(ActionIndex).Trim = "" Then ActionString = ""
                  Case RadkManipulationActions.Sum : ActionString = "SUM "
               End Select
               If ActionString <> "" Then
                  ' A blank range is replaced by "*" in the object itself, not only in the output.
                  ' For example, Sum with FromRange "" and ToRange "100" writes "Action=SUM  for
                  ' conductors with NodeI/J=* and NodeJ/I=100", with a double space because "SUM "
                  ' is followed by " for".
                  If FromRange(ActionIndex).Trim = "" Then FromRange(ActionIndex) = "*"
                  If ToRange(ActionIndex).Trim = "" Then ToRange(ActionIndex) = "*"
                  ActionString = ActionString & " for conductors with NodeI/J=" & FromRange(ActionIndex)
                  ActionString = ActionString & " and NodeJ/I=" & ToRange(ActionIndex)
                  SessionTextStream.WriteLine("  Action=" & ActionString)
               End If
            Next
            SessionTextStream.WriteLine("  CondNoWidth=" & CondNoWidth)
            SessionTextStream.WriteLine("  NodeIWidth=" & NodeIWidth)
            SessionTextStream.WriteLine("  NodeJWidth=" & NodeJWidth)
            SessionTextStream.WriteLine("  CondValWidth=" & CondValWidth)
            SessionTextStream.WriteLine("  OutputOnlyConductorData=" & OutputOnlyConductorData.ToString)
            SessionTextStream.WriteLine("  CommentNodeHeader=" & CommentNodeHeader.ToString)
            SessionTextStream.WriteLine("  CommentCondHeader=" & CommentCondHeader.ToString)
            ' The blank line has no "=", which is what makes ReadFromSession stop at the end of
            ' this block.
            SessionTextStream.WriteLine("")
         End Sub
         ''' <summary>
         ''' Reads Name=Value lines until the stream ends or a line has no "=", such as the blank
         ''' line that closes a block; that closing line is consumed. Any runtime error jumps to the
         ''' handler, which ends reading of the block.
         ''' </summary>
         Public Sub ReadFromSession(ByRef SessionTextStream As StreamReaderPlus)
            Dim ReadString, ParameterName, ParameterValueString, ActionString As String
            Dim TempActionString As String
            On Error GoTo ErrorHandler
            Do
               ReadString = SessionTextStream.ReadLine
               If IsNothing(ReadString) Then
                  Exit Sub
               End If
               If ReadString.IndexOf("=") = -1 Then
                  Exit Sub
               End If
               ' The name is the trimmed text before the first "=". The value is everything after
               ' that "=", untrimmed, so "  SheetName=X" gives name "SheetName" and value "X", and
               ' any later "=" characters stay in the value.
               ParameterName = Trim(ReadString.Substring(0, ReadString.IndexOf("=")))
               If ReadString Like "*=" Then
                  ParameterValueString = ""
               Else
                  ParameterValueString = ReadString.Substring(ReadString.IndexOf("=") + 1)
               End If

               Select Case ParameterName
                  Case "SheetName"
                     SheetName = ParameterValueString
                  Case "InputRadkFile"
                     InputRadkFile = ParameterValueString
                  Case "OutputRadkFile"
                     OutputRadkFile = ParameterValueString
                  Case "CondNoWidth"
                     ' Non-numeric text falls back to 20 instead of raising an error.
                     CondNoWidth = If(IsNumericPlus(ParameterValueString), CLng(ParameterValueString), 20L)
                  Case "NodeIWidth"
                     NodeIWidth = If(IsNumericPlus(ParameterValueString), CLng(ParameterValueString), 20L)
                  Case "NodeJWidth"
                     NodeJWidth = If(IsNumericPlus(ParameterValueString), CLng(ParameterValueString), 20L)
                  Case "CondValWidth"
                     CondValWidth = If(IsNumericPlus(ParameterValueString), CLng(ParameterValueString), 20L)
                  Case "Action"
                     ' Each Action line adds one slot to all four arrays, keeping them the same
                     ' length; the new action is always at the upper bound.
                     ReDim Preserve Action(Action.GetUpperBound(0) + 1)
                     ReDim Preserve ToRange(ToRange.GetUpperBound(0) + 1)
                     ReDim Preserve FromRange(FromRange.GetUpperBound(0) + 1)
                     ReDim Preserve Value(Value.GetUpperBound(0) + 1)
                     ActionString = ParameterValueString
                     If ActionString Like "COMMENT OUT *" Then
                        Action(Action.GetUpperBound(0)) = RadkManipulationActions.Comment
                     ElseIf ActionString Like "DELETE *" Then
                        Action(Action.GetUpperBound(0)) = RadkManipulationActions.Delete
                     ElseIf ActionString Like "LIST TO FILE *" Then
                        Action(Action.GetUpperBound(0)) = RadkManipulationActions.ListToFile
                        ' Each offset is one less than its prefix length, and Trim removes the
                        ' leftover space. The value is the text before "for conductors", minus the
                        ' separating space. For "LIST TO FILE out.txt for conductors with
                        ' NodeI/J=* and NodeJ/I=*", the stripped text starts "out.txt for";
                        ' IndexOf gives 8 and Substring(0, 7) yields "out.txt".
                        ActionString = ActionString.Substring(12).Trim
                        Value(Action.GetUpperBound(0)) = ActionString.Substring(0, ActionString.IndexOf("for conductors") - 1).Trim
                     ElseIf ActionString Like "LIST TO EXCEL *" Then
                        Action(Action.GetUpperBound(0)) = RadkManipulationActions.ListToExcel
                        ' "LIST TO EXCEL " is 14 characters, so Substring(13) plus Trim leaves the
                        ' value first.
                        ActionString = ActionString.Substring(13).Trim
                        Value(Action.GetUpperBound(0)) = ActionString.Substring(0, ActionString.IndexOf("for conductors") - 1).Trim
                     ElseIf ActionString Like "REMOVE SUBMODEL *" Then
                        Action(Action.GetUpperBound(0)) = RadkManipulationActions.RemoveSubmodel
                     ElseIf ActionString Like "RENUMBER STARTING WITH *" Then
                        Action(Action.GetUpperBound(0)) = RadkManipulationActions.Renumber
                        ' "RENUMBER STARTING WITH " is 23 characters; the value left in front is
                        ' the starting number.
                        ActionString = ActionString.Substring(22).Trim
                        Value(Action.GetUpperBound(0)) = ActionString.Substring(0, ActionString.IndexOf("for conductors") - 1).Trim
                     ElseIf ActionString Like "SCALE BY *" Then
                        Action(Action.GetUpperBound(0)) = RadkManipulationActions.Scale
                        ' "SCALE BY " is 9 characters; the value left in front is the scale
                        ' factor.
                        ActionString = ActionString.Substring(8).Trim
                        Value(Action.GetUpperBound(0)) = ActionString.Substring(0, ActionString.IndexOf("for conductors") - 1).Trim
                     ElseIf ActionString Like "SUM *" Then
                        Action(Action.GetUpperBound(0)) = RadkManipulationActions.Sum
                     End If
                     ' IndexOf + 4 skips "I/J=". FromRange runs up to the next space, and ToRange
                     ' is everything after "J/I=". For "...NodeI/J=10-20 and NodeJ/I=*" this gives
                     ' "10-20" and "*", so a FromRange cannot contain spaces.
                     TempActionString = ActionString.Substring(ActionString.IndexOf("I/J") + 4).Trim
                     FromRange(Action.GetUpperBound(0)) = TempActionString.Substring(0, TempActionString.IndexOf(" ")).Trim
                     TempActionString = ActionString.Substring(ActionString.IndexOf("J/I") + 4).Trim
                     ToRange(Action.GetUpperBound(0)) = TempActionString
                  Case "OutputOnlyConductorData"
                     ' Accepts the "True"/"False" text that ToString writes; other text raises an
                     ' error and goes to the handler.
                     OutputOnlyConductorData = CType(ParameterValueString, Boolean)
                  Case "CommentNodeHeader"
                     CommentNodeHeader = CType(ParameterValueString, Boolean)
                  Case "CommentCondHeader"
                     CommentCondHeader = CType(ParameterValueString, Boolean)
                  ' An unknown name only shows a message; reading continues with the next line.
                  Case Else
                     MsgBox("Unknown parameter " & ParameterName & " found.")
               End Select
            Loop

            Exit Sub

ErrorHandler:
            ' Reports the last line read and the error description. Fields already set from
            ' earlier lines keep their values.
            MsgBox("Error occurred in tarpRadkManipulation.ReadFromSession" & vbCrLf & "Last line read was " & ReadString & vbCrLf & Err.Description & vbCrLf & "Please contact CalteBex at support@vendor.example")
         End Sub
         Public Sub Properties()

         End Sub
         ''' <summary>
         ''' Copies the sheet name, widths and flags into a new instance. The file names and action
         ''' arrays are not copied, so the result keeps the constructor's empty file names and
         ''' single-slot arrays.
         ''' </summary>
         Public Function Clone() As tarpRadkManipulationCollection.tarpRadkManipulation
            Dim Result As New tarpRadkManipulationCollection.tarpRadkManipulation
            With Result
               .SheetName = SheetName
               .CondNoWidth = CondNoWidth
               .NodeIWidth = NodeIWidth
               .NodeJWidth = NodeJWidth
               .CondValWidth = CondValWidth
               .OutputOnlyConductorData = OutputOnlyConductorData
               .CommentCondHeader = CommentCondHeader
               .CommentNodeHeader = CommentNodeHeader
            End With
            Return Result
         End Function
#End Region
      End Class
   End Class
   Partial Public Class tarpRadkCompareCollection
      Inherits CollectionBase
      ''' <summary>
      ''' When TarpPro is False this returns without adding anything. The name must not already be
      ''' used by a data set, plot, table, graphical table or compare; the first clash shows a
      ''' message and stops the add.
      ''' </summary>
      Public Sub Add(ByVal SheetName As String)
         Dim Index As Integer
         Dim NewRadkCompare As tarpRadkCompareCollection.tarpRadkCompare
         If TarpPro = False Then Exit Sub
         For Index = 0 To tarpDataSets.Count - 1
            If tarpDataSets(Index).SheetName = SheetName Then
               MsgBox(SheetName & " is already defined as a DataSet")
               Exit Sub
            End If
         Next
         For Index = 0 To tarpPlots.Count - 1
            If tarpPlots(Index).SheetName = SheetName Then
               MsgBox(SheetName & " is already defined as a Plot")
               Exit Sub
            End If
         Next
         For Index = 0 To tarpTables.Count - 1
            If tarpTables(Index).SheetName = SheetName Then
               MsgBox(SheetName & " is already defined as a Table")
               Exit Sub
            End If
         Next
         For Index = 0 To tarpGraphicalTables.Count - 1
            If tarpGraphicalTables(Index).SheetName = SheetName Then
               MsgBox(SheetName & " is already defined as a GraphicalTable")
               Exit Sub
            End If
         Next
         For Index = 0 To tarpRadkCompares.Count - 1
            If tarpRadkCompares(Index).SheetName = SheetName Then
               MsgBox(SheetName & " is already defined as a RadkCompare")
               Exit Sub
            End If
         Next
         NewRadkCompare = New tarpRadkCompareCollection.tarpRadkCompare
         NewRadkCompare.SheetName = SheetName
         List.Add(NewRadkCompare)
         ' The tree node is added under the "RadkCompares" node. The next line finds it again by
         ' name and expands its parent so it is visible, which relies on sheet names being unique.
         tarpSession.GetNodeFromName("RadkCompares").Nodes.Add(SheetName)
         tarpSession.GetNodeFromName(SheetName).Parent.Expand()
      End Sub
      Public Sub Remove(ByVal SheetName As String)
         Dim Index As Integer
         Dim IndexToRemove As Integer
         ' The first match sets IndexToRemove and leaves the loop early; without a match, the loop
         ' leaves Index equal to Count, which is the not-found test below.
         For Index = 0 To Me.Count - 1
            If Me(Index).SheetName = SheetName Then
               IndexToRemove = Index
               Exit For
            End If
         Next
         If Index = Me.Count Then
            MsgBox(SheetName & " is not defined as a RadkCompare")
            Exit Sub
         End If
         If IndexToRemove > (Me.Count - 1) Or IndexToRemove < 0 Then
            MessageBox.Show("Invalid Index")
            Exit Sub
         End If
         ' The tree node is removed by name before the list entry is removed by index.
         TreeViewControl.Nodes.Remove(GetNodeFromName(SheetName))
         List.RemoveAt(IndexToRemove)
      End Sub
      Default Public ReadOnly Property Item(ByVal index As Integer) As tarpRadkCompare
         Get
            ' No bounds check here; an index outside 0 to Count - 1 raises the underlying list's
            ' out-of-range error.
            Return CType(List(index), tarpRadkCompare)
         End Get
      End Property
      ''' <summary>
      ''' Same lookup rule as the manipulation collection: first match wins, and a miss shows a
      ''' message and returns a new object that is not stored.
      ''' </summary>
      Default Public ReadOnly Property Item(ByVal SheetName As String) As tarpRadkCompare
         Get
            Dim IndexLoop As Integer

            For IndexLoop = 0 To Count - 1
               If CType(List(IndexLoop), tarpRadkCompare).SheetName = SheetName Then
                  Return CType(List(IndexLoop), tarpRadkCompare)
               End If
            Next
            MsgBox("RadkCompare " & SheetName & " not found..")
            Return New tarpRadkCompare
         End Get
      End Property
      Partial Public Class tarpRadkCompare
#Region " Variable Declarations "
         Public SheetName, RadkFilenameA, RadkFilenameB As String
#End Region
#Region " Subroutines "
         ''' <summary>
         ''' Copies the sheet name, both file names, the three allowable-delta limits, MinimumRadk
         ''' and SortBy into a new instance.
         ''' </summary>
         Public Function Clone(Optional ByVal CloneData As Boolean = True) As tarpRadkCompareCollection.tarpRadkCompare
            Dim Result As New tarpRadkCompareCollection.tarpRadkCompare

            With Result
               .SheetName = SheetName
               .RadkFilenameA = RadkFilenameA
               .RadkFilenameB = RadkFilenameB
               .AllowableDelta = AllowableDelta
               .AllowablePercentDelta = AllowablePercentDelta
               .AllowableDeltaTimesPercentDelta = AllowableDeltaTimesPercentDelta
               .MinimumRadk = MinimumRadk
               .SortBy = SortBy
            End With
            Return Result
         End Function

#End Region
      End Class
   End Class
End Class
