' Tests node names against configured node lists and ranges, wraps FileInfo and DirectoryInfo
' lookups (with an optional fallback to alternate folders), and holds small shared helper types
' and a settings structure. NodeRange.CheckRange works in one of two modes: a binary-search mode
' over NodesToCheck and RangesToCheck, or a linear scan over the parallel Nodes and Submodels
' arrays. FSO2 stores the FileInfo or DirectoryInfo it last built in its public File and Folder
' fields, so after a call these describe the most recently examined path. The coverObjects
' constructor rotates the Cover log files, empties the session collections and creates one binary
' heat map named "BHF", whose data sets it exposes.
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Threading

Partial Public Module Common
#Region "NodeRange"
    Partial Public Class NodeRange
#Region "RangeContains"
        ''' <summary>
        ''' Searched with BinarySearch using keys of the form "Submodel.Number" when UseSubmodels is
        ''' on, or just the number otherwise; a result of -1 is treated as not found.
        ''' </summary>
        Private NodesToCheck() As String
        ''' <summary>
        ''' Column i describes one range: row 0 is its lower bound, row 1 its upper bound (both read
        ''' as Double), and row 2 its submodel or "*"; "*" in all three rows of column 0 makes every
        ''' name match.
        ''' </summary>
        Private RangesToCheck(,) As String
        ''' <summary>
        ''' Used by the linear scan: each entry is "*", a single number, or a pair where "&gt;=low"
        ''' at i is followed by an entry at i+1 whose upper bound starts after its first two
        ''' characters.
        ''' </summary>
        Dim Nodes() As String
        ''' <summary>
        ''' Parallel to Nodes; entry i is compared with the name's submodel case-insensitively, as a
        ''' Like pattern, or is "*" to match any.
        ''' </summary>
        Private Submodels() As String
        ''' <summary>
        ''' Every Exit Function path returns the default False, so unparsable names count as out of
        ''' range rather than raising.
        ''' </summary>
        Public Function CheckRange(ByVal CheckNode As String, Optional ByVal UseBinSearch As Boolean = True) As Boolean
            If IsNothing(CheckNode) Then Return False

            Dim i As Integer

            Dim CheckNodeNumber As Long

            Dim Submodel As String

            ' With submodels on, a non-numeric name must be "Submodel.Number"; a bare number gets
            ' the wildcard submodel "*" instead.
            If UseSubmodels And Not IsNumericPlus(CheckNode) Then
                If CheckNode.IndexOf(".") = -1 Then Exit Function
                Submodel = CheckNode.Substring(0, CheckNode.IndexOf("."))
            Else
                Submodel = "*"
            End If

            If IsNumericPlus(CheckNode) Then
                CheckNodeNumber = CInt(CheckNode)
            Else
                ' Names shaped like "(a;b)" or "-(a;b)", with anything after the closing
                ' parenthesis, are accepted before any list is consulted.
                If CheckNode.ToString Like "(*;*)*" Or CheckNode.ToString Like "[-](*;*)*" Then
                    Return True
                End If

                If Not CheckNode.IndexOf(".") = -1 Then
                    ' Only the text after the first dot is parsed, so "PANEL.120" gives 120.
                    ' "A.B.3" leaves "B.3", which CInt rejects, so the name counts as out of range.
                    Try
                        CheckNodeNumber = CInt(CheckNode.Substring(CheckNode.IndexOf(".") + 1))
                    Catch
                        Exit Function
                    End Try
                Else
                    Exit Function
                End If
            End If

            If UseBinSearch Then
                CheckRange = False
                ' The all-wildcard first range short-circuits the search, so no lookups or numeric
                ' conversions are done.
                If RangesToCheck(0, 0) = "*" And RangesToCheck(1, 0) = "*" And RangesToCheck(2, 0) = "*" Then Return True
                If UseSubmodels Then
                    If BinarySearch(Submodel & "." & CheckNodeNumber.ToString.Trim, NodesToCheck) <> -1 Then Return True
                End If
                If Not UseSubmodels Then
                    If BinarySearch(CheckNodeNumber.ToString.Trim, NodesToCheck) <> -1 Then Return True
                End If
                ' Example: column ("100","199","PANEL") and "PANEL.120" give 120, and 100 <= 120
                ' <= 199 returns True. The submodel test here is case-sensitive, unlike in the
                ' linear scan.
                For i = 0 To RangesToCheck.GetUpperBound(1)
                    If (Submodel = RangesToCheck(2, i)) Or (RangesToCheck(2, i) = "*") Or (Not UseSubmodels) Then
                        If CheckNodeNumber >= CDbl(RangesToCheck(0, i)) And CheckNodeNumber <= CDbl(RangesToCheck(1, i)) Then Return True

                    End If
                Next
            Else
                ' Incrementing i inside a pair skips its upper-bound entry. For example, with
                ' Nodes {">=10", ">=20", "5"}, 15 matches at index 0, index 1 is skipped, and 5
                ' matches at index 2.
                For i = 0 To UBound(Nodes)
                    If UseSubmodels Then
                        ' Submodel "*" comes from a purely numeric name and matches every entry
                        ' whatever its submodel.
                        If (Submodel = "*") Or (Submodel.ToUpper = Submodels(i).ToUpper) Or (Submodels(i) = "*") Or (Submodel.ToUpper Like Submodels(i).ToUpper) Then
                            If Nodes(i).StartsWith(">=") Then
                                If CheckNodeNumber >= CInt(Nodes(i).Substring(2)) And CheckNodeNumber <= CInt(Nodes(i + 1).Substring(2)) Then Return True
                                i += 1
                            Else
                                If Nodes(i) = "*" Then Return True
                                If CheckNodeNumber = CInt(Nodes(i)) Then Return True
                            End If
                        End If
                    Else
                        If Nodes(i).StartsWith(">=") Then
                            If CheckNodeNumber >= CInt(Nodes(i).Substring(2)) And CheckNodeNumber <= CInt(Nodes(i + 1).Substring(2)) Then Return True
                            i += 1
                        Else
                            If Nodes(i) = "*" Then Return True
                            If CheckNodeNumber = CInt(Nodes(i)) Then Return True
                        End If
                    End If
                Next
            End If
        End Function
#End Region
    End Class
#End Region
    ''' <summary>
    ''' Display takes no arguments, so the text is supplied through the constructor before Display
    ''' runs.
    ''' </summary>
    Public Class MsgBoxThread
        Public Msg As String
        Public Sub New(ByVal Message As String)
            Msg = Message
        End Sub
        Public Sub Display()
            MsgBox(Msg)
        End Sub
    End Class

    ''' <summary>
    ''' All fields must be set before Sort is called; they are passed straight to QuickSort with
    ''' "QuickSortString.Sort" as the caller label.
    ''' </summary>
    Public Class QuickSortString
        Public SortArray() As String
        Public First As Integer
        Public Last As Integer
        Public SortAscending As Boolean
        Public CompareMethod As CompareOptions
        Public Sub Sort()
            QuickSort(SortArray, First, Last, SortAscending, CompareMethod, "QuickSortString.Sort")
        End Sub
    End Class
#Region "FSO2"
    ''' <summary>
    ''' Each method replaces File or Folder with a new object for its argument, so a caller can read
    ''' File after FileExists to get the path that was actually found.
    ''' </summary>
    Public Class FSO2
        Public File, File2 As System.IO.FileInfo
        Public Folder As System.IO.DirectoryInfo
        Public AlternateDirectories() As String
        Public CheckAlternateDirectories As Boolean = False
        ''' <summary>
        ''' Filled once, when the object is created.
        ''' </summary>
        Public Drives() As System.IO.DriveInfo = System.IO.DriveInfo.GetDrives
        Public Function FileExists(ByVal FileName As String) As Boolean
            ' Any exception, including a missing AlternateDirectories array, leaves the function's
            ' default False as the result.
            On Error GoTo ErrorHandler
            If IsNothing(FileName) Then Return False
            If FileName = "" Then Return False
            File = New System.IO.FileInfo(FileName)
            FileExists = File.Exists
            ' If the file is found in an alternate folder, File is left pointing at that location;
            ' if it is found nowhere, File refers to the last alternate that was tried.
            If Not File.Exists And CheckAlternateDirectories Then
                Dim Counter As Long
                Dim Temp As String
                For Counter = 0 To AlternateDirectories.GetUpperBound(0)
                    ' Only the file name is kept and joined to each alternate folder. The Replace
                    ' makes "C:\dir\" yield "C:\dir\x" instead of a doubled backslash; the first
                    ' character is left out of it, so a network path keeps its leading "\\".
                    Temp = AlternateDirectories(Counter) & "\" & GetFileName(FileName)
                    Temp = Temp.Substring(0, 1) & Temp.Substring(1).Replace("\\", "\")
                    File = New System.IO.FileInfo(Temp)
                    FileExists = File.Exists
                    If FileExists Then Exit Function
                Next 'Counter
            End If
            Exit Function
ErrorHandler:
            Exit Function
        End Function

        Public Function FolderExists(ByVal FolderName As String) As Boolean
            On Error GoTo ErrorHandler
            If IsNothing(FolderName) Then Return False
            If FolderName = "" Then Return False
            Folder = New System.IO.DirectoryInfo(FolderName)
            FolderExists = Folder.Exists
            Exit Function
ErrorHandler:
            Exit Function
        End Function

        ''' <summary>
        ''' There is no guard for blank input; a relative name is resolved against the current
        ''' directory.
        ''' </summary>
        Public Function GetAbsolutePathName(ByVal FileName As String) As String
            File = New System.IO.FileInfo(FileName)
            GetAbsolutePathName = File.FullName
        End Function

        Public Function GetParentFolderName(ByVal FileName As String) As String
            If FileName = "" Then Exit Function
            File = New System.IO.FileInfo(FileName)
            GetParentFolderName = File.DirectoryName
            ' A drive root loses its trailing backslash: "C:\x.dat" gives DirectoryName "C:\",
            ' which becomes "C:". Other folders keep no trailing separator. An empty name returns
            ' Nothing.
            If GetParentFolderName Like "?:\" Then GetParentFolderName = GetParentFolderName.Substring(0, 2)
        End Function
        Public Function GetFileName(ByVal filename As String) As String
            ' Blank input returns fixed placeholder names instead of letting FileInfo reject the
            ' empty string.
            If filename.Trim = "" Then Return "DoesNotExist.!!!"
            File = New System.IO.FileInfo(filename)
            Return File.Name
        End Function
        Public Function GetBaseName(ByVal FileName As String) As String
            If FileName.Trim = "" Then Return "DoesNotExist"
            File = New System.IO.FileInfo(FileName)
            ' Removes the extension's length from the end of the name, so "model.dat" gives
            ' "model" and "a.b.c" gives "a.b".
            Return File.Name.Substring(0, File.Name.Length - File.Extension.Length)
        End Function
        Public Function GetExtensionName(ByVal filename As String) As String
            If filename.Trim = "" Then Return "!!!"
            File = New System.IO.FileInfo(filename)
            ' The leading dot is dropped: "model.dat" gives "dat", and a name without an
            ' extension gives "".
            Return File.Extension.TrimStart("."c)
        End Function
        Public Class FSO_File
            Public Size As Long
            Public Path As String
            Public DateLastModified As DateTime
            ''' <summary>
            ''' FileLen raises if the file is missing, so GetFile has no not-found result.
            ''' </summary>
            Public Sub New(ByVal FileName As String)
                Size = FileLen(FileName)
                Path = New System.IO.FileInfo(FileName).DirectoryName
                DateLastModified = New System.IO.FileInfo(FileName).LastWriteTime.ToString
            End Sub
        End Class
        Public Function GetFile(ByVal FileName As String) As FSO_File
            GetFile = New FSO_File(FileName)
        End Function

        Public Sub CopyFile(ByVal SourceFile As String, ByVal DestinationFile As String, ByVal OverWrite As Boolean)
            File = New System.IO.FileInfo(SourceFile)
            File.CopyTo(DestinationFile, OverWrite)
        End Sub
        Public Sub DeleteFile(ByVal FileName)
            File = New System.IO.FileInfo(FileName)
            File.Delete()
        End Sub
        Public Class FSO_Drives
            Public DriveLetter As String
            Public FSODriveType As DriveType

            Public Enum DriveType
                Unknown
                NoRootDirectory
                RemoveableDisk
                LocalDisk
                NetworkDrive
                CompactDisk
                RamDisk
            End Enum
            Public Function GetDriveType(ByVal strDrive As String) As DriveType

            End Function
            ''' <summary>
            ''' Only the first character is kept as the drive letter, so "C:\" becomes "C".
            ''' </summary>
            Public Sub New(ByVal Drive As String)
                DriveLetter = Drive
                If DriveLetter.Length > 1 Then DriveLetter = DriveLetter.Substring(0, 1)
                FSODriveType = GetDriveType(DriveLetter)
            End Sub
        End Class
    End Class
#End Region
    Public Enum CompareOptions
        LongThenString
        StringLength
        CommaSeparatedHeirarchy
        NodePair
        Values
        StringOnly
        IgnoreCase
        Binary
        AbsoluteLongThenString
        DoublePrecision
    End Enum
    ''' <summary>
    ''' Holds settings values only; fields start at their type defaults, so strings are Nothing and
    ''' booleans are False until assigned.
    ''' </summary>
    Public Structure ini_info
        Public GeoMainDir As String
        Public GeoSubDir As String
        Public OptMainDir As String
        Public OptSubDir As String
        Public ExcelDir As String
        Public WordPadDir As String
        Public RadkDir As String
        Public HRDir As String
        Public TempInpDir, TempInpFile1, TempInpFile2, TempInpFile3, TempInpFile4, TempInpFile5, TempInpFile6, TempInpFile7, TempInpFile8, TempInpFile9, TempOutDir As String
        Public CSVDir As String
        Public BLFileLoc As String
        Public IrDir As String
        Public UvDir As String
        Public BLDir As String
        Public GeoInfoFileLoc As String
        Public MODPRFileLoc As String
        Public RadkFuncFileLoc As String
        Public ReadOutputFileLoc As String
        Public initprompt As Boolean
        Public desiredmode As String
        Public SessionFileLoc As String
        Public LicenseAgreed As Boolean
        Public IncludeSINDA85 As Boolean
        Public IncludeSINDAG As Boolean
        Public IncludeCOVeR As Boolean
        Public IncludeESATAN As Boolean
        Public IncludeTMG As Boolean
        Public IncludeTSS As Boolean
        Public IncludeTAK2000 As Boolean
        Public IncludeMisc As Boolean
        Public SheetsEqFiles As Boolean
        Public ShowFullPath As Boolean
        Public RemoveAfterGroup As Boolean
        Public RemoveAfterTable As Boolean
        Public RemoveAfterPlot As Boolean
        Public DoNotOutputGroups As Boolean
        Public PromoteSubGroupOnDelete As Boolean
        Public RenOpticsFileLoc As String
        Public ReplAssyFileLoc As String
        Public BatDir As String
        Public TSSConvFileLoc As String
        Public TSSFuncFileLoc As String
    End Structure
End Module
#Region "coverObjects"
Public Class coverObjects
    Public PlotHeader(,), PlotData(,), HeatMapHeader(,), HeatMapData(,) As String
    Public CoverFilename As String
    Public GroupFilename As String
    Public Groups, Submodels As New tarpSession.tarpGroupCollection
    Public PlotFileName As String
    Public UseThreads As Boolean = True
    Private MakeCondLinksThread, CalculateSubmodelTempsThread, CalculateSubmodelHeatsThread, CalculateSubmodelCapsThread, CalculateGroupTempsThread, CalculateGroupHeatsThread, CalculateGroupCapsThread, CalculateGroupEnvHeatsThread, CalculateGroupEqSinksThread, CalculateGroupBackloadsThread, MakeSubmodelHeatFlowsThread, MakeGroupHeatFlowsThread, CalculateSubmodelEnvHeatsThread, CalculateSubmodelBackloadsThread, CalculateSubmodelEqSinksThread As System.Threading.Thread
    Public BHF As tarpSession.tarpBinaryHeatMapCollection.tarpBinaryHeatMap
    Public Temps, Heats, Caps, Conds, EnvHeats, Backloads, EqSinks As tarpSession.tarpDataSetCollection.tarpDataSet
    Public Radks As New ThermalModel
    Private CondNodeIMaster(), CondNodeJMaster() As String, CondLinks() As CondLink, CondNodeICondIndex(), CondNodeJCondIndex() As Integer
    ''' <summary>
    ''' Each Kill has its own Try, so one failed delete does not stop the others. The log name is
    ''' then chosen by which file survived. For example, if Cover.log could not be deleted it still
    ''' exists, so the new log goes to Cover1.log; if Cover1.log also survives, the log goes to
    ''' Cover2.log.
    ''' </summary>
    Public Sub New()
        Dim fso As New Common.FSO2
        Try
            Kill(System.IO.Path.Combine(COVeRScratchDirectory, "Cover.log"))
        Catch
        End Try
        Try
            Kill(System.IO.Path.Combine(COVeRScratchDirectory, "Cover1.log"))
        Catch
        End Try
        Try
            Kill(System.IO.Path.Combine(COVeRScratchDirectory, "Cover2.log"))
        Catch
        End Try
        If fso.FileExists(System.IO.Path.Combine(COVeRScratchDirectory, "Cover1.log")) Then
            CoverLogStream = New StreamWriterPlus(System.IO.Path.Combine(COVeRScratchDirectory, "Cover2.log"))
        ElseIf fso.FileExists(System.IO.Path.Combine(COVeRScratchDirectory, "Cover.log")) Then
            CoverLogStream = New StreamWriterPlus(System.IO.Path.Combine(COVeRScratchDirectory, "Cover1.log"))
        Else
            CoverLogStream = New StreamWriterPlus(System.IO.Path.Combine(COVeRScratchDirectory, "Cover.log"))
        End If

        Dim i As Integer
        Dim OldTree As System.Windows.Forms.TreeView
        tarpSession.tarpDataSets.Clear()
        tarpSession.tarpBinaryHeatmaps.Clear()
        tarpSession.tarpGroups.Clear()
        ' The tree view is detached while the collections are emptied and BHF is added, and is put
        ' back at the end.
        OldTree = tarpSession.TreeView
        tarpSession.TreeView = Nothing
        ' Items are removed by name from the highest index down, so removals never shift an index
        ' the loop has yet to visit.
        For i = tarpSession.tarpDataSets.Count - 1 To 0 Step -1
            tarpSession.tarpDataSets.Remove(tarpSession.tarpDataSets(i).SheetName)
        Next
        For i = tarpSession.tarpBinaryHeatmaps.Count - 1 To 0 Step -1
            tarpSession.tarpBinaryHeatmaps.Remove(tarpSession.tarpBinaryHeatmaps(i).ObjectName)
        Next
        ' After this, BHF is the only heat map in the session; Temps, Heats, Conds and Caps alias
        ' its data sets, while EnvHeats, Backloads and EqSinks are not assigned here and stay
        ' Nothing.
        tarpSession.tarpBinaryHeatmaps.Add("BHF")
        BHF = tarpSession.tarpBinaryHeatmaps("BHF")
        Temps = BHF.Temps
        Heats = BHF.Heats
        Conds = BHF.Conds
        Caps = BHF.Caps
        tarpSession.TreeView = OldTree
    End Sub
End Class
#End Region
Public Class Pt3D
    Public X As Single
    Public Y As Single
    Public Z As Single
End Class
''' <summary>
''' NoOpen starts as True and SessionFilename as the empty string; the status bar and progress bar
''' are created with the object but are not placed on any form here.
''' </summary>
Public Class DummyForm
    Public Status As New System.Windows.Forms.StatusBar
    Public Progress As New System.Windows.Forms.ProgressBar
    Public NoOpen As Boolean = True
    Public SessionFilename As String = ""
End Class
