' Holds every setting and working array for one run: the source file and format, unit-conversion
' choices, filter and output options, parsed text lists, node geometry and the numeric Data grid.
' All fields are public, so any caller reads and writes them directly. The constructor sets the
' defaults: empty strings, -1 for counts and cycle indices, all summary columns on except the
' delta, and a conversion table that leaves values unchanged.
Partial Public Class tarpDataSet
    ' all the variables for processing:

    Public SourceFile As String
    Public SourceFormat As String
    Public SourceParameter As String
    Public SheetName As String
    Public UseFormulaForConversion As Boolean
    'Conversions
    Public ConvertTimeFrom, ConvertParam1From, ConvertParam2From As Short
    Public ConvertTimeTo, ConvertParam1To, ConvertParam2To As Short
    ' filter info
    Public ReferencedNodesOnly, FilterOutput As Boolean
    Public FilterCriteria As String

    ' output options:

    Public TransposeOutput As Boolean
    Public IncludeMin, IncludeMax, IncludeAvg, IncludeTimeMin, IncludeTimeMax, IncludeDelta As Boolean


    ' dated storage arrays:
    Public CSVData() As String
    Public MatrixData(,) As String = New String(0, 0) {}

    ' list of timesteps:
    Public TimeSteps() As String

    ' node lists:
    Public NodeList() As String
    Public NodeTypeList() As String
    Public GroupList() As String
    Public ParameterList() As String

    Public OutputTimeStepsBool() As Boolean
    Public OutputTimeSteps() As String

    ' geometry info:
    Public NodeNosI(), NodeNosJ() As Integer
    Public NodeSubmodelsI(), NodeSubmodelsJ() As Short
    Public NodeTypes() As Byte
    Public SubmodelList() As String

    ' actual data array:
    Public Data(,) As Double = New Double(0, 0) {}

    Public NoTimesteps As Integer
    Public NoNodes As Integer
    Public NoOutputTimeSteps As Integer
    Public NoOutputNodes As Integer
    ' Steady State index (or negative index if no SS per cycle exists)
    Public SSIndex As Integer
    Public LastCycleStart As Integer
    Public LastCycleEnd As Integer

    ''' <summary>
    ''' Counterparts of the three fields above, also set to -1 in the constructor.
    ''' </summary>
    Public SSIndexFiltered As Integer
    Public LastCycleStartFiltered As Integer
    Public LastCycleEndFiltered As Integer

    Public DebugDataset As Boolean = False

    Public ConversionArray(,,,) As Single = New Single(0, 0, 0, 0) {}
    Public ConversionUnits(,) As String = New String(0, 0) {}

    Public Sub New()
        ' ReDim to (0) gives one-element arrays with upper bound 0 rather than Nothing, so bounds
        ' checks work before any data is loaded.
        ReDim CSVData(0)
        ReDim MatrixData(0, 0)
        ReDim NodeList(0)
        ReDim TimeSteps(0)
        ReDim OutputTimeStepsBool(0)
        ReDim OutputTimeSteps(0)

        ' DebugDataset is initialized to False before this body runs, so these message boxes stay
        ' hidden unless that initializer changes.
        If DebugDataset Then
            MsgBox("Creating TARP DataSet")
        End If

        SourceFile = ""
        SourceFormat = ""
        SourceParameter = ""
        SheetName = ""

        ConvertTimeFrom = 0
        ConvertParam1From = 0
        ConvertParam2From = 0
        ConvertTimeTo = 0
        ConvertParam1To = 0
        ConvertParam2To = 0

        IncludeMin = True
        IncludeMax = True
        IncludeAvg = True
        IncludeTimeMin = True
        IncludeTimeMax = True
        ' Delta is the only summary column off by default.
        IncludeDelta = False

        ReferencedNodesOnly = False
        FilterOutput = False
        FilterCriteria = ""
        TransposeOutput = False

        ' -1 marks counts and cycle indices that have not been computed yet.
        NoOutputTimeSteps = -1
        NoTimesteps = -1
        SSIndex = -1
        LastCycleStart = -1
        LastCycleEnd = -1
        SSIndexFiltered = -1
        LastCycleStartFiltered = -1
        LastCycleEndFiltered = -1

        ' ReDim without Preserve throws away the arrays from the field initializers. The new sizes
        ' are 6 x 11 x 11 x 2 and 6 x 11, and every element starts at zero.
        ReDim ConversionArray(5, 10, 10, 1)
        ReDim ConversionUnits(5, 10)

        ' default conversion array is no conversions:

        Dim i, j As Integer
        ' Only diagonal entries with j from 0 to 9 are set, to 1 at the last index 0 and 0 at the
        ' last index 1. Off-diagonal entries and index 10 stay zero.
        For i = 0 To 5
            For j = 0 To 9
                ConversionArray(i, j, j, 0) = 1.0#
                ConversionArray(i, j, j, 1) = 0.0#
            Next
        Next

        ' These assignments come after the ones above, so they decide the final values: parameter
        ' 2 ends at -1 while time and parameter 1 end at 0.
        ConvertTimeFrom = 0
        ConvertTimeTo = 0
        ConvertParam1From = 0
        ConvertParam1To = 0
        ConvertParam2From = -1
        ConvertParam2To = -1

        If DebugDataset Then
            MsgBox("TARP DataSet Created")
        End If
    End Sub
End Class
