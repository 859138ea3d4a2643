' A plain stand-in for Microsoft Office's Excel interop, which no package registry here serves.
' It declares only the types and members this project calls. It does not run Excel, read or
' write workbook files, import text, compute formulas or draw charts: cells and properties hold
' what is set on them. Formatting and chart parts that the code reaches only through late-bound
' chains (Font, Borders, Axes, Legend...) are Object fields, Nothing until something sets them.
Imports System.Text.RegularExpressions

Namespace Global.Microsoft.Office.Interop.Excel

    Public Class Application
        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub
        Public ReadOnly Property Workbooks As Workbooks
        Public DecimalSeparator, ThousandsSeparator As String
        Public Visible, ScreenUpdating, DisplayAlerts, UseSystemSeparators As Boolean
        Public MaxChange As Double
        Public Calculation As XlCalculation
        Public ReferenceStyle As XlReferenceStyle
        ' A property, as the code reads it as Version().
        Public Property Version As String
        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly App As Application
        Private ReadOnly Books As New List(Of Workbook)
        Friend Sub New(App As Application)
            Me.App = App
        End Sub
        Public Function Add() As Workbook
            ' A new workbook here holds no sheets until Sheets.Add is called, unlike Excel, where
            ' a new workbook already has at least one worksheet.
            Add = New Workbook(App)
            Books.Add(Add)
        End Function
        ' The file is not read: the workbook opened is empty and only keeps the file name.
        Public Function Open(Filename As String) As Workbook
            Open = Add()
            Open.FileName = Filename
        End Function
    End Class

    Public Class Workbook
        Friend FileName As String
        Friend Sub New(App As Application)
            Application = App
            Worksheets = New Sheets(Me)
        End Sub
        Public ReadOnly Property Application As Application
        Public ReadOnly Property Worksheets As Sheets
        Public ReadOnly Property Sheets As Sheets
            Get
                Return Worksheets
            End Get
        End Property
        Public ReadOnly Property Charts As New Charts
        Public Windows As Object
        ''' <summary>
        ''' Save writes nothing here, unlike Excel, which writes the workbook to its file.
        ''' </summary>
        Public Sub Save()
        End Sub
        Public Sub SaveAs(Filename As String)
            ' Only the name is recorded and no file is written, unlike Excel's SaveAs.
            Me.FileName = Filename
        End Sub
        ''' <summary>
        ''' SaveChanges is ignored and nothing is saved or closed. Excel closes the workbook and
        ''' saves it when SaveChanges is True.
        ''' </summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing)
        End Sub
    End Class

    Public Class Sheets
        Private ReadOnly Book As Workbook
        Friend ReadOnly List As New List(Of Worksheet)
        Friend Sub New(Book As Workbook)
            Me.Book = Book
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
        ' Index is 1-based, or a sheet name (case ignored); a name not found gives Nothing.
        Default Public ReadOnly Property Item(Index As Object) As Worksheet
            Get
                ' Excel raises an error for a sheet name it cannot find. Here only an index out of
                ' range throws.
                If TypeOf Index Is String Then Return List.Find(Function(s) String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return List(CInt(Index) - 1)
            End Get
        End Property
        Public Function Add() As Worksheet
            Add = New Worksheet(Book)
            ' The sheet is appended last and has no name. Excel inserts it before the active sheet
            ' and gives it a name.
            List.Add(Add)
        End Function
    End Class

    Public Class Worksheet
        Private ReadOnly Book As Workbook
        Private ReadOnly Store As New Dictionary(Of String, Range)
        Friend Sub New(Book As Workbook)
            Me.Book = Book
            Cells = New Range(Me, "")
        End Sub
        Public Name As String
        Public PageSetup, Shapes As Object
        Public ReadOnly Property Cells As Range
        Public ReadOnly Property QueryTables As New QueryTables
        Public ReadOnly Property Application As Application
            Get
                Return Book.Application
            End Get
        End Property
        ' The same address, given as "A1", "$A$1" or through Cells, gives the same Range.
        Public Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Dim a = Text(Cell1)
            If Cell2 IsNot Nothing Then a &= ":" & Text(Cell2)
            a = Regex.Replace(a.Replace("$", "").ToUpper, "([A-Z]+)(\d+)", "$$$1$$$2")
            Dim r As Range = Nothing
            If Not Store.TryGetValue(a, r) Then
                r = New Range(Me, a)
                Store.Add(a, r)
            End If
            Return r
        End Function
        Public Function Columns(Index As Object) As Range
            If TypeOf Index Is String Then Return Range(Index)
            Return Range(Letters(CInt(Index)) & ":" & Letters(CInt(Index)))
        End Function
        Public Function Rows(Index As Object) As Range
            If TypeOf Index Is String Then Return Range(Index)
            Return Range(CInt(Index) & ":" & CInt(Index))
        End Function
        Public Sub [Select]()
        End Sub
        Public Sub Delete()
            Book.Worksheets.List.Remove(Me)
        End Sub
        Private Shared Function Text(Cell As Object) As String
            If TypeOf Cell Is Range Then Return DirectCast(Cell, Range).Address
            Return CStr(Cell)
        End Function
        Friend Shared Function Letters(Column As Integer) As String
            Letters = ""
            Do While Column > 0
                Column -= 1
                Letters = Chr(65 + Column Mod 26) & Letters
                Column \= 26
            Loop
        End Function
    End Class

    Public Class Range
        Private ReadOnly Sheet As Worksheet
        Friend Sub New(Sheet As Worksheet, Address As String)
            Me.Sheet = Sheet
            Me.Address = Address
        End Sub
        Public ReadOnly Property Address As String
        ' Cells(row, column) of the sheet; setting it sets that cell's Value.
        Default Public Property Item(Row As Object, Column As Object) As Object
            Get
                Return Sheet.Range("$" & Worksheet.Letters(CInt(Column)) & "$" & CInt(Row))
            End Get
            Set(value As Object)
                DirectCast(Item(Row, Column), Range).Value = value
            End Set
        End Property
        Public Value, Formula, FormulaR1C1, NumberFormat, Font, Borders, Validation, FormatConditions, Comment As Object
        Public HorizontalAlignment As XlHAlign
        Public VerticalAlignment As XlVAlign
        Public WrapText, MergeCells As Boolean
        Public Orientation As Integer
        Public ColumnWidth, RowHeight As Double
        Public Property Value2 As Object
            Get
                ' Value2 and Value are one field here. In Excel, Value2 differs from Value for
                ' dates and currency.
                Return Value
            End Get
            Set(value As Object)
                Me.Value = value
            End Set
        End Property
        Public ReadOnly Property Text As String
            Get
                ' Excel's Text is the value as formatted and displayed. Here NumberFormat is
                ' ignored and the raw value is converted with CStr.
                Return If(Value Is Nothing, "", CStr(Value))
            End Get
        End Property
        Public ReadOnly Property EntireColumn As Range
            Get
                Dim c = Regex.Replace(Address, "[$\d]", "")
                Return Sheet.Range(If(c.Contains(":"), c, c & ":" & c))
            End Get
        End Property
        Public Sub [Select]()
        End Sub
        Public Sub Merge()
            MergeCells = True
        End Sub
        Public Sub ClearContents()
            Value = Nothing
            Formula = Nothing
            FormulaR1C1 = Nothing
        End Sub
        Public Sub ClearComments()
            Comment = Nothing
        End Sub
        Public Sub AddComment()
        End Sub
        ''' <summary>
        ''' FillDown, Insert and AutoFit do nothing here. Excel copies the top row down, shifts
        ''' cells to make room, and resizes columns or rows to fit.
        ''' </summary>
        Public Sub FillDown()
        End Sub
        Public Sub Insert(Optional Shift As Object = Nothing)
        End Sub
        Public Sub AutoFit()
        End Sub
    End Class

    Public Class QueryTables
        Friend ReadOnly List As New List(Of QueryTable)
        Default Public ReadOnly Property Item(Index As Integer) As QueryTable
            Get
                Return List(Index - 1)
            End Get
        End Property
        Public Function Add(Connection As Object, Destination As Range, Optional Sql As Object = Nothing) As QueryTable
            Add = New QueryTable(Me, Connection, Destination)
            List.Add(Add)
        End Function
    End Class

    ' Refresh imports nothing: the text file named by the connection is not read.
    Public Class QueryTable
        Private ReadOnly Tables As QueryTables
        Private ReadOnly Connection As Object
        Private ReadOnly Destination As Range
        Friend Sub New(Tables As QueryTables, Connection As Object, Destination As Range)
            Me.Tables = Tables
            Me.Connection = Connection
            Me.Destination = Destination
        End Sub
        Public Name, TextFileOtherDelimiter As String
        Public FieldNames, RowNumbers, FillAdjacentFormulas, PreserveFormatting, RefreshOnFileOpen, SavePassword, SaveData, AdjustColumnWidth As Boolean
        Public TextFilePromptOnRefresh, TextFileConsecutiveDelimiter, TextFileTabDelimiter, TextFileSemicolonDelimiter, TextFileCommaDelimiter, TextFileSpaceDelimiter As Boolean
        Public RefreshPeriod, TextFilePlatform, TextFileStartRow As Integer
        Public RefreshStyle As XlCellInsertionMode
        Public TextFileParseType As XlTextParsingType
        Public TextFileTextQualifier As XlTextQualifier
        Public Sub Refresh(Optional BackgroundQuery As Boolean = True)
        End Sub
        Public Sub Delete()
            Tables.List.Remove(Me)
        End Sub
    End Class

    Public Class Charts
        Private ReadOnly List As New List(Of Chart)
        Public Function Add() As Chart
            Add = New Chart
            List.Add(Add)
        End Function
    End Class

    Public Class Chart
        Public Name As String
        Public ChartType As XlChartType
        Public HasTitle, HasLegend As Boolean
        Public SeriesCollection, Axes, Legend, ChartTitle, PlotArea, ChartArea As Object
        ' Moving the chart only renames it when a sheet name is given.
        Public Sub Location(Where As XlChartLocation, Optional Name As String = Nothing)
            If Name IsNot Nothing Then Me.Name = Name
        End Sub
        Public Sub Activate()
        End Sub
    End Class

    Public Enum Constants
        xlAutomatic
        xlCross
        xlLow
        xlMinusValues
        xlNone
    End Enum

    Public Enum XlAxisGroup
        xlPrimary
        xlSecondary
    End Enum

    Public Enum XlAxisType
        xlCategory
        xlValue
    End Enum

    Public Enum XlBordersIndex
        xlEdgeBottom
        xlEdgeLeft
        xlEdgeRight
        xlEdgeTop
        xlInsideHorizontal
        xlInsideVertical
    End Enum

    Public Enum XlBorderWeight
        xlThin
        xlMedium
        xlThick
    End Enum

    Public Enum XlCalculation
        xlCalculationAutomatic
        xlCalculationManual
    End Enum

    Public Enum XlCellInsertionMode
        xlOverwriteCells
    End Enum

    Public Enum XlChartLocation
        xlLocationAsNewSheet
        xlLocationAsObject
    End Enum

    Public Enum XlChartType
        xlXYScatterLinesNoMarkers
    End Enum

    Public Enum XlFormatConditionOperator
        xlBetween
        xlGreater
        xlGreaterEqual
        xlLess
        xlLessEqual
    End Enum

    Public Enum XlFormatConditionType
        xlCellValue
    End Enum

    Public Enum XlHAlign
        xlHAlignCenter
        xlHAlignCenterAcrossSelection
        xlHAlignLeft
        xlHAlignRight
    End Enum

    Public Enum XlVAlign
        xlVAlignCenter
    End Enum

    Public Enum XlInsertShiftDirection
        xlShiftDown
        xlShiftToRight
    End Enum

    Public Enum XlLegendPosition
        xlLegendPositionTop
    End Enum

    Public Enum XlLineStyle
        xlContinuous
        xlDash
        xlDashDot
        xlDashDotDot
        xlDot
        xlLineStyleNone
    End Enum

    Public Enum XlMarkerStyle
        xlMarkerStyleAutomatic
        xlMarkerStyleCircle
        xlMarkerStyleDash
        xlMarkerStyleDiamond
        xlMarkerStyleDot
        xlMarkerStyleNone
        xlMarkerStylePlus
        xlMarkerStyleSquare
        xlMarkerStyleStar
        xlMarkerStyleTriangle
        xlMarkerStyleX
    End Enum

    Public Enum XlReferenceStyle
        xlA1
    End Enum

    Public Enum XlTextParsingType
        xlDelimited
    End Enum

    Public Enum XlTextQualifier
        xlTextQualifierDoubleQuote
        xlTextQualifierSingleQuote
    End Enum

End Namespace

Namespace Global.Microsoft.Office.Core
    Public Enum MsoChartElementType
        msoElementChartTitleCenteredOverlay
    End Enum
End Namespace
