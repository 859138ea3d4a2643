Imports real = System.Single

Imports System.IO
Imports System.Drawing.Font


Partial Module Common

    ''' <summary>
    ''' Searches one column of a sorted two-dimensional string array and returns the matching row
    ''' index, or -1. Rows are probed by a step that halves each time, and CompareValues is used
    ''' with the given CompareMethod. A search runs only when LookupIndexFor2D names a column.
    ''' </summary>
    Public Function BinarySearch(ByRef TestValue As String, ByRef LookupedArray As String(,), _
            Optional ByVal CompareMethod As CompareOptions = CompareOptions.LongThenString, _
            Optional ByRef LookupIndexFor2D As Int16 = -1) As Integer
    On Error GoTo ErrorHandler

        Dim ArraySize As Integer
        Dim ArraySizeModulus As Integer
        ArraySize = UBound(LookupedArray, 1)
        ArraySizeModulus = 1
        ' Doubles ArraySizeModulus until it exceeds the upper bound. For example, upper bound 5
        ' gives 1, 2, 4, 8 and stops at 8, while upper bound 0 leaves it at 1.
        Do Until ArraySize >= ArraySizeModulus = False
            ArraySizeModulus = ArraySizeModulus * 2
        Loop

        Dim low As Integer
        Dim high As Integer
        Dim middle As Integer
        Dim LookupedIndex As Integer
        Dim ValueFound As Boolean

        ArraySize = UBound(LookupedArray, 1)
        ' The search starts at half that power of two, with the same value as the first step. With
        ' 8, the first probe is row 4. With 1, CInt(0.5) rounds to 0 and the loop below never
        ' runs.
        high = CInt(ArraySizeModulus / 2)
        middle = CInt(ArraySizeModulus / 2)
        low = CInt(ArraySizeModulus / 2)
        ' Row 0 is tested on its own because the halving steps never land on it. From 4, a value
        ' that keeps being too high probes rows 4, 2 and 1, and then CInt(1/2) = 0 ends the loop
        ' with the step at 0.
        If LookupIndexFor2D <> -1 Then
            If LookupedArray(0, LookupIndexFor2D) = TestValue Then
                middle = 0
                ValueFound = True
                Return 0
            End If
        End If
        'Internal Values array values are verified earlier and therefore do not need to be checked
        Do Until low <= 0.25
            If LookupIndexFor2D <> -1 Then
                ' A probe past the last row moves down without comparing. For example, with upper
                ' bound 5, row 4 being too low gives row 6, which becomes row 5 with step 1.
                If middle > ArraySize Then
                    middle = middle - CInt(low / 2)
                    low = CInt(low / 2)
                    Continue Do
                End If
                ' A stored value below TestValue moves the probe up by half the step, and one
                ' above moves it down. The step is halved either way, so the search ends after
                ' about log2 of the size plus one probes.
                If CompareValues(LookupedArray(middle, LookupIndexFor2D), TestValue, "<", CompareMethod) Then
                    middle = middle + CInt(low / 2)
                    low = CInt(low / 2)
                ElseIf CompareValues(LookupedArray(middle, LookupIndexFor2D), TestValue, ">", CompareMethod) Then
                    middle = middle - CInt(low / 2)
                    low = CInt(low / 2)
                ElseIf CompareValues(LookupedArray(middle, LookupIndexFor2D), TestValue, "=", CompareMethod) Then
                    Return middle
                Else
                    ' Reached when CompareValues reports none of <, > or = for the pair.
                    Return -1
                End If
            Else
                ' Without a column index, setting low to 0 ends the loop, so the result is -1.
                low = 0
            End If
        Loop

        If ValueFound Then
            System.Diagnostics.Debugger.Break()
            Return LookupedIndex
        End If
        Return -1

' Any runtime error, such as a column index outside the array, shows a message box and returns -1
' instead of raising.
ErrorHandler:
    MsgBox("Error in BinarySearch" & vbNewLine & Err.Description & vbNewLine & "at line number " & Err.Erl _
    & vbNewLine & "Please contact Sample Vendor at support@vendor.example")
        Return -1

    End Function

    ''' <summary>
    ''' Returns the letter of each fixed drive, so "C:\" gives "C". A fixed buffer of 101 slots is
    ''' filled and then trimmed to the count found. No fixed drives gives an empty array.
    ''' </summary>
    Public Function GetDrivesList() As String()
        On Error GoTo ErrorHandler
        Dim tempStr As String()
        Dim i As Integer = 0
        ReDim tempStr(100)
        Dim FSO As New FSO2
        For Each drive As IO.DriveInfo In FSO.Drives
            With drive
                If .DriveType = IO.DriveType.Fixed Then
                    tempStr(i) = .Name.Substring(0, 1)
                    i += 1
                End If
            End With
        Next
        ReDim Preserve tempstr(i - 1)
        Return tempStr
' Any failure, including more than 101 fixed drives, shows a message and returns the single entry
' "C".
ErrorHandler:
        MsgBox("Error in GetDrivesList" & vbNewLine & Err.Description & vbNewLine & "at line number " & Err.Erl _
        & vbNewLine & "Please contact Sample Vendor at support@vendor.example")
        tempStr = New String() {"C"}
        Return tempStr
    End Function

    ''' <summary>
    ''' Reads the file line by line to its end and tracks an estimated percentage read against the
    ''' file size in bytes. It returns at once if the file does not exist.
    ''' </summary>
    Public Sub GenericRead(ByVal FileStr As String)
        Dim FS As New FSO2
        Dim PercentIncrement As Byte
        If Debugger.IsAttached Then Debugger.Break()
        If FS.FileExists(FileStr) = False Then Exit Sub
        Dim FileSize As Single = FS.GetFile(FileStr).Size 'Get Filesize in bytes
        Dim SR As StreamReaderPlus = OpenStreamReader(FileStr, True, True, True)
        Dim accumLength As Single = 0
        Dim StrInput As String
        Dim Percent2Show As Byte = 5
        Do While True
            StrInput = SR.ReadLine
            If IsNothing(StrInput) Then Exit Do
            ' The estimate counts characters, not bytes, and assumes a two-character line end. A
            ' 10-character line adds 12.
            accumLength = accumLength + StrInput.Length + 2 ' 2 Is for the Return ' Line Feed characters
            If CByte(accumLength / FileSize * 100) > Percent2Show Then Percent2Show += PercentIncrement
        Loop
        SR.Close()
        SR = Nothing
        FS = Nothing
    End Sub

    Public Sub FindFile(ByRef FileName As String, Optional ByVal FileDir As String = "")
        MsgBox("No longer used")
    End Sub
    ''' <summary>
    ''' Each character code is XORed with one value per key character and then with 1. Each value is
    ''' the key character's code minus the 1-based position, because ^ binds tighter than unary
    ''' minus and so -1 ^ Keylen is always -1. It is then wrapped into 1 to 128. For example, key
    ''' code 65 at position 3 gives 62, and at position 70 gives -5 + 128 = 123. Slot 0 of ByteArray
    ''' is unused.
    ''' </summary>
    Public Function EncryptStr(ByRef InputStr As String, ByRef Key As String) As String
        Dim TempVal As Integer
        Dim Keylen As Integer
        Dim Knumber As Int16
        Dim ByteArray(InputStr.Length) As Byte
        EncryptStr = ""
        For TempVal = 1 To InputStr.Length
            ByteArray(TempVal) = Asc(InputStr.Chars(TempVal - 1))
            For Keylen = 1 To Key.Length
                Knumber = Asc(Mid(Key, Keylen, 1)) + TempVal * (-1 ^ Keylen)
                If Knumber > 128 Then Knumber -= 128
                If Knumber <= 0 Then Knumber = Knumber + 128
                ByteArray(TempVal) = ByteArray(TempVal) Xor Knumber
            Next Keylen
            ByteArray(TempVal) = ByteArray(TempVal) Xor 1
            EncryptStr += Chr(ByteArray(TempVal))
        Next TempVal
        Return EncryptStr + ""
    End Function

    ''' <summary>
    ''' XOR is order-independent, so undoing the final XOR 1 first and running the key in reverse
    ''' restores each code. The last three input characters are not decoded, so inputs shorter than
    ''' four characters return "".
    ''' </summary>
    Public Function DecryptStr(ByRef InputStr As String, ByRef Key As String) As String
        Dim TempStr As String
        Dim TempVal As Integer
        Dim Keylen As Integer
        Dim Knumber As Int16
        Dim ByteArray(InputStr.Length) As Byte
        If InputStr Like "" Then Return ""

        TempStr = ""
        For TempVal = 1 To InputStr.Length - 3
            ByteArray(TempVal) = Asc(InputStr.Chars(TempVal - 1))
            ByteArray(TempVal) = ByteArray(TempVal) Xor 1
            For Keylen = Key.Length To 1 Step -1
                Knumber = Asc(Mid(Key, Keylen, 1)) + TempVal * (-1 ^ Keylen)
                If Knumber > 128 Then Knumber -= 128
                If Knumber <= 0 Then Knumber = Knumber + 128
                ByteArray(TempVal) = ByteArray(TempVal) Xor Knumber
            Next Keylen
            TempStr += Chr(ByteArray(TempVal))
        Next TempVal
        Return TempStr
    End Function

    ''' <summary>
    ''' Starts Program with Argument and then Filename. The program path and the file name are each
    ''' wrapped in quotes, while Argument is inserted as is. Nothing runs if Program is empty or is
    ''' not an existing file.
    ''' </summary>
    Public Sub OpenInProgram(ByVal Filename As String, Optional ByVal Program As String = "", Optional ByVal Argument As String = "")
        Dim FS As New FSO2
        Dim ShellForm As String
        If Program = "" Or FS.FileExists(Program) = False Then Exit Sub
        ShellForm = """" & Program & """ " & Argument & " " & """" & Filename & """"
        Dim result = Shell(ShellForm, AppWinStyle.NormalFocus)
    End Sub
    ''' <summary>
    ''' Returns a new array with upper bounds NewIndex1 and NewIndex2 and copies the overlap with
    ''' BaseArray. For example, old bounds (2,3) and new bounds (4,1) copy rows 0 to 2 and columns 0
    ''' to 1, and rows 3 and 4 are left at 0.
    ''' </summary>
    Public Function RedimArrayPreserve(ByVal NewIndex1 As Long, ByVal NewIndex2 As Long, ByVal BaseArray(,) As Double) As Double(,)
        Dim i, q As Long
        Dim R1, R2 As Long
        R1 = BaseArray.GetUpperBound(0)
        R2 = BaseArray.GetUpperBound(1)
        Dim Tempary(NewIndex1, NewIndex2) As Double

        For i = 0 To Math.Min(R1, NewIndex1)
            For q = 0 To Math.Min(R2, NewIndex2)
                Tempary(i, q) = BaseArray(i, q)
            Next q
        Next i
        Return Tempary
    End Function
    ''' <summary>
    ''' Same copy rule as the Double overload, for Single arrays.
    ''' </summary>
    Public Function RedimArrayPreserve(ByVal NewIndex1 As Long, ByVal NewIndex2 As Long, ByVal BaseArray(,) As Single) As Single(,)
        Dim i, q As Long
        Dim R1, R2 As Long
        R1 = BaseArray.GetUpperBound(0)
        R2 = BaseArray.GetUpperBound(1)
        Dim Tempary(NewIndex1, NewIndex2) As Single

        For i = 0 To Math.Min(R1, NewIndex1)
            For q = 0 To Math.Min(R2, NewIndex2)
                Tempary(i, q) = BaseArray(i, q)
            Next q
        Next i
        Return Tempary
    End Function
    ''' <summary>
    ''' Same copy rule, for String arrays. Cells added beyond the old bounds stay Nothing.
    ''' </summary>
    Public Function RedimArrayPreserve(ByVal NewIndex1 As Long, ByVal NewIndex2 As Long, ByVal BaseArray(,) As String) As String(,)
        Dim i, q As Long
        Dim R1, R2 As Long
        R1 = BaseArray.GetUpperBound(0)
        R2 = BaseArray.GetUpperBound(1)
        Dim Tempary(NewIndex1, NewIndex2) As String

        For i = 0 To Math.Min(R1, NewIndex1)
            For q = 0 To Math.Min(R2, NewIndex2)
                Tempary(i, q) = BaseArray(i, q)
            Next q
        Next i
        Return Tempary
    End Function

    ''' <summary>
    ''' Builds a text block with a header line of eight spaces, the array number, " = $ " and the
    ''' comment, followed by the values five to a line. Entries "SS" and "Initial" are skipped, and
    ''' every other entry is converted to Single.
    ''' </summary>
    Public Function FormatArray(ByVal Data() As Object, ByVal NoValues As Integer, ByVal ArrayNo As Integer, ByVal ArrayComment As String) As String
        'Returns String for Array Input
        Dim SingleValueStr As String
        Dim ValueCounter As Integer = 0
        Dim AllValueStr As String = Space(8) & ArrayNo & " = $ " & ArrayComment & vbNewLine
        For i As Long = 0 To NoValues - 1
            If CStr(Data(i)).Trim <> "SS" And CStr(Data(i)).Trim <> "Initial" Then
                ' Nonzero magnitudes below 0.001 use exponent form. Positive values get a leading
                ' space so that they line up with negative ones. For example, 0.0005 becomes "
                ' 5.00E-04" and 12.5 becomes " 12.50".
                If Math.Abs(CType(Data(i), real)) < 0.001 And Data(i) <> 0.0 Then
                    If CType(Data(i), real) < 0 Then
                        SingleValueStr = Format(CType(Data(i), real), "0.00###E+00")
                    Else
                        SingleValueStr = Format(CType(Data(i), real), " 0.00###E+00")
                    End If
                Else
                    If CType(Data(i), real) < 0 Then
                        SingleValueStr = Format(CType(Data(i), real), "0.00#####")
                    Else
                        SingleValueStr = Format(CType(Data(i), real), " 0.00#####")
                    End If
                End If
                SingleValueStr += ","
                ' Each value plus its comma fills a 15-character column.
                If SingleValueStr.Length < 15 Then SingleValueStr += Space(15 - SingleValueStr.Length)
                ' The first value of a row is indented ten spaces. The fifth drops its comma and
                ' padding and ends the line. The very last value also drops its comma.
                If (ValueCounter + 1) Mod 5 = 1 Then
                    If i = NoValues - 1 Then
                        AllValueStr += Space(10) & SingleValueStr.Replace(",", " ")
                    Else
                        AllValueStr += Space(10) & SingleValueStr
                    End If
                ElseIf (ValueCounter + 1) Mod 5 = 0 Then
                    If i = NoValues - 1 Then
                        AllValueStr += SingleValueStr.Replace(",", " ").Trim
                    Else
                        AllValueStr += SingleValueStr.Replace(",", " ").Trim & vbNewLine
                    End If
                Else
                    If i = NoValues - 1 Then
                        AllValueStr += " " & SingleValueStr.Replace(",", " ").Trim
                    Else
                        AllValueStr += SingleValueStr
                    End If
                End If
                ' Only printed values are counted, so skipped entries do not break the
                ' five-per-row grouping.
                ValueCounter += 1
            End If
        Next i
        Return AllValueStr
    End Function
    ''' <summary>
    ''' Strips every "+" and then parses with NumberStyles.Any and a null provider, which means the
    ''' current culture. For example, "1.5E+3" is parsed as "1.5E3". Nothing returns False.
    ''' </summary>
    Public Function IsNumericPlus(ByVal TestStr As String) As Boolean
        Dim tempReal As Double
        Dim Provider As IFormatProvider
        If IsNothing(TestStr) Then Return False
        TestStr = TestStr.Replace("+", "") 'So Double.TryParse does not get confused by CBase + 273
        Try
            IsNumericPlus = Double.TryParse(TestStr, System.Globalization.NumberStyles.Any, Provider, tempReal)
        Catch ex As Exception
        MsgBox(System.Globalization.NumberFormatInfo.CurrentInfo.PositiveSign)
        MsgBox("Error in IsnumericPlus for TestStr: " & TestStr)
        End Try
    End Function
    ''' <summary>
    ''' Finds the first segment whose X endpoints bracket XValue and evaluates the straight line
    ''' through its two points. For the points (0,10) and (10,30), XValue 4 gives slope 2, intercept
    ''' 10 and result 18.
    ''' </summary>
    Public Function PiecewiseLinearInterpolation(ByVal DataArray(,) As Single, ByVal XValue As Single) As Single
        'Pass DataArray (2,n) array of X values (1) vs Y values (2)
        'XValue is X Value for which the correponding Y Value is to be returned
        'Y Value is returned

        Dim Slope, Yintercept, YValue As Single
        Dim i As Long

        ' Values past the last X wrap with Mod. With last X 10, the value 14 becomes 4 and so
        ' returns 18.
        If XValue > DataArray(0, DataArray.GetUpperBound(1)) Then XValue = XValue Mod DataArray(0, DataArray.GetUpperBound(1))
        For i = 1 To DataArray.GetUpperBound(1)
            If DataArray(0, i - 1) <= XValue And DataArray(0, i) >= XValue Then
                Slope = (DataArray(1, i) - DataArray(1, i - 1)) / (DataArray(0, i) - DataArray(0, i - 1))
                Yintercept = DataArray(1, i) - (Slope * DataArray(0, i))
                YValue = Slope * XValue + Yintercept
                Exit For
            End If
        Next i
        ' i ends one past the upper bound only when no segment matched, such as for an X below the
        ' first point. The result is then 0.
        If i = DataArray.GetUpperBound(1) + 1 Then
            If Debugger.IsAttached Then Debugger.Break()
        End If
        Return YValue
    End Function


#Region "TreeView Routines"
    ''' <summary>
    ''' Compares FullPath when NodeName contains a backslash, and Text otherwise. The search starts
    ''' at CurNode, or at the first root node, and returns the first match or Nothing.
    ''' </summary>
    Public Function GetNodeFromName(ByVal NodeName As String, ByVal TreeViewControl As TreeView, _
    Optional ByVal CurNode As TreeNode = Nothing, Optional ByVal ReturnWarningIfNotFound As Boolean = False) As System.Windows.Forms.TreeNode
        'Can now Return TreeNode from Full Path
        'NodeName Can be either Local Text or FullPath

        'Returns First Nodename Found
        'Can Also be recursive
        Dim PathIncludedInSearch As Boolean = False
        
        
        
        ' Without a TreeView, a message is shown and Nothing is returned.
        If IsNothing(TreeViewControl) Then
            MsgBox("No TreeView object defined")
            Exit Function
        End If
        
        If NodeName.IndexOf("\") <> -1 Then
            PathIncludedInSearch = True
        End If
        GetNodeFromName = Nothing
        If IsNothing(CurNode) AndAlso TreeViewControl.Nodes.Count > 0 Then
            CurNode = TreeViewControl.Nodes(0)
        End If
        If IsNothing(CurNode) Then Exit Function
        Dim NodeStart As TreeNode = CurNode
        Dim tempNode As TreeNode
        Do Until False
            If CurNode.Text = NodeName And Not PathIncludedInSearch Then
                GetNodeFromName = CurNode : Exit Do
            End If
            If CurNode.FullPath = NodeName And PathIncludedInSearch Then
                GetNodeFromName = CurNode : Exit Do
            End If
            ' On the first pass, the whole sibling row from the starting node is checked before
            ' any descent. A match at the starting level therefore wins over deeper ones, and
            ' CurNode is then reset to the start.
            If CurNode Is NodeStart Then
                Do
                    If CurNode.Text = NodeName And Not PathIncludedInSearch Then
                        GetNodeFromName = CurNode : Exit Function
                    End If
                    If CurNode.FullPath = NodeName And PathIncludedInSearch Then
                        GetNodeFromName = CurNode : Exit Function
                    End If
                    CurNode = CurNode.NextNode
                    If IsNothing(CurNode) Then Exit Do

                Loop While True
                CurNode = NodeStart
            End If
            If CurNode.Nodes.Count > 0 Then
                ' Searches this node's children recursively, sibling row first. Nested calls never
                ' show the not-found warning, so only the outer call can.
                tempNode = GetNodeFromName(NodeName, TreeViewControl, CurNode.Nodes(0))
                If Not IsNothing(tempNode) Then GetNodeFromName = tempNode : Exit Do
            End If
            CurNode = CurNode.NextNode
            If IsNothing(CurNode) Then Exit Do
        Loop
        If ReturnWarningIfNotFound And IsNothing(GetNodeFromName) Then
            MsgBox("Node Name not found in " & TreeViewControl.Name)
        End If
    End Function

#End Region

    ''' <summary>
    ''' A string must equal its CLng conversion after trimming. For example, "42" and " 7 " pass,
    ''' while "42.0" and "+5" fail because they become "42" and "5". Any other value passes only if
    ''' it is a Short, Integer or Long, so a Double of 3.0 returns False.
    ''' </summary>
    Public Function IsInteger(ByVal Expression As Object) As Boolean
        If IsNumericPlus(CStr(Expression)) Then
            If TypeOf Expression Is String Then
                If Expression.Trim = CLng(Expression).ToString.Trim Then
                    Return True
                Else
                    Return False
                End If
            Else
                If TypeOf Expression Is Short Or TypeOf Expression Is Integer Or TypeOf Expression Is Long _
                   Or TypeOf Expression Is Int16 Or TypeOf Expression Is Int32 Or TypeOf Expression Is Int64 Then
                    Return True
                Else
                    Return False
                End If
            End If
        Else
            Return False
        End If
    End Function
End Module
