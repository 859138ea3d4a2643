' Keeps a list of Excel table definitions that are found by sheet name, and saves or restores each
' one as a block of key=value text lines in a session file. Each tarpTable holds formatting flags,
' a numeric format string and parallel string arrays whose data runs from slot 1, with slot 0 left
' unused; the constructor gives every array one slot and builds a sorted color name table.
' WriteToSession emits a "[Table]" header, one line per list or setting and a closing blank line.
' ReadFromSession consumes the lines after such a header until it meets a line without "=" or the
' end of the stream. On reading, the first Parameter, SourceSheet or Conditional line fixes the
' entry count for the others, and the Conditional arrays are sized from SourceSheets, so
' SourceSheet must come before the Conditional lines, as the writer orders them.
Option Strict Off
Imports VB = Microsoft.VisualBasic
Imports System.IO
Partial Public Class tarpSession
    Inherits System.Windows.Forms.Control
    Partial Public Class tarpTableCollection
        Inherits CollectionBase
        ''' <summary>
        ''' Searches the list from the front and returns the first table whose SheetName equals the
        ''' key, so with duplicate names the earlier one wins. On a miss it shows a message box and
        ''' returns a new default table that is not added to the collection, so changes made through
        ''' that result are lost. A caller can spot a miss because the returned table's SheetName is
        ''' Nothing.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal SheetName As String) As tarpTable
            Get
                Dim i As Integer
                For i = 0 To Me.Count - 1
                    If DirectCast(List(i), tarpTable).SheetName = SheetName Then
                        Return List(i)
                    End If
                Next
                MsgBox("Table " & SheetName & " not found..")
                Return New tarpTable
            End Get
        End Property
        ''' <summary>
        ''' One table definition. New sets every array field to a one-slot array, and Clone,
        ''' CopyFrom and WriteToSession rely on none of them being Nothing when they read bounds.
        ''' </summary>
        Public Class tarpTable
            Public SheetName As String  'Name of Excel Sheet
            ''' <summary>
            ''' These five flags round-trip through the single Options line as comma-separated
            ''' tokens, while NumericFormat has its own line.
            ''' </summary>
            Public ConditionalsAreBold As Boolean
            Public FormatBorders As Boolean
            Public SheetsOnTop As Boolean
            Public RepeatHeaders As Boolean
            Public GroupSubHeadingsAtLeft As Boolean
            Public NumericFormat As String
            ''' <summary>
            ''' Node numbers for the table. WriteToSession writes slots 1 to the upper bound, so
            ''' anything in slot 0 is not saved.
            ''' </summary>
            Public NodeNos() As String
            ''' <summary>
            ''' Parameters, SourceSheets and the three Conditional arrays run in parallel by slot,
            ''' with data in slots 1 to N. WriteToSession walks them all up to the upper bound of
            ''' SourceSheets, so each of the others needs at least that many slots.
            ''' </summary>
            Public Parameters() As String
            Public SourceSheets() As String
            Public Conditional1() As String
            Public Conditional2() As String
            Public Conditional3() As String
            ''' <summary>
            ''' When True, WriteToSession and ReadFromSession show timestamped checkpoint message
            ''' boxes. Clone and CopyFrom do not carry this field over.
            ''' </summary>
            Public DebugTable As Boolean = False
            ''' <summary>
            ''' Color table of name and color index strings, replaced by a 41 by 2 array when
            ''' MakeXLMnemonics runs during construction.
            ''' </summary>
            Private xlColors(,) As String = New String(0, 0) {}
            ''' <summary>
            ''' Returns a deep copy: the scalar settings and every element of the six arrays go into
            ''' a freshly constructed table, so editing the clone's arrays leaves this one
            ''' untouched. The new table runs New, so it builds its own color table and keeps a
            ''' DebugTable of False.
            ''' </summary>
            Public Function Clone() As tarpTable
                Clone = New tarpTable
                With Clone
                    .SheetName = SheetName
                    .ConditionalsAreBold = ConditionalsAreBold
                    .FormatBorders = FormatBorders
                    .SheetsOnTop = SheetsOnTop
                    .RepeatHeaders = RepeatHeaders
                    .NumericFormat = NumericFormat
                    .GroupSubHeadingsAtLeft = GroupSubHeadingsAtLeft
                    ' Sizing to the source's upper bound keeps the same slot layout, including the
                    ' unused slot 0.
                    ReDim .NodeNos(NodeNos.GetUpperBound(0))
                    Dim j As Integer
                    For j = 0 To NodeNos.GetUpperBound(0)
                        .NodeNos(j) = NodeNos(j)
                    Next
                    ReDim .Parameters(Parameters.GetUpperBound(0))
                    For j = 0 To Parameters.GetUpperBound(0)
                        .Parameters(j) = Parameters(j)
                    Next
                    ReDim .SourceSheets(SourceSheets.GetUpperBound(0))
                    For j = 0 To SourceSheets.GetUpperBound(0)
                        .SourceSheets(j) = SourceSheets(j)
                    Next
                    ReDim .Conditional1(Conditional1.GetUpperBound(0))
                    For j = 0 To Conditional1.GetUpperBound(0)
                        .Conditional1(j) = Conditional1(j)
                    Next
                    ReDim .Conditional2(Conditional2.GetUpperBound(0))
                    For j = 0 To Conditional2.GetUpperBound(0)
                        .Conditional2(j) = Conditional2(j)
                    Next
                    ReDim .Conditional3(Conditional3.GetUpperBound(0))
                    For j = 0 To Conditional3.GetUpperBound(0)
                        .Conditional3(j) = Conditional3(j)
                    Next
                End With
            End Function
            ''' <summary>
            ''' Overwrites this table's settings and arrays with copies from Base. With CopyData
            ''' False the current NodeNos stay, while everything else, SheetName included, comes
            ''' from Base. The result pairs Base's layout with this table's own node list. Each
            ''' array in Base must be non-Nothing, which New ensures.
            ''' </summary>
            Public Sub CopyFrom(ByVal Base As tarpTable, Optional ByVal CopyData As Boolean = True)
                With Base
                    SheetName = .SheetName
                    ConditionalsAreBold = .ConditionalsAreBold
                    FormatBorders = .FormatBorders
                    SheetsOnTop = .SheetsOnTop
                    RepeatHeaders = .RepeatHeaders
                    NumericFormat = .NumericFormat
                    GroupSubHeadingsAtLeft = .GroupSubHeadingsAtLeft
                    Dim j As Integer
                    If CopyData Then
                        ReDim NodeNos(.NodeNos.GetUpperBound(0))
                        For j = 0 To .NodeNos.GetUpperBound(0)
                            NodeNos(j) = .NodeNos(j)
                        Next
                    End If
                    ' Unlike NodeNos, the parameter, source sheet and conditional arrays are
                    ' replaced whatever CopyData is.
                    ReDim Parameters(.Parameters.GetUpperBound(0))
                    For j = 0 To .Parameters.GetUpperBound(0)
                        Parameters(j) = .Parameters(j)
                    Next
                    ReDim SourceSheets(.SourceSheets.GetUpperBound(0))
                    For j = 0 To .SourceSheets.GetUpperBound(0)
                        SourceSheets(j) = .SourceSheets(j)
                    Next
                    ReDim Conditional1(.Conditional1.GetUpperBound(0))
                    For j = 0 To .Conditional1.GetUpperBound(0)
                        Conditional1(j) = .Conditional1(j)
                    Next
                    ReDim Conditional2(.Conditional2.GetUpperBound(0))
                    For j = 0 To .Conditional2.GetUpperBound(0)
                        Conditional2(j) = .Conditional2(j)
                    Next
                    ReDim Conditional3(.Conditional3.GetUpperBound(0))
                    For j = 0 To .Conditional3.GetUpperBound(0)
                        Conditional3(j) = .Conditional3(j)
                    Next
                End With
            End Sub
            Public Sub Properties()
            End Sub
            ''' <summary>
            ''' Writes this table as a "[Table]" block that ReadFromSession can parse. The lines are
            ''' SheetName, Nodes, SourceSheet, Parameter, the three Conditional lines, Options and
            ''' NumericFormat, then a blank line. The blank line has no "=", which is what stops
            ''' ReadFromSession at the end of the block.
            ''' </summary>
            Public Sub WriteToSession(ByRef SessionTextStream As System.IO.StreamWriter)
                Dim Checkpoint As String
                ' The "hh" pattern gives a 12-hour hour, so checkpoint times carry no AM or PM
                ' marker.
                Checkpoint = VB.Format(VB.Now, "hh:mm:ss") & ": Writing Table to Session"
                If DebugTable Then MsgBox(Checkpoint)
                SessionTextStream.WriteLine("[Table]")
                SessionTextStream.WriteLine("  SheetName= " & SheetName)
                Dim TableNodeList As String = "  Nodes= "
                Dim j As Integer
                ' Slots start at 1 and the first entry gets no separator. With the one-slot array
                ' from New the loop does not run, and the line is just "  Nodes= ".
                For j = 1 To UBound(NodeNos)
                    If Not j = 1 Then
                        TableNodeList = TableNodeList & "," & NodeNos(j)
                    Else
                        TableNodeList = TableNodeList & NodeNos(j)
                    End If
                Next
                SessionTextStream.WriteLine(TableNodeList)
                Dim TableSheetList As String = "  SourceSheet= "
                Dim TableParameterList As String = "  Parameter= "
                Dim TableConditional1List As String = "  Conditional 1= "
                Dim TableConditional2List As String = "  Conditional 2= "
                Dim TableConditional3List As String = "  Conditional 3= "
                ' SourceSheets sets the count for all five parallel lists. Sheets are joined with
                ' "/" and the rest with ","; for example, sheets A and B with parameters P1 and P2
                ' give "  SourceSheet= A/B" and "  Parameter= P1,P2".
                For j = 1 To UBound(SourceSheets)
                    If Not j = 1 Then
                        TableSheetList = TableSheetList & "/" & SourceSheets(j)
                        TableParameterList = TableParameterList & "," & Parameters(j)
                        TableConditional1List = TableConditional1List & "," & Conditional1(j)
                        TableConditional2List = TableConditional2List & "," & Conditional2(j)
                        TableConditional3List = TableConditional3List & "," & Conditional3(j)
                    Else
                        TableSheetList = TableSheetList & SourceSheets(j)
                        TableParameterList = TableParameterList & Parameters(j)
                        TableConditional1List = TableConditional1List & Conditional1(j)
                        TableConditional2List = TableConditional2List & Conditional2(j)
                        TableConditional3List = TableConditional3List & Conditional3(j)
                    End If
                Next
                SessionTextStream.WriteLine(TableSheetList)
                SessionTextStream.WriteLine(TableParameterList)
                SessionTextStream.WriteLine(TableConditional1List)
                SessionTextStream.WriteLine(TableConditional2List)
                SessionTextStream.WriteLine(TableConditional3List)
                ' TableNodeList is reused from here on to build the Options line.
                TableNodeList = "  Options= "
                TableNodeList = TableNodeList & IIf(ConditionalsAreBold, "BoldConditionals,", "")
                TableNodeList = TableNodeList & IIf(SheetsOnTop, "SheetsOnTop,", "")
                TableNodeList = TableNodeList & IIf(FormatBorders, "FormatBorders,", "")
                TableNodeList = TableNodeList & IIf(RepeatHeaders, "RepeatHeaders,", "")
                TableNodeList = TableNodeList & IIf(GroupSubHeadingsAtLeft, "GroupSubHeadingsAtLeft,", "")
                ' Each set flag adds its name plus a comma, and the trailing comma is then
                ' dropped. For example, the constructor defaults give "  Options=
                ' BoldConditionals,SheetsOnTop,FormatBorders,RepeatHeaders". With no flag set the
                ' line ends in a space, not a comma, and stays "  Options= ".
                If TableNodeList Like "*," Then TableNodeList = VB.Mid(TableNodeList, 1, VB.Len(TableNodeList) - 1)
                SessionTextStream.WriteLine(TableNodeList)
                ' No space follows the "=" on this line, unlike the others. ReadFromSession trims
                ' values, so both forms read back the same.
                SessionTextStream.WriteLine("  NumericFormat=" & NumericFormat)
                SessionTextStream.WriteLine("")
                Checkpoint = VB.Format(VB.Now, "hh:mm:ss") & ": Table written to Session"
                If DebugTable Then MsgBox(Checkpoint)
            End Sub
            ''' <summary>
            ''' Reads key=value lines from the current stream position and sets the matching fields.
            ''' The "[Table]" header must already have been read, since that line has no "=" and
            ''' would end the read at once. Keys and values are trimmed, so "  SheetName= X" gives
            ''' key SheetName and value X. Any runtime error jumps to the handler at the end, and
            ''' fields set before it stay in place.
            ''' </summary>
            Public Sub ReadFromSession(ByRef SessionTextStream As StreamReaderPlus)
                On Error GoTo errorhandler
                Dim SessionSourceLine As String
                Dim Checkpoint As String
                Checkpoint = VB.Format(VB.Now, "hh:mm:ss") & ": Reading Table from Session"
                If DebugTable Then MsgBox(Checkpoint)
                'Temporaries
                Dim numParameters As Integer = 0
                ' numSheets receives the counts parsed from the Nodes line and from list lines
                ' after the first. numParameters holds the count from the first Parameter,
                ' SourceSheet or Conditional line and sizes those arrays.
                Dim numSheets As Integer = 0
                Dim j As Integer
                Dim parseResult() As String
                Dim Key As String
                Dim Value As String
                Do
                    SessionSourceLine = SessionTextStream.ReadLine
                    ' End of stream ends the loop normally, so the closing checkpoint still runs.
                    If IsNothing(SessionSourceLine) Then Exit Do
                    ' A line without "=" ends the table, for example the blank line WriteToSession
                    ' writes after NumericFormat. That line has already been consumed from the
                    ' stream, and returning here skips the closing checkpoint.
                    If SessionSourceLine.IndexOf("=") = -1 Then Exit Sub
                    Key = SessionSourceLine.Substring(0, SessionSourceLine.IndexOf("=")).Trim
                    ' A line ending in "=", such as "  Nodes= " once trimmed, gives an empty
                    ' value. Otherwise everything after the first "=" is kept, so a value may
                    ' itself contain "=".
                    If SessionSourceLine.Trim Like "*=" Then
                        Value = ""
                    Else
                        Value = SessionSourceLine.Substring(SessionSourceLine.IndexOf("=") + 1).Trim
                    End If
                    Select Case Key
                        Case "SheetName" : SheetName = Value
                        Case "Nodes"
                            ' An empty value is passed on as is, leaving NodeNos with slot 0 only.
                            If Value <> "" AndAlso Not Value.StartsWith(",") Then Value = "," & Value
                            ' Nodes are copied from parseResult slot 0 upward, while the other
                            ' lists copy into slot j + 1. The added leading comma is therefore
                            ' what lines the parsed nodes up with the 1-based slots WriteToSession
                            ' writes.
                            parseResult = ParseString(Value, ",", numSheets, True)
                            If numSheets = 0 Then
                                ReDim NodeNos(0) ' (0 To 0)
                            Else
                                ReDim NodeNos(0 To numSheets - 1)
                            End If
                            For j = 0 To numSheets - 1
                                NodeNos(j) = parseResult(j)
                            Next
                        Case "Parameter"
                            ' Only the first list line sets numParameters. Later lines parse into
                            ' numSheets, so their arrays are still sized by that first count and
                            ' any extra entries are not copied.
                            If numParameters = 0 Then
                                parseResult = ParseString(Value, ",", numParameters, True)
                            Else
                                parseResult = ParseString(Value, ",", numSheets, True)
                            End If
                            ' A blank first entry means an empty list, so the count drops to zero
                            ' and only slot 0 remains. Zeroing also lets the next list line set
                            ' the count afresh.
                            If parseResult(0).Trim = "" Then numParameters = 0
                            ' ReDim discards earlier contents, so a repeated Parameter key
                            ' replaces the previous list.
                            ReDim Parameters(0 To numParameters)
                            For j = 0 To numParameters - 1
                                Parameters(j + 1) = parseResult(j)
                            Next
                        Case "SourceSheet"
                            ' A value without "/" is split on commas instead, so a single sheet
                            ' name or a comma-separated list is also accepted.
                            If Value.IndexOf("/") = -1 Then
                                If numParameters = 0 Then
                                    parseResult = ParseString(Value, ",", numParameters, True)
                                Else
                                    parseResult = ParseString(Value, ",", numSheets, True)
                                End If
                            Else
                                If numParameters = 0 Then
                                    parseResult = ParseString(Value, "/", numParameters, True)
                                Else
                                    parseResult = ParseString(Value, "/", numSheets, True)
                                End If
                            End If
                            If parseResult(0).Trim = "" Then numParameters = 0
                            ' SourceSheets gets slots 0 to the count, and its upper bound then
                            ' sizes all three Conditional arrays.
                            ReDim SourceSheets(0 To numParameters)
                            For j = 0 To numParameters - 1
                                SourceSheets(j + 1) = parseResult(j)
                            Next
                        Case "Conditional 1"
                            If numParameters = 0 Then
                                parseResult = ParseString(Value, ",", numParameters, True)
                            Else
                                parseResult = ParseString(Value, ",", numSheets, True)
                            End If
                            ' Conditionals may hold blank entries for some sheets, so the count is
                            ' zeroed only when it is 1 and that single entry is blank. Sizing and
                            ' the copy loop follow SourceSheets' upper bound, not numParameters.
                            ' With two source sheets, slots 1 and 2 are filled from the first two
                            ' parsed entries even when the count here came out different.
                            If parseResult(0).Trim = "" And numParameters = 1 Then numParameters = 0
                            ReDim Conditional1(0 To SourceSheets.GetUpperBound(0))
                            For j = 0 To SourceSheets.GetUpperBound(0) - 1
                                Conditional1(j + 1) = parseResult(j)
                            Next
                        Case "Conditional 2"
                            If numParameters = 0 Then
                                parseResult = ParseString(Value, ",", numParameters, True)
                            Else
                                parseResult = ParseString(Value, ",", numSheets, True)
                            End If
                            If parseResult(0).Trim = "" And numParameters = 1 Then numParameters = 0
                            ' Same rule as Conditional 1: the slots match SourceSheets, whatever
                            ' count this line parsed.
                            ReDim Conditional2(0 To SourceSheets.GetUpperBound(0))
                            For j = 0 To SourceSheets.GetUpperBound(0) - 1
                                Conditional2(j + 1) = parseResult(j)
                            Next
                        Case "Conditional 3"
                            If numParameters = 0 Then
                                parseResult = ParseString(Value, ",", numParameters, True)
                            Else
                                parseResult = ParseString(Value, ",", numSheets, True)
                            End If
                            If parseResult(0).Trim = "" And numParameters = 1 Then numParameters = 0
                            ' Same rule again, so all three Conditional arrays end up with the
                            ' same slot range as SourceSheets.
                            ReDim Conditional3(0 To SourceSheets.GetUpperBound(0))
                            For j = 0 To SourceSheets.GetUpperBound(0) - 1
                                Conditional3(j + 1) = parseResult(j)
                            Next
                        Case "Options"
                            ' Each flag follows whether its token appears anywhere in the value,
                            ' so token order does not matter. A missing token clears the flag
                            ' instead of keeping the constructor default.
                            If InStr(1, Value, "BoldConditionals") Then
                                ConditionalsAreBold = True
                            Else
                                ConditionalsAreBold = False
                            End If
                            If InStr(1, Value, "SheetsOnTop") Then
                                SheetsOnTop = True
                            Else
                                SheetsOnTop = False
                            End If
                            If InStr(1, Value, "FormatBorders") Then
                                FormatBorders = True
                            Else
                                FormatBorders = False
                            End If
                            If InStr(1, Value, "RepeatHeaders") Then
                                RepeatHeaders = True
                            Else
                                RepeatHeaders = False
                            End If
                            If InStr(1, Value, "GroupSubHeadingsAtLeft") Then
                                GroupSubHeadingsAtLeft = True
                            Else
                                GroupSubHeadingsAtLeft = False
                            End If
                        Case "NumericFormat" : NumericFormat = Value
                        Case Else
                            ' Any other key only raises a message, and reading carries on with the
                            ' next line.
                            MsgBox("Unknown parameter " & Key & " found.")
                    End Select
                Loop Until IsNothing(SessionSourceLine)
                Checkpoint = VB.Format(VB.Now, "hh:mm:ss") & ": Table Read from Session"
                If DebugTable Then MsgBox(Checkpoint)
                Exit Sub
' Reached on any runtime error during the read. The message reports the last checkpoint and the
' last line read, and the table keeps whatever was parsed before the failure.
errorhandler:
                MsgBox("Error in tarpTable.ReadFromSession." & vbCrLf & _
                  "Last known checkpoint was " & Checkpoint & vbCrLf & _
                  "Last line read was " & SessionSourceLine & vbCrLf & _
                  Err.Description & vbCrLf & _
                  "at line number " & Err.Erl & vbCrLf & _
                  "Please contact Product Support at support@vendor.example")
            End Sub
            ''' <summary>
            ''' Called from New, so each table builds and sorts its own copy of the color table.
            ''' </summary>
            Private Sub MakeXLMnemonics()

                '(abstract)  Prepares color name/numbers for use in the application

                '  Syntax

                '	Call MakeXLMnemonics()

                '  Parameters

                'No parameters can be passed to this procedure

                '  Description

                'This procedure sizes the two-dimensional array xlColors(0-40,0-1)
                'to hold one mnemonic string and one color index for Excel per row.
                'Each of the mnemonic strings is assigned to xlColors(n,0)
                'and each of the color values to xlColors(n,1).
                'The array is then sorted.

                '  Returns

                'No Value is returned by this procedure

                '***************************************************************
                ' Size the Array

                ReDim xlColors(40, 1)

                '*****************************************************************
                ' Put the name and color number in the matching fields of the array

                'Excel's name for black is 1.
                xlColors(0, 0) = "Black"
                xlColors(0, 1) = "1"
                'Excel's name for white is 2
                xlColors(1, 0) = "White"
                xlColors(1, 1) = "2"
                'Excel's name for Red is 3
                xlColors(2, 0) = "Red"
                xlColors(2, 1) = "3"
                'Excel's name for Bright Green is 4
                xlColors(3, 0) = "Bright Green"
                xlColors(3, 1) = "4"
                'Excel's name for Blue
                xlColors(4, 0) = "Blue"
                xlColors(4, 1) = "5"
                'Excel's name for Yellow
                xlColors(5, 0) = "Yellow"
                xlColors(5, 1) = "6"
                'Excel's name for Pink
                xlColors(6, 0) = "Pink"
                xlColors(6, 1) = "7"
                'Excel's name for Turquoise
                xlColors(7, 0) = "Turquoise"
                xlColors(7, 1) = "8"
                'Excel's name for Dark Red
                xlColors(8, 0) = "Dark Red"
                xlColors(8, 1) = "9"
                'Excel's name for Green
                xlColors(9, 0) = "Green"
                xlColors(9, 1) = "10"
                'Excel's name for Dark Blue
                xlColors(10, 0) = "Dark Blue"
                xlColors(10, 1) = "11"
                'Excel's name for Dark Yellow
                xlColors(11, 0) = "Dark Yellow"
                xlColors(11, 1) = "12"
                'Excel's name for Violet
                xlColors(12, 0) = "Violet"
                xlColors(12, 1) = "13"
                'Excel's name for Teal
                xlColors(13, 0) = "Teal"
                xlColors(13, 1) = "14"
                'Excel's name for Gray 25
                xlColors(14, 0) = "Gray 25"
                xlColors(14, 1) = "15"
                'Excel's name for Gray 50
                xlColors(15, 0) = "Gray 50"
                xlColors(15, 1) = "16"
                'Excel's name for sky blue
                xlColors(16, 0) = "Sky Blue"
                ' Palette numbers jump from 16 to 33 here and later skip 48, so a row's position
                ' does not give its color index. Lookups must use the stored index string.
                xlColors(16, 1) = "33"
                'Excel's name for Light Turquoise
                xlColors(17, 0) = "Light Turquoise"
                xlColors(17, 1) = "34"
                'Excel's name for color Light Green
                xlColors(18, 0) = "Light Green"
                xlColors(18, 1) = "35"
                'Excel's name for Light Yellow
                xlColors(19, 0) = "Light Yellow"
                xlColors(19, 1) = "36"
                'Excel's name for Pale Blue
                xlColors(20, 0) = "Pale Blue"
                xlColors(20, 1) = "37"
                'Excel's name for Rose
                xlColors(21, 0) = "Rose"
                xlColors(21, 1) = "38"
                'Excel's name for Lavender
                xlColors(22, 0) = "Lavender"
                xlColors(22, 1) = "39"
                'Excel's name for Tan
                xlColors(23, 0) = "Tan"
                xlColors(23, 1) = "40"
                'Excel's name for Light Blue
                xlColors(24, 0) = "Light Blue"
                xlColors(24, 1) = "41"
                'Excel's name for Aqua
                xlColors(25, 0) = "Aqua"
                xlColors(25, 1) = "42"
                'Excel's name for Lime
                xlColors(26, 0) = "Lime"
                xlColors(26, 1) = "43"
                'Excel's name for Gold
                xlColors(27, 0) = "Gold"
                xlColors(27, 1) = "44"
                'Excel's name for Light Orange
                xlColors(28, 0) = "Light Orange"
                xlColors(28, 1) = "45"
                'Excel's name for Orange
                xlColors(29, 0) = "Orange"
                xlColors(29, 1) = "46"
                'Excel's name for Blue Gray
                xlColors(30, 0) = "Blue Gray"
                xlColors(30, 1) = "47"
                'Excel's name for Dark Teal
                xlColors(31, 0) = "Dark Teal"
                xlColors(31, 1) = "49"
                'Excel's name for Sea Green
                xlColors(32, 0) = "Sea Green"
                xlColors(32, 1) = "50"
                'Excel's name for Dark Green
                xlColors(33, 0) = "Dark Green"
                xlColors(33, 1) = "51"
                'Excel's name for Olive Green
                xlColors(34, 0) = "Olive Green"
                xlColors(34, 1) = "52"
                'Excel's name for Brown
                xlColors(35, 0) = "Brown"
                xlColors(35, 1) = "53"
                'Excel's name for Plum
                xlColors(36, 0) = "Plum"
                xlColors(36, 1) = "54"
                'Excel's name for Indigo
                xlColors(37, 0) = "Indigo"
                xlColors(37, 1) = "55"
                'Excel's name for Gray 80
                xlColors(38, 0) = "Gray 80"
                xlColors(38, 1) = "56"

                xlColors(39, 0) = "None"
                xlColors(39, 1) = "-4142"

                '***************************************************************
                ' Add a default
                xlColors(40, 0) = "Default"
                ' Row 40 is the last row the ReDim allows and the upper bound the sort below
                ' covers. Adding a color means raising both bounds.
                xlColors(40, 1) = "-4105"

                '***************************************************************
                Common.QuickSort(xlColors, 0, 40, True, Common.CompareOptions.LongThenString, Nothing, Nothing, Nothing, Nothing, 0, True, "Unknown")


            End Sub
            ''' <summary>
            ''' Builds a table with one-slot arrays, so every list counts as empty and writes out as
            ''' an empty line. Bold conditionals, borders, repeated headers and sheets on top start
            ''' on, grouping at left starts off, and the numeric format is "0.0". SheetName is left
            ''' Nothing. The debug messages here follow the shared tarpPreference.DebugTable
            ''' setting, not this table's own DebugTable field.
            ''' </summary>
            Public Sub New()
                If tarpPreference.DebugTable <> 0 Then MsgBox("Creating TARP Tables")

                MakeXLMnemonics()

                ReDim NodeNos(0)
                ReDim Parameters(0)
                ReDim SourceSheets(0)
                ReDim Conditional1(0)
                ReDim Conditional2(0)
                ReDim Conditional3(0)
                ConditionalsAreBold = True
                FormatBorders = True
                RepeatHeaders = True
                SheetsOnTop = True
                GroupSubHeadingsAtLeft = False
                NumericFormat = "0.0"
                If tarpPreference.DebugTable <> 0 Then MsgBox("TARP Table Created")
            End Sub
        End Class

    End Class

    Partial Public Class tarpPlotCollection
        Inherits CollectionBase
    End Class
End Class
