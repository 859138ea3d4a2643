#Region "Imports"
Imports System.IO
Imports System.IO.Path
Imports System.Xml.Serialization
Imports System.Collections.Generic
Imports System.Reflection
Imports ToCVR.Common
#End Region

Partial Module Common

#Region " Autodetection of source "

    Public Function AutoDetermineFormat(ByVal Filename As String, Optional ByVal SourceFormat As String = "") As String

        Dim LineNumber As Integer 'Number of current line
        Dim strLine As String 'Current line
        Dim SourceFormatIsGood As String = "" 'Whether or not the function was able to find a good match

        ' The lookup falls back to the session folder when the name is not found as given.
        Dim SR As Common.StreamReaderPlus = OpenStreamReader(Filename) 'Source file reader
        If IsNothing(SR) Then
            MsgBox("File could not be opened for format detection:" & vbCrLf & Filename)
            Return SourceFormat & "-" & SourceFormatIsGood
        End If

        'Parse the first 500 lines to look for various identifiers.  Used to set defaults for the source type.
        For LineNumber = 1 To 500
            strLine = SR.ReadLine
            ' ReadLine returns Nothing at end of stream, which ends the scan early.
            If IsNothing(strLine) Then Exit For

            ' Only the first matching branch applies and the loop exits on a match, so a line
            ' carrying two identifiers resolves to the earlier branch. Reordering these tests
            ' changes which format wins. Each "Not SourceFormat Like" guard skips a family the
            ' caller already named, so scanning goes on and the caller's value is kept.
            If strLine Like "*EUROPEAN  SPACE  AGENCY*" And Not SourceFormat Like "ESA*" Then
                SourceFormat = "ESABLK" : SourceFormatIsGood = "T" : Exit For
            ElseIf Trim(strLine) Like "*'85 (SINDA '85)*" And Not SourceFormat Like "SINDA85*" Then
                SourceFormat = "SINDA85" : SourceFormatIsGood = "T" : Exit For
            ElseIf Trim(strLine) Like "*S I N D A / F L U I N T*" And Not SourceFormat Like "SINDA85*" Then
                SourceFormat = "SINDA85" : SourceFormatIsGood = "T" : Exit For
            ElseIf Trim(strLine) Like "*Cullimore and Ring Technologies, Inc.*" And Not SourceFormat Like "SINDA85*" Then
                SourceFormat = "SINDA85" : SourceFormatIsGood = "T" : Exit For    'Note:  Should be checked AFTER Thermal Desktop
            ElseIf (strLine Like "*J.D.GASKI SINDA/G*" Or strLine Like "*GASKI SINDA/G*") And Not SourceFormat Like "SINDA/G*" Then
                SourceFormat = "SINDA/G" : SourceFormatIsGood = "T" : Exit For    'Note:  Should be checked AFTER SINDA85
            ElseIf Trim(strLine) Like "-99999*" And Not (SourceFormat Like "TMG-T*" Or SourceFormat Like "TMG-Q QNODEF*") Then
                'Note:  TMG data files do not have allow the filename to be determined
                SourceFormat = "TMG" : SourceFormatIsGood = "T" : Exit For
            ElseIf Trim(strLine) Like "Options for run:*" And Not (SourceFormat Like "TMG-G*" Or SourceFormat Like "TMG-Q REPF*") Then
                'Note:  TMG output files do not have allow the filename to be determined
                SourceFormat = "TMG" : SourceFormatIsGood = "G" : Exit For
            ElseIf Trim(strLine) Like "Thermal Analysis Kit*" And Not SourceFormat Like "TAK-*" Then
                SourceFormat = "TAK" : SourceFormatIsGood = "T" : Exit For
            ElseIf Trim(strLine) = "C ***************** HEATRATE ARRAY DATA *****************" And Not SourceFormat Like "TSS-*" Then
                'Note:  TSS output files do not have allow the filename to be determined
                SourceFormat = "TSS" : SourceFormatIsGood = "Q" : Exit For
            ElseIf Trim(strLine) Like "C SINDA/FLUINT data created with Thermal Desktop*" And Not SourceFormat Like "DESKTOP-*" Then
                SourceFormat = "Desktop" : SourceFormatIsGood = "Q" : Exit For
            End If
        Next
        ' LineNumber reaches 501 only when all 500 lines were read without a match. A shorter file
        ' leaves through the end-of-stream exit and shows no message.
        If LineNumber = 501 Then
            MsgBox("Format could not be identified for " & vbCrLf & Filename)
        End If
        SR.Close()
        ' The suffix is empty when nothing matched. For example, a SINDA85 banner gives
        ' "SINDA85-T", no match with no caller value gives "-", and a caller value of "TMG-T" with
        ' no other match gives "TMG-T-".
        Return SourceFormat & "-" & SourceFormatIsGood

    End Function

#End Region

#Region " Opening I/O Objects "

    Public Function OpenStreamReader(ByVal Filename As String, Optional ByVal CheckSessionDir As Boolean = True, Optional ByVal CheckHomePath As Boolean = True, Optional ByVal CheckAppPath As Boolean = True) As Common.StreamReaderPlus
        'Safely open a streamreader filehandle

        Dim FSO As New FSO2
        Try

            'If the file exists in this form then we have a good filename and can open it
            If FSO.FileExists(Filename) Then
                'File already exists so just try to open it
            ElseIf CheckSessionDir Then
                'Check the sourcedirectory for the file
                If Filename Like "*\*" Then
                    Filename = FSO.GetParentFolderName(tarpSession.SessionFilename) & "\" & Filename
                    ' Any doubled backslash after the first character becomes single, including one
                    ' that the join itself created.
                    Filename = Filename.Substring(0, 1) & Filename.Substring(1).Replace("\\", "\")   'Cleanup for multiple delimiters
                Else
                    ' Without a backslash, only the bare file name is looked up in the session
                    ' file's folder. With one, the relative path is kept below that folder.
                    Filename = FSO.GetParentFolderName(tarpSession.SessionFilename) & "\" & FSO.GetFileName(Filename)
                    Filename = Filename.Substring(0, 1) & Filename.Substring(1).Replace("\\", "\")   'Cleanup for multiple delimiters
                End If
                If FSO.FileExists(Filename) Then
                    'All good so proceed on
                End If
            End If

            'If we made it this far then open the file
            Return New Common.StreamReaderPlus(Filename)

        Catch
            ' Any failure, including a file that is still missing, returns Nothing, so callers
            ' must check the result.
            Return Nothing
        End Try

    End Function

    Public Function OpenStreamWriter(ByVal Filename As String, Optional ByVal CheckSessionDir As Boolean = True, Optional ByVal CheckHomePath As Boolean = True) As Common.StreamWriterPlus
        'Try to open a streamwriter filehandle

        Dim FSO As New FSO2
        Try

            'Make sure the base directory exists
            If FSO.FolderExists(FSO.GetParentFolderName(Filename)) Then
                'Path already exists, so just try to open the file
            Else
                'Base directory doesn't exist
                Stop
            End If

            ' The StreamWriter constructor taking a path creates the file or overwrites an
            ' existing one.
            Return New Common.StreamWriterPlus(Filename)

        Catch
            ' Any failure to open returns Nothing instead of raising.
            Return Nothing
        End Try

    End Function

#End Region

#Region "Multithreaded QuickSort Algorithm"

    ''' <summary>
    ''' Multithreaded quicksort that groups records into left and right values and spawns multiple threads to sort left and right values.
    ''' </summary>
    ''' <param name="SortArray">Array to sort</param>
    ''' <param name="First">Starting record in array (usually 0)</param>
    ''' <param name="Last">Last record in array (usually ubound)</param>
    ''' <param name="SortAscending">Whether to sort ascending or descending</param>
    ''' <param name="CompareMethod">Type of comparison to perform</param>
    Public Sub ThreadedQuickSort(ByRef SortArray() As String, ByVal First As Integer, ByVal Last As Integer, ByRef SortAscending As Boolean, _
                                      ByRef CompareMethod As CompareOptions)

        Dim Left As Integer 'Bottom of the sort array
        Dim Right As Integer 'Top of the sort array
        Dim Pivot As Integer 'generally the midpoint of the array (averages the bottom and top)
        Dim QuickSortThread As System.Threading.Thread  'Thread to use when sorting the left side
        Dim Temp As String 'Temporary value used when swapping array values around
        Dim i, j As Integer

        'Get an instance of the quick sort class and assign the variables to it
        Dim tmpQuickSort As New QuickSortString With {.CompareMethod = CompareMethod, .SortAscending = SortAscending, .First = First, .Last = (First + Last) / 2, .SortArray = SortArray}

        'Create a thread to sort the array in the background.  Sort the left side in a thread and the right in the current thread
        Pivot = (First + Last) / 2
        ' As a background thread it does not keep the process alive on exit.
        QuickSortThread = New System.Threading.Thread(AddressOf tmpQuickSort.Sort) With {.IsBackground = True, .ApartmentState = Threading.ApartmentState.MTA, .Priority = Threading.ThreadPriority.Highest}
        QuickSortThread.Start()
        ' The right half Pivot+1..Last is sorted here while the left half runs on the other
        ' thread.
        QuickSort(SortArray, Pivot + 1, Last, SortAscending, CompareMethod, "ThreadedQuickSort")
        ' The merge below reads both halves, so it must not start until the left sort has
        ' finished.
        QuickSortThread.Join()  'Block for the Left thread to finish before continuing

        'Merge the answers together by checking to see if we can move left and right values in the opposite direction
        Left = (First + Pivot) / 2 'Get the pivot between the first and current sort
        i = 0 : j = 1
        ' Each pass compares one element left of the pivot with its mirror to the right and swaps
        ' them while they are out of order for the sort direction. Apart from a failed
        ' comparison, the bound tests are the only exits.
        Do While Pivot - i >= First AndAlso Pivot + 1 + i <= Last AndAlso CompareValues(SortArray(Pivot - i), SortArray(Pivot + 1 + i), If(SortAscending, ">=", "<="), CompareMethod)
            Temp = SortArray(Pivot - i)
            SortArray(Pivot - i) = SortArray(Pivot + 1 + i)
            SortArray(Pivot + 1 + i) = Temp
            i += 1
        Loop

        'Sort the left hand of the array
        tmpQuickSort.CompareMethod = CompareMethod : tmpQuickSort.SortAscending = SortAscending : tmpQuickSort.First = First : tmpQuickSort.Last = Pivot : tmpQuickSort.SortArray = SortArray
        ' This thread is created without IsBackground, so it is a foreground thread, unlike the
        ' first one.
        QuickSortThread = New System.Threading.Thread(AddressOf tmpQuickSort.Sort)
        QuickSortThread.Start()
        QuickSort(SortArray, Pivot + 1, Last, SortAscending, CompareMethod, "ThreadedQuickSort")
        QuickSortThread.Join()  'Block for the Left thread to finish before continuing

        Do While QuickSortThread.ThreadState = Threading.ThreadState.Running
        Loop

    End Sub

#End Region

#Region "SINDA Convergence Format"

    ''' <summary>
    ''' These fields are declared with Dim, so they are private to the class. The comments beside
    ''' them show the listing lines each one is read from.
    ''' </summary>
    Public Class SINDA85_Convergence

        Dim Timestep As String        'Input(5)>>> TIME STEP FOR:  NODE 380     T=  5.9503E+00    P=  1.8634E-07, QREJ=  4.2853E-21 KCAL/SEC
        Dim Submodel As String        'Input(5)>>> ON SUBMODEL: THERMAL_THERMAL_ACAD05   TIME = 2.366666667E+04
        'Row 3:  Absolute value of the maximum error and percent error that occured at the end of the current pass (for each iteration type)
        Dim DRLXCA As String          'CHECK OF THINGS THAT CHANGE SLOWLY AND REQUIRE A LARGE RELAXATION CHANGE BEFORE CONVERGENCE
        Dim DRLXCC As String
        Dim DTMPCA As String          'CHECK OF TEMPERATURES (FWD-BACK SOLUTION) DHMAX=  1.5259E-05 DHPER=  1.6897E-05 NODE<  1280>DEVICE< HSNK  601538>
        Dim DTMPCC As String
        Dim ARLXCA As String          'CHECK OF THINGS THAT CHANGE SLOWLY AND REQUIRE A LARGE RELAXATION CHANGE BEFORE CONVERGENCE
        Dim ARLXCC As String
        Dim ATMPCA As String          'CHECK OF TEMPERATURES (UNBLENDED SOLUTION) AMAX=  1.6572E-05 APERCT=  6.8027E-05 NODE<  4910>DEVICE< QUART    801021>
        Dim ATMPCC As String
        Dim EBLASA As String          'CHECK OF ENERGY BALANCE                 EMAX=  1.5201E-08 EPERCT=  5.2367E-06 NODE<  1343>DEVICE< HSNK_5004301>
        Dim EBLASC As String
        Dim EBLANA As String          'WRITTEN ENERGY BALANCE CHECK            EMAX=  2.2905E-07 EPERCT=  9.1552E-06 NODE<  5696>DEVICE< QUART_5501101>
        Dim EBLANC As String          '                                        (FROM THIS PASS ONLY...NOT NECESSARILY THE 12 NODES ON NEXT LINE)
        Dim CSGMAX As String          'CSGMAX=8.200E+02 NODE<-85396>DEVICE<TUBE_8105725> AT TIME  9.0303E+00
        Dim CSGMIN As String          'CSGMIN=8.185E+02 NODE< 45391>DEVICE<TUBE_5105721> AT TIME  9.0004E+00
        'Pull out the convergence parameters for use by the verification phase               
        Dim DRLXCC_Node As String
        Dim DTMPCC_Node As String
        Dim ARLXCC_Node As String
        Dim ATMPCC_Node As String
        Dim EBLANC_Node As String
        Dim CSGMAX_Node As String
        Dim CSGMIN_Node As String

    End Class

#End Region

#Region " StreamWriterPlus / StreamReaderPlus Classes "

    Public Class StreamReaderPlus
        Inherits StreamReader
        'These classes simply allow tracking of the filename contained by the filestream so that the FileLog can contain the
        'filename.  The FileLog only tracks the respective FileStream pointer and flush/close commands.  Otherwise, this isn't
        'strictly necessary for the base App to work.

        Public Filename As String

        ''' <summary>
        ''' Filename keeps the path exactly as passed, so a relative path stays relative.
        ''' </summary>
        Sub New(ByVal Path As String)
            MyBase.New(Path)
            Filename = Path
        End Sub

    End Class

    Public Class StreamWriterPlus
        Inherits StreamWriter

        Public Filename As String

        ''' <summary>
        ''' Filename keeps the path exactly as passed, for the same logging use as the reader.
        ''' </summary>
        Sub New(ByVal Path As String)
            MyBase.New(Path)
            Filename = Path
        End Sub

        Sub New(ByVal Path As String, ByVal Append As Boolean)
            MyBase.New(Path, Append)
            Filename = Path
        End Sub

    End Class

#End Region

    Partial Public Class NodeRange
        Public UseSubmodels As Boolean = True
        Private RangeText As String
        Public ReadOnly Property TextRange() As String
            Get
                Return RangeText
            End Get
        End Property

        Public Sub StoreRange(ByVal Range As String, Optional ByVal tarpGroups As tarpSession.tarpGroupCollection = Nothing)
            'Parse the node range and store the results for later use
            'Parsing levels go as follows:
            '   1)  The node range is split on "," for each separate node
            '       NOT IMPLEMENTED (Optional):  If one of the values of a range begins with ! then it is negated
            '   2)  The individual range values are split on "+" to handle adding multiple sets together and "-" to handle negatives
            '       In addition, this code groups all the nodes, both positive and negative, together and returns them in the Nodes() and Submodels() arrays
            '   3)  The range of nodes for each specific type of range (=, >=, <=...) (all negatives are subtracted at this final step) and returns the results in the RangesToCheck() array
            '       Even numbers are positive values and odd numbers are negative.  Ranges always return positive values though (no ">=-4" as that reduces to <= 4)

#Region "Local Variables"
            Dim ParseResults() As String
            Dim MainPointer, NumberOfMainValues As Integer       '# of records in the main parse array
            Dim SecondPointer As Integer       'Pointer for the second parse record selected
            Dim RangeValuePass As Byte      'Which value of the range is being parsed (1 for the first, 2 for the second)
            Dim RangeDelimiterFoundInValue As Byte    'Whether to use a range delimiter and what kind to use
            Dim TmpValue As String      'Value used to store id number to test for being numeric
            Dim GotSectionRange As Boolean  'Whether or not a section name was found
            Dim IndexPointer As Integer 'for creating the array on the Right Hand Side
            Dim Node As Integer 'Pointer used to save innermost loop
            Dim Node_Counter As Integer
            Dim NodesToCheck_Counter As Integer 'Number of values stored in the NodesToCheck() array
            Dim GroupValues(0) As String
            Dim GroupValues_Counter As Integer = 0
            Dim SortCompareMethod As CompareOptions
#End Region

            'Store the range of nodes and parse the nodes list into nodes and ranges
            ' example eg "@FWALL-1:5+@Insu:T!4321:5433+5555:6666"
            ' o different ranges are separated by commas  (5433 through 5555 removed)
            ' o A range without a descriptor (leading >=, <=...) either uses a global default or is considered and error and ignored
            '   (Note:  Single values are the same as the lower end of the range)
            ' o The "-" or a leading "". means none of the units (Insu and 4321-5433 removed)
            ' o All range types with leading "@" are deterministic (e.g. the ranges are part of the model)
            ' o All range types with leading "$" are transient (e.g. test control array or steady state control artifact)

            RangeText = Range

            ' An empty or blank range puts a single "*" in every array and every row of
            ' RangesToCheck.
            If Range.Trim = "" Then
                ReDim Submodels(0) : Submodels(0) = "*"
                ReDim Nodes(0) : Nodes(0) = "*"
                ReDim NodesToCheck(0) : NodesToCheck(0) = "*"
                ReDim RangesToCheck(2, 0) : RangesToCheck(0, 0) = "*" : RangesToCheck(1, 0) = "*" : RangesToCheck(2, 0) = "*"
            Else
                'Parse up a copy of NodeRange all over the commas and evaluate how many remaining elements

                'This step handles the splitting on commas so all the following can happen independently for each element (e.g. "-1001:1034" and "*-*.jdf")
                ParseResults = ParseString(Range, ",", NumberOfMainValues, True)

                'Resize the nodes, submodels and nodes value arrays.... make them big enough for at most two entries per range.
                ReDim Submodels((NumberOfMainValues * 2))
                ReDim Nodes((NumberOfMainValues * 2))
                ReDim NodesToCheck(NumberOfMainValues)
                ' Row 0 holds the lower bound, row 1 the upper bound, and row 2 the submodel, with
                ' "*" for unqualified numbers. There is one column per range.
                ReDim RangesToCheck(2, NumberOfMainValues)

                ' Node_Counter indexes Nodes and Submodels, NodesToCheck_Counter indexes
                ' NodesToCheck, and Node indexes the columns of RangesToCheck.
                Node_Counter = 0 : NodesToCheck_Counter = 0 : Node = 0

                'Evaluate each comma delimited value separately
                For MainPointer = 0 To NumberOfMainValues - 1

                    'First determine if this is a range and if so what kind of range.  No deliniator means the default range should be used
                    GotSectionRange = False
                    If Not IsNothing(tarpGroups) Then
                        For SecondPointer = 0 To tarpGroups.Count - 1  'This section will always allow a match, even if section matching is disabled
                            'There shouldn't be a hyphen allowed in the section name given its use as the name/number delimiter
                            If ParseResults(MainPointer).ToUpper = tarpGroups(SecondPointer).GroupName.ToUpper Then
                                GotSectionRange = True
                                Exit For    'Quit this if it found the section
                            End If
                        Next
                    End If
                    ' Group names were matched above before looking for a dash, so a group name
                    ' containing "-" is not split into a range.
                    If ParseResults(MainPointer).IndexOf("-") <> -1 And Not GotSectionRange Then   'There is at least a dash, and this isn't a section name
                        RangeDelimiterFoundInValue = 2   'Multiple number range
                        ' The split uses the first dash only. "1001-1034" gives "1001" on pass 1
                        ' and "1034" on pass 2.
                        TmpValue = ParseResults(MainPointer).Substring(0, ParseResults(MainPointer).IndexOf("-"))
                    Else
                        RangeDelimiterFoundInValue = 1   'Single number
                        TmpValue = ParseResults(MainPointer)
                    End If

                    'FYI: Loop runs twice if RangeDelimiterFoundInValue = 2
                    For RangeValuePass = 1 To RangeDelimiterFoundInValue
                        If RangeValuePass = 2 Then  'Note:  Redo TmpValue to the one after the delimiter for a second pass through
                            TmpValue = ParseResults(MainPointer).Substring(ParseResults(MainPointer).IndexOf("-") + 1)
                        End If

                        'Next determine if the id value is a numerical value or whether it is a section name.  Raise an error since we already check against section names
                        If IsNumericPlus(TmpValue) Then
                            'Numeric name, so save the submodel name
                            If RangeValuePass = 1 Then
                                Submodels(Node_Counter) = "*"    'Wildcard match if using no submodels
                            Else
                                ' The upper bound takes the submodel of the lower bound. "A.1-5"
                                ' stores submodel A for both entries.
                                Submodels(Node_Counter) = Submodels(Node_Counter - 1)  'To keep the counter values consistant....
                            End If

                            'Now determine whether the range is a simple test for a set of specific nodes or whether it is a test 
                            If RangeDelimiterFoundInValue = 1 Then
                                'If we aren't specifying a range then store the value in the NodesToCheck array
                                Nodes(Node_Counter) = TmpValue

                                'Build the Node check array
                                NodesToCheck(NodesToCheck_Counter) = TmpValue
                                NodesToCheck_Counter += 1
                            End If

                            ' A single number skips these branches and stays in Nodes as given.
                            ' Node advances only after pass 2 has
                            ' written the upper bound.
                            If RangeDelimiterFoundInValue = 2 AndAlso RangeValuePass = 1 Then
                                'The 1st time through the loop only so that positive and negative numbers don't get confused
                                'Save this into the Nodes array
                                Nodes(Node_Counter) = ">=" & TmpValue
                                'Place node into "GREATER THAN" portion of the set first
                                RangesToCheck(0, Node) = TmpValue
                                RangesToCheck(2, Node) = "*"
                            ElseIf RangeValuePass = 2 Then
                                'The 2nd time through the loop only if there are two values to do math on
                                'Save this into the Nodes array
                                Nodes(Node_Counter) = "<=" & TmpValue
                                'Place node into "LESS THAN" portion of the set
                                RangesToCheck(1, Node) = TmpValue
                                'There can be more than one value in each part of the sets, so we need to bump up the counter
                                Node += 1
                            End If
                            Node_Counter += 1
                        ElseIf Not ParseResults(MainPointer).IndexOf(".") = -1 And Not GotSectionRange Then   'Only 1 . allowed to delineate
                            'TMP Normal Name Notation:  Submodel.Number

                            'Looks like someone is trying to use the multiple submodel name notation
                            'Save the submodel information
                            If RangeValuePass = 1 Then
                                'Save only the submodel portion of the name
                                Submodels(Node_Counter) = TmpValue.Substring(0, TmpValue.IndexOf(".")).ToUpper
                            Else
                                ' The submodel written on pass 2 is ignored in favour of the one
                                ' from pass 1. "A.1-B.5" stores A for both ends.
                                Submodels(Node_Counter) = Submodels(Node_Counter - 1)  'To keep the counter values consistant....
                            End If

                            'Drop "Submodel." section off the name
                            TmpValue = TmpValue.Substring(TmpValue.IndexOf(".") + 1)

                            'Now that the submodel has been removed we can perform the integrity check.  This is to ensure that an id like
                            '*.-.* does not get past the IsNumericPlus() test
                            If Not IsNumericPlus(TmpValue) And Not TmpValue = "*" Then
                                ' On this error RangeText becomes "Error", which callers can test
                                ' through TextRange. Nodes and Submodels are reset to one empty
                                ' element, while NodesToCheck and RangesToCheck keep whatever was
                                ' filled so far.
                                MsgBox("Illegal value entered for NodeRange: " & Range) : RangeText = "Error" : ReDim Nodes(0) : ReDim Submodels(0) : Exit Sub
                            End If

                            'Now determine whether the range is a simple test for a set of specific nodes or whether it is a test 
                            If RangeDelimiterFoundInValue = 1 Then
                                'If we have a single node + submodel value then store that value in the NodesToCheck array
                                If IsNumericPlus(TmpValue) Then
                                    'Save the singular value
                                    Nodes(Node_Counter) = TmpValue

                                    'Build the Node check array
                                    NodesToCheck(NodesToCheck_Counter) = Submodels(Node_Counter) & "." & TmpValue
                                    NodesToCheck_Counter += 1
                                ElseIf TmpValue = "*" Then
                                    'Wildcard has been entered, so substitute in the appropriate values
                                    Nodes(Node_Counter) = "*"
                                    ' "Sub.*" becomes the span -1 to 99999999 limited to that
                                    ' submodel, and takes a column of its own.
                                    RangesToCheck(0, Node) = "-1"
                                    RangesToCheck(1, Node) = "99999999"
                                    RangesToCheck(2, Node) = Submodels(Node_Counter)
                                    Node += 1
                                End If
                            Else
                                If RangeValuePass = 1 Then
                                    'The 1st time through the loop only so that positive and negative numbers don't get confused
                                    'Save this into the Nodes array
                                    Nodes(Node_Counter) = ">=" & TmpValue
                                    'Place node into "GREATER THAN" portion of the set first
                                    RangesToCheck(0, Node) = TmpValue
                                    RangesToCheck(2, Node) = Submodels(Node_Counter)
                                ElseIf RangeValuePass = 2 Then
                                    'The 2nd time through the loop only if there are two values to do math on
                                    'Save this into the Nodes array
                                    Nodes(Node_Counter) = "<=" & TmpValue
                                    'Place node into "LESS THAN" portion of the set
                                    RangesToCheck(1, Node) = TmpValue
                                    'There can be more than one value in each part of the sets, so we need to bump up the counter
                                    Node += 1
                                End If
                            End If

                            Node_Counter += 1
                        ElseIf GotSectionRange Then
                            'Cool Stuff:  Leaving the Submodel value blank gives an All match for SINDA style submodel===nothing, while putting in a wildcard limits the results to thermal type submodels
                            'For the moment, the code only permits the use of blank submodels for GROUP names/fluids/submodes.....

                            'If we got a structural member, then use the section name to add all the nodes in that section....
                            'First if RangeDelimeterFound = 1 then add all the section units
                            If RangeDelimiterFoundInValue = 1 Then
                                Nodes(Node_Counter) = TmpValue
                            End If

                            ' This matches the named group itself and any group whose parent, up
                            ' to four levels up, carries that name. Every such group's node IDs
                            ' are gathered.
                            For SecondPointer = 0 To tarpGroups.Count - 1
                                If Nodes(Node_Counter).ToUpper = tarpGroups(SecondPointer).GroupName.ToUpper Then

                                    'Resize the array to hold the IDs of the nodes in the group
                                    ReDim Preserve GroupValues(0 To GroupValues.GetUpperBound(0) + tarpGroups(SecondPointer).NodesInGroup.GetUpperBound(0))

                                    For IndexPointer = 1 To tarpGroups(SecondPointer).NodesInGroup.GetUpperBound(0)
                                        GroupValues(GroupValues_Counter) = tarpGroups(SecondPointer).NodesInGroup(IndexPointer)
                                        GroupValues_Counter += 1
                                    Next

                                ElseIf tarpGroups(SecondPointer).GroupLevel > 1 AndAlso Not IsNothing(tarpGroups(SecondPointer).ParentGroup) AndAlso Nodes(Node_Counter).ToUpper = UCase(tarpGroups(SecondPointer).ParentGroup) Then

                                    'Resize the array to hold the IDs of the nodes in the group
                                    ReDim Preserve GroupValues(0 To GroupValues.GetUpperBound(0) + tarpGroups(SecondPointer).NodesInGroup.GetUpperBound(0))

                                    For IndexPointer = 1 To tarpGroups(SecondPointer).NodesInGroup.GetUpperBound(0)
                                        GroupValues(GroupValues_Counter) = tarpGroups(SecondPointer).NodesInGroup(IndexPointer)
                                        GroupValues_Counter += 1
                                    Next

                                ElseIf tarpGroups(SecondPointer).GroupLevel > 2 AndAlso Not IsNothing(tarpGroups(SecondPointer).ParentGroup) AndAlso Not IsNothing(tarpGroups(tarpGroups(SecondPointer).ParentGroup)) AndAlso Nodes(Node_Counter).ToUpper = UCase(tarpGroups(tarpGroups(SecondPointer).ParentGroup).ParentGroup) Then

                                    'Resize the array to hold the IDs of the nodes in the group
                                    ReDim Preserve GroupValues(0 To GroupValues.GetUpperBound(0) + tarpGroups(SecondPointer).NodesInGroup.GetUpperBound(0))

                                    For IndexPointer = 1 To tarpGroups(SecondPointer).NodesInGroup.GetUpperBound(0)
                                        GroupValues(GroupValues_Counter) = tarpGroups(SecondPointer).NodesInGroup(IndexPointer)
                                        GroupValues_Counter += 1
                                    Next
                                ElseIf tarpGroups(SecondPointer).GroupLevel > 3 AndAlso Not IsNothing(tarpGroups(SecondPointer).ParentGroup) AndAlso Not IsNothing(tarpGroups(tarpGroups(SecondPointer).ParentGroup)) AndAlso Not IsNothing(tarpGroups(tarpGroups(tarpGroups(SecondPointer).ParentGroup).ParentGroup)) AndAlso Nodes(Node_Counter).ToUpper = UCase(tarpGroups(tarpGroups(tarpGroups(SecondPointer).ParentGroup).ParentGroup).ParentGroup) Then

                                    'Resize the array to hold the IDs of the nodes in the group
                                    ReDim Preserve GroupValues(0 To GroupValues.GetUpperBound(0) + tarpGroups(SecondPointer).NodesInGroup.GetUpperBound(0))

                                    For IndexPointer = 1 To tarpGroups(SecondPointer).NodesInGroup.GetUpperBound(0)
                                        GroupValues(GroupValues_Counter) = tarpGroups(SecondPointer).NodesInGroup(IndexPointer)
                                        GroupValues_Counter += 1
                                    Next
                                ElseIf tarpGroups(SecondPointer).GroupLevel > 4 AndAlso Not IsNothing(tarpGroups(SecondPointer).ParentGroup) AndAlso Not IsNothing(tarpGroups(tarpGroups(SecondPointer).ParentGroup)) AndAlso Not IsNothing(tarpGroups(tarpGroups(tarpGroups(SecondPointer).ParentGroup).ParentGroup)) AndAlso Not IsNothing(tarpGroups(tarpGroups(tarpGroups(tarpGroups(SecondPointer).ParentGroup).ParentGroup).ParentGroup)) AndAlso Nodes(Node_Counter).ToUpper = UCase(tarpGroups(tarpGroups(tarpGroups(tarpGroups(SecondPointer).ParentGroup).ParentGroup).ParentGroup).ParentGroup) Then

                                    'Resize the array to hold the IDs of the nodes in the group
                                    ReDim Preserve GroupValues(0 To GroupValues.GetUpperBound(0) + tarpGroups(SecondPointer).NodesInGroup.GetUpperBound(0))

                                    For IndexPointer = 1 To tarpGroups(SecondPointer).NodesInGroup.GetUpperBound(0)
                                        GroupValues(GroupValues_Counter) = tarpGroups(SecondPointer).NodesInGroup(IndexPointer)
                                        GroupValues_Counter += 1
                                    Next
                                End If
                            Next

                        End If
                    Next RangeValuePass
                Next MainPointer

                ' If every item was a group name, Node_Counter is 0 and this leaves Nodes and
                ' Submodels as zero-length arrays.
                ReDim Preserve Nodes(Node_Counter - 1)
                ReDim Preserve Submodels(Node_Counter - 1)
                ReDim Preserve NodesToCheck(NodesToCheck_Counter - 1)
                ' Group node IDs go after the individually named nodes, and then the whole list is
                ' sorted together.
                If GroupValues_Counter > 0 Then
                    'Append the group values to the end of the NodesToCheck() array
                    ReDim Preserve NodesToCheck(NodesToCheck_Counter + GroupValues_Counter - 1)
                    For MainPointer = 0 To GroupValues_Counter - 1
                        NodesToCheck(NodesToCheck_Counter + MainPointer) = GroupValues(MainPointer)
                    Next
                    NodesToCheck_Counter += GroupValues_Counter
                End If

                SortCompareMethod = CompareOptions.LongThenString
                QuickSort(NodesToCheck, 0, NodesToCheck_Counter - 1, True, SortCompareMethod, "Unknown")

            End If

        End Sub

    End Class

End Module
