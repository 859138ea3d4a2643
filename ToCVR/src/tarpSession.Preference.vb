' Keeps the program's user settings as Shared fields of a nested tarpPreference class, so all
' instances read and write one set of values whose defaults come from the field initializers. The
' outer partial class also declares the dataset delegate types and the ParameterTypes enum.
' SavePreferences writes every saved setting to TARP.ini as a "Key: value" line under bracketed
' section headings, turning most Byte switches into True or False text. Clone builds a new
' instance, which reloads preferences through the constructor before returning it.
Option Strict Off
Option Explicit On
Imports System
Imports System.Windows
Imports System.Windows.Forms
Imports System.Drawing
Imports System.IO

''' <summary>
''' The tarpSession object is the Major object in the TARP program.  It contains collections of other
''' objects (e.g. datasets), configuration options, and any other data pertinent to a TARP session.
'''
''' </summary>
''' <remarks></remarks>
Partial Public Class tarpSession
    Inherits Control

    ''' <summary>
    ''' The two dataset delegates take only the dataset's name as a string; the cancel and make-XL
    ''' delegates take no arguments.
    ''' </summary>
    Public Delegate Sub AddDatasetDelegate(ByVal DataSetName As String)
    Public Delegate Sub RemoveDatasetDelegate(ByVal DataSetName As String)
    Public Delegate Sub SetToCancelDelegate()
    Public Delegate Sub SetToMakeXLDelegate()

    ''' <summary>
    ''' Values start at 1, so a ParameterTypes variable left at its default of 0 matches no named
    ''' member.
    ''' </summary>
    Public Enum ParameterTypes
        Difference = 1
        MinNodes = 2
        MaxNodes = 3
        MinGroup = 4
        MaxGroup = 5
    End Enum 'particular listing of parameter types - not a comprehensive list

    Partial Public Class tarpPreference

        'general
        Public Shared DebugGUI As Byte = 1

        'Data Folders
        Public Shared StartupFolderInp As String = "C:\"
        ''' <summary>
        ''' Startup folders default to the C: drive root and are saved as plain text; in VB, joining
        ''' a Nothing string to a key gives an empty value on that line.
        ''' </summary>
        Public Shared StartupFolderExcel As String = "C:\"
        Public Shared StartupFolderSession As String = "C:\"
        Public Shared StartupFolderLimit As String = "C:\"
        Public Shared StartupFolderWeighting As String = "C:\"

        'Datasets Tab
        Public Shared MRU1 As String = ""
        ''' <summary>
        ''' The four recent entries are saved under the keys MostRecentlyUsed1 to MostRecentlyUsed4,
        ''' not under these field names.
        ''' </summary>
        Public Shared MRU2 As String = ""
        Public Shared MRU3 As String = ""
        Public Shared MRU4 As String = ""

        'working node list
        Public Shared ShowNodesinWNL As Byte = 1 '0 = no; 1=yes
        ''' <summary>
        ''' Like most Byte switches here, any nonzero value counts as on when saved, so a value of 5
        ''' is written as True.
        ''' </summary>
        Public Shared ShowGroupsinWNL As Byte = 1 '0 = no; 1=yes
        Public Shared ShowParametersinWNL As Byte = 1 '0 = no; 1=yes
        ''' <summary>
        ''' Saved as a plain number rather than as a True/False flag.
        ''' </summary>
        Public Shared MaxNodesinWNL As Long = 50000L 'any WNL larger than this will trip the show nodes in WNL option off (for performance)
        '3 = prompt; 2 = prompt for subset, default add; 1 = always add; 0 = never add
        Public Shared AddSelectedNodesToNewObject As Byte = 1 'prompt for new object if one is already selected

        'Datasets Tab Debug
        Public Shared StartupFolderOut As String
        Public Shared DebugDataset As Byte = 0 '0=not Debug; 1=Debug

        'datasets
        Public Shared IncludeSinda85 As Byte = 1
        ''' <summary>
        ''' Each Include switch is written in the [DataSets] section as True or False.
        ''' </summary>
        Public Shared IncludeFluint As Byte = 1
        Public Shared IncludeSindaG As Byte = 1
        Public Shared IncludeCOVeR As Byte = 1
        Public Shared IncludeESABLK As Byte = 1
        Public Shared IncludeESATBL As Byte = 1
        Public Shared IncludeTAK As Byte = 1
        Public Shared IncludeTMG As Byte = 1
        Public Shared IncludeTSS As Byte = 1
        Public Shared IncludeDesktop As Byte = 1
        Public Shared IncludeMisc As Byte = 1

        'Exporting
        Public Shared FormatAndParameterTogether As Byte = 0
        Public Shared SheetNameSameAsFileName As Byte = 0
        Public Shared CompressNonVaryingConds As Byte = 1
        ''' <summary>
        ''' Unit codes are written as their raw numbers, for example DefaultTempUnits = 2 gives
        ''' "DefaultTempUnits: 2", so the numbering is kept as is in the file.
        ''' </summary>
        Public Shared DefaultTimeUnits As Byte = 0
        Public Shared DefaultTempUnits As Byte = 0
        Public Shared DefaultHeatUnits As Byte = 0
        Public Shared DefaultAreaUnits As Byte = 0
        Public Shared DefaultCondUnits As Byte = 0
        Public Shared DefaultCapUnits As Byte = 0

        'plot
        Public Shared DebugPlot As Byte = 0
        Public Shared RemoveNodeFromListAfterAddingToPlot As Byte = 0
        ''' <summary>
        ''' Has no initializer. SavePreferences walks it from index 1 to its upper bound, so it must
        ''' be assigned before saving, and element 0 is never written.
        ''' </summary>
        Public Shared DefaultSeriesCharacteristics As tarpPlotCollection.tarpPlotSeries()

        'table
        Public Shared DebugTable As Byte = 0
        Public Shared RemoveNodeFromListAfterAddingToTable As Byte = 0
        Public Shared RepeatHeaders As Byte = 1
        Public Shared SheetsOnTop As Byte = 1
        Public Shared FormatBorders As Byte = 1
        Public Shared ConditionalsAreBold As Byte = 1
        Public Shared EnableDynamicColumns As Byte = 0

        'groups
        Public Shared RemoveNodeFromListAfterAddingToGroup As Byte = 0
        ''' <summary>
        ''' SavePreferences writes 2 as Prompt, 0 as False and 1 as True.
        ''' </summary>
        Public Shared PromoteSubGroupUponDelete As Byte = 2 '0=Always; 1=Never; 2=Ask
        Public Shared ShowNodesInChildGroups As Byte = 0
        Public Shared AllowGroupModificationsWithinExcel As Byte = 0
        ''' <summary>
        ''' -1 is the default. SavePreferences writes any value of zero or below as -1, so both 0
        ''' and -5 appear as -1 in the file.
        ''' </summary>
        Public Shared MaxAllowableGroupLevel As Integer = -1
        Public Shared ImportGroupsFromGroupLinkFile As Byte = 1
        Public Shared ReturnUnweightedForZeroWeightingSum As Byte = 1

        'misc
        Public Shared DebugThermalModel As Byte = 0
        Public Shared DebugExcel As Byte = 0
        Public Shared DeleteLogFile As Byte = 1

        'Excel Interface
        Public Shared RowChar As String = "R"
        ''' <summary>
        ''' Both characters are trimmed when saved, so a value of " R " is stored as R.
        ''' </summary>
        Public Shared ColChar As String = "C"

        'summary tab
        Public Shared ShowFullPath As Byte = 1

        'Memory tab
        Public Shared RunInSeparateThread As Byte = 1 '1=On; 0=Off
        Public Shared RunAsLowPriority As Byte = 1 '1=On; 0=Off
        Public Shared HideExcelWorkbook As Byte = 1

        'NumerOMATIC
        Public Shared AllowTARPToCalculateGroupsAndParameters As Byte = 1 '1=on; 0=off

        'optimization
        Public Shared OptimizeDataStorage As Byte = 1
        Public Shared OptimizeForMemory As Byte = 0

        'EULA
        Public Shared EULA As Byte = 0

        'external programs preferences
        Public Shared ExcelPath As String
        ''' <summary>
        ''' External program paths have no initializer, so they are saved as empty values until
        ''' something assigns them.
        ''' </summary>
        Public Shared TextEditorPath As String
        Public Shared HHHelpPath As String
        Public Shared PowerPointPath As String

        ''' <summary>
        ''' This is the only per-instance field here. The constructor and SavePreferences both set
        ''' it to the same TARP.ini path.
        ''' </summary>
        Public PreferenceFile As String

        ''' <summary>
        ''' Builds the path to TARP.ini in an BRIRENEX subfolder of the user's application data
        ''' folder, then calls LoadPreferences before returning.
        ''' </summary>
        Public Sub New()
            ' When tarpDebug is set, modal message boxes mark the start and end of construction
            ' and block until they are dismissed.
            If tarpDebug Then
                MsgBox("Creating TARP Preferences")
            End If

            Dim FSO As New Common.FSO2
            ' GetFolderPath gives the current user's roaming application data folder, and
            ' Path.Combine adds the separators, giving a path of the form
            ' AppData\BRIRENEX\TARP.ini.
            Dim TariffDir As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)
            TariffDir = IO.Path.Combine(TariffDir, "BRIRENEX")
            PreferenceFile = IO.Path.Combine(TariffDir, "TARP.ini")

            ' Runs on every construction, including the new instance that Clone makes.
            LoadPreferences()

            If tarpDebug Then
                MsgBox("TARP Preferences Created")
            End If
        End Sub

        Public Sub SetPreferences()

        End Sub

        Public Sub SavePreferences()

            Dim FSO As New Common.FSO2
            Dim J As Integer
            Dim TariffDir As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)
            Dim sr As IO.StreamWriter
            Dim srp As IO.StreamWriter
            Dim Series As tarpPlotCollection.tarpPlotSeries

            If tarpDebug Then
                MsgBox("Saving Preferences")
            End If

            ' The path is rebuilt here instead of using the stored value, so any other value put
            ' in PreferenceFile is replaced before writing.
            TariffDir = IO.Path.Combine(TariffDir, "BRIRENEX")
            PreferenceFile = IO.Path.Combine(TariffDir, "TARP.ini")

            Try
                ' If opening the writer throws, a message is shown and the save ends without
                ' writing anything.
                sr = OpenStreamWriter(PreferenceFile, True, True, True)
            Catch ex As Exception
                MsgBox("Error Opening TextStream for TARP.ini file in " & TariffDir, MsgBoxStyle.OkOnly)
                Exit Sub
            End Try

            ' Also handles the case where the call returns Nothing instead of throwing, with the
            ' same message and early exit.
            If IsNothing(sr) Then
                MsgBox("Error Opening TextStream for TARP.ini file", MsgBoxStyle.OkOnly)
                Exit Sub
            Else
                ' srp and sr refer to the same writer object, so lines written through either one
                ' land in the file in call order.
                srp = sr
            End If

            ' Switches are written as Boolean text: EULA = 1 gives "EULA: True" and 0 gives "EULA:
            ' False". This line comes before the first section heading.
            srp.WriteLine("EULA: " & (EULA <> 0).ToString)
            srp.WriteLine("[GUI]")
            srp.WriteLine("DebugGUI: " & (DebugGUI <> 0).ToString)
            srp.WriteLine("StartupFolderInp: " & StartupFolderInp)
            srp.WriteLine("StartupFolderExcel: " & StartupFolderExcel)
            srp.WriteLine("StartupFolderSession: " & StartupFolderSession)
            srp.WriteLine("StartupFolderLimit: " & StartupFolderLimit)
            srp.WriteLine("StartupFolderWeighting: " & StartupFolderWeighting)
            srp.WriteLine("ExcelPath: " & ExcelPath)
            srp.WriteLine("PowerPointPath: " & PowerPointPath)
            srp.WriteLine("TextEditorPath: " & TextEditorPath)
            srp.WriteLine("MostRecentlyUsed1: " & MRU1)
            srp.WriteLine("MostRecentlyUsed2: " & MRU2)
            srp.WriteLine("MostRecentlyUsed3: " & MRU3)
            srp.WriteLine("MostRecentlyUsed4: " & MRU4)
            srp.WriteLine("ShowNodesInWorkingNodeList: " & (ShowNodesinWNL <> 0).ToString)
            srp.WriteLine("ShowGroupsInWorkingNodeList: " & (ShowGroupsinWNL <> 0).ToString)
            srp.WriteLine("ShowParametersInWorkingNodeList: " & (ShowParametersinWNL <> 0).ToString)
            srp.WriteLine("MaxNodesInWorkingNodeList: " & MaxNodesinWNL.ToString)
            ' Only the value 2 is written as Prompt. A value of 0 gives False, and every other
            ' value, including 3, gives True.
            If AddSelectedNodesToNewObject = 2 Then
                srp.WriteLine("AddSelectedNodesToNewObject: Prompt")
            Else
                srp.WriteLine("AddSelectedNodesToNewObject: " & (AddSelectedNodesToNewObject <> 0).ToString)
            End If

            srp.WriteLine("[DataSets]")
            srp.WriteLine("StartupFolderOut: " & StartupFolderOut)
            srp.WriteLine("DebugDataset: " & (DebugDataset <> 0).ToString)
            srp.WriteLine("IncludeSinda85: " & (IncludeSinda85 <> 0).ToString)
            srp.WriteLine("IncludeFluint: " & (IncludeFluint <> 0).ToString)
            srp.WriteLine("IncludeSindaG: " & (IncludeSindaG <> 0).ToString)
            srp.WriteLine("IncludeCOVeR: " & (IncludeCOVeR <> 0).ToString)
            srp.WriteLine("IncludeESABLK: " & (IncludeESABLK <> 0).ToString)
            srp.WriteLine("IncludeESATBL: " & (IncludeESATBL <> 0).ToString)
            srp.WriteLine("IncludeTAK: " & (IncludeTAK <> 0).ToString)
            srp.WriteLine("IncludeTMG: " & (IncludeTMG <> 0).ToString)
            srp.WriteLine("IncludeTSS: " & (IncludeTSS <> 0).ToString)
            srp.WriteLine("IncludeDesktop: " & (IncludeDesktop <> 0).ToString)
            srp.WriteLine("IncludeMisc: " & (IncludeMisc <> 0).ToString)
            srp.WriteLine("FormatAndParameterTogether: " & (FormatAndParameterTogether <> 0).ToString)
            ' Unit codes are written with Byte.ToString, so they appear as plain numbers rather
            ' than as True or False.
            srp.WriteLine("DefaultTimeUnits: " & DefaultTimeUnits.ToString)
            srp.WriteLine("DefaultTempUnits: " & DefaultTempUnits.ToString)
            srp.WriteLine("DefaultHeatUnits: " & DefaultHeatUnits.ToString)
            srp.WriteLine("DefaultAreaUnits: " & DefaultAreaUnits.ToString)
            srp.WriteLine("DefaultCondUnits: " & DefaultCondUnits.ToString)
            srp.WriteLine("DefaultCapUnits: " & DefaultCapUnits.ToString)
            srp.WriteLine("SheetNameSameAsFileName: " & (SheetNameSameAsFileName <> 0).ToString)
            srp.WriteLine("CompressNonVaryingConds: " & (CompressNonVaryingConds <> 0).ToString)


            srp.WriteLine("[Plot]")
            srp.WriteLine("DebugPlot: " & (DebugPlot <> 0).ToString)
            srp.WriteLine("RemoveNodeFromListAfterAddingToPlot: " & (RemoveNodeFromListAfterAddingToPlot <> 0).ToString)
            ' For an array with upper bound 3, this writes three [PlotSeries] blocks for elements
            ' 1 to 3 and skips element 0. An upper bound of 0 writes none.
            For J = 1 To DefaultSeriesCharacteristics.GetUpperBound(0)
                srp.WriteLine("[PlotSeries]")
                Series = DefaultSeriesCharacteristics(J)
                ' Each series block has two indented lines. Line holds type, color and weight.
                ' Marker holds type, fore and back colors, size, Shadow or NoShadow, and
                ' frequency, all separated by commas.
                sr.WriteLine("  Line:" & Series.Linetype & "," & Series.Color & "," & Series.Weight)
                sr.WriteLine("  Marker:" & Series.MarkerType & "," & Series.MarkerForeColor & "," & Series.MarkerBackColor & "," & Series.MarkerSize.ToString & "," & IIf(Series.MarkerShadow, "Shadow", "NoShadow") & "," & Series.MarkerFrequency.ToString)

                Series = Nothing
            Next

            srp.WriteLine("[Table]")
            srp.WriteLine("DebugTable: " & (DebugTable <> 0).ToString)
            srp.WriteLine("RemoveNodeFromListAfterAddingToTable: " & (RemoveNodeFromListAfterAddingToTable <> 0).ToString)
            ' Several table keys are written as phrases with spaces or a slash instead of the
            ' field names, so anything reading the file must match these exact strings.
            srp.WriteLine("Repeat Headers on each Page: " & (RepeatHeaders <> 0).ToString)
            srp.WriteLine("SheetsOnTop/ParamsOnBottom: " & (SheetsOnTop <> 0).ToString)
            srp.WriteLine("Automatically Format Borders: " & (FormatBorders <> 0).ToString)
            srp.WriteLine("Conditionals Formats Are Bold: " & (ConditionalsAreBold <> 0).ToString)
            srp.WriteLine("EnableDynamicColumns: " & (EnableDynamicColumns <> 0).ToString)

            srp.WriteLine("[Groups]")
            srp.WriteLine("RemoveNodeFromListAfterAddingToGroup: " & (RemoveNodeFromListAfterAddingToGroup <> 0).ToString)
            srp.WriteLine("ShowNodesInChildGroups: " & (ShowNodesInChildGroups <> 0).ToString)
            If PromoteSubGroupUponDelete = 2 Then
                srp.WriteLine("PromoteSubGroupUponDelete: Prompt")
            Else
                srp.WriteLine("PromoteSubGroupUponDelete: " & (PromoteSubGroupUponDelete <> 0).ToString)
            End If
            srp.WriteLine("AllowGroupModificationsWithinExcel: " & (AllowGroupModificationsWithinExcel <> 0).ToString)
            ' A positive level is written as is. For example, 3 gives "MaxAllowableGroupLevel: 3",
            ' while 0 falls to the else branch and is written as -1.
            If MaxAllowableGroupLevel > 0 Then
                srp.WriteLine("MaxAllowableGroupLevel: " & MaxAllowableGroupLevel.ToString)
            Else
                srp.WriteLine("MaxAllowableGroupLevel: -1")
            End If

            srp.WriteLine("ReturnUnweightedForZeroWeightingSum: " & (ReturnUnweightedForZeroWeightingSum <> 0).ToString)

            srp.WriteLine("[Misc]")
            srp.WriteLine("DebugThermalModel: " & (DebugThermalModel <> 0).ToString)
            srp.WriteLine("DebugExcel: " & (DebugExcel <> 0).ToString)
            srp.WriteLine("DeleteLogFile: " & (DeleteLogFile <> 0).ToString)
            ' Trimming removes surrounding spaces, so the saved characters carry no padding.
            srp.WriteLine("XL Row Character: " & RowChar.Trim)
            srp.WriteLine("XL Column Character: " & ColChar.Trim)
            srp.WriteLine("ShowFullPath: " & (ShowFullPath <> 0).ToString)
            srp.WriteLine("RunInSeparateThread: " & (RunInSeparateThread <> 0).ToString)
            srp.WriteLine("RunAsLowPriority: " & (RunAsLowPriority <> 0).ToString)
            srp.WriteLine("HideExcelWorkbook: " & (HideExcelWorkbook <> 0).ToString)
            srp.WriteLine("AllowTARPToCalculateGroupsAndParameters: " & (AllowTARPToCalculateGroupsAndParameters <> 0).ToString)
            srp.WriteLine("OptimizeForMemory: " & (OptimizeForMemory <> 0).ToString)

            srp = Nothing

            ' Closing flushes the buffered text to TARP.ini. srp was only a second reference to
            ' the same writer, so clearing it earlier does not close anything.
            sr.Close()

            If tarpDebug Then
                MsgBox("Preferences Saved")
            End If

        End Sub

        Public Function Clone() As tarpPreference
            ' Creating the copy runs the constructor, which rebuilds PreferenceFile and calls
            ' LoadPreferences before any values are assigned here.
            Dim newPref As tarpSession.tarpPreference = New tarpSession.tarpPreference()

            ' Every field assigned in this block is Shared, so these names refer to the single
            ' class-wide values, and the returned object sees the same settings as this instance.
            With newPref
                DebugGUI = DebugGUI
                StartupFolderInp = StartupFolderInp
                StartupFolderExcel = StartupFolderExcel
                StartupFolderLimit = StartupFolderLimit
                StartupFolderWeighting = StartupFolderWeighting
                StartupFolderSession = StartupFolderSession
                ExcelPath = ExcelPath
                TextEditorPath = TextEditorPath
                PowerPointPath = PowerPointPath
                MRU1 = MRU1
                MRU2 = MRU2
                MRU3 = MRU3
                MRU4 = MRU4
                ShowNodesinWNL = ShowNodesinWNL
                ShowGroupsinWNL = ShowGroupsinWNL
                ShowParametersinWNL = ShowParametersinWNL
                MaxNodesinWNL = MaxNodesinWNL
                AddSelectedNodesToNewObject = AddSelectedNodesToNewObject
                StartupFolderOut = StartupFolderOut
                DebugDataset = DebugDataset
                IncludeSinda85 = IncludeSinda85
                IncludeFluint = IncludeFluint
                IncludeSindaG = IncludeSindaG
                IncludeCOVeR = IncludeCOVeR
                IncludeESABLK = IncludeESABLK
                IncludeESATBL = IncludeESATBL
                IncludeTAK = IncludeTAK
                IncludeTMG = IncludeTMG
                IncludeTSS = IncludeTSS
                IncludeDesktop = IncludeDesktop
                IncludeMisc = IncludeMisc
                FormatAndParameterTogether = FormatAndParameterTogether
                DefaultTimeUnits = DefaultTimeUnits
                DefaultTempUnits = DefaultTempUnits
                DefaultHeatUnits = DefaultHeatUnits
                DefaultAreaUnits = DefaultAreaUnits
                DefaultCondUnits = DefaultCondUnits
                DefaultCapUnits = DefaultCapUnits
                SheetNameSameAsFileName = SheetNameSameAsFileName
                CompressNonVaryingConds = CompressNonVaryingConds
                DebugPlot = DebugPlot
                RemoveNodeFromListAfterAddingToPlot = RemoveNodeFromListAfterAddingToPlot
                DebugTable = DebugTable
                RemoveNodeFromListAfterAddingToTable = RemoveNodeFromListAfterAddingToTable
                EnableDynamicColumns = EnableDynamicColumns
                RemoveNodeFromListAfterAddingToGroup = RemoveNodeFromListAfterAddingToGroup
                ShowNodesInChildGroups = ShowNodesInChildGroups
                PromoteSubGroupUponDelete = PromoteSubGroupUponDelete
                AllowGroupModificationsWithinExcel = AllowGroupModificationsWithinExcel
                ReturnUnweightedForZeroWeightingSum = ReturnUnweightedForZeroWeightingSum
                MaxAllowableGroupLevel = MaxAllowableGroupLevel
                DebugThermalModel = DebugThermalModel
                DebugExcel = DebugExcel
                DeleteLogFile = DeleteLogFile
                RowChar = RowChar
                ColChar = ColChar
                ShowFullPath = ShowFullPath
                EULA = EULA
                RunInSeparateThread = RunInSeparateThread
                RunAsLowPriority = RunAsLowPriority
                AllowTARPToCalculateGroupsAndParameters = AllowTARPToCalculateGroupsAndParameters
                OptimizeForMemory = OptimizeForMemory
            End With

            ' Because New sets PreferenceFile, the returned copy points at the same TARP.ini path
            ' as the original.
            Return newPref
        End Function

    End Class

End Class
