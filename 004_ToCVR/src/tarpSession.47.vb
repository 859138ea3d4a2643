Partial Public Class tarpSession
    Inherits Control

    Public Function CheckDefinitions() As String
        Throw New NotImplementedException("TODO")
    End Function

    Public Sub CreateNodeInfoSheet(ByRef XLBook As Excel.Workbook, ByVal ThermModel As ThermalModel, Optional ByVal FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, Optional ByRef Progress As ProgressBar = Nothing)
        Throw New NotImplementedException("TODO")
    End Sub

    Public Sub CreateGroupsOnDataSetSheets(ByRef XLBook As Excel.Workbook, ByVal DataSetIndex As Integer, Optional ByVal ColumnNumberHeadersIncluded As Boolean = False, Optional ByVal FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, Optional ByRef Progress As ProgressBar = Nothing, Optional ByVal LeftColumnCount As Integer = 3)
        Throw New NotImplementedException("TODO")
    End Sub

    Public Sub CreateXLGraphicalTables(ByRef XLBook As Excel.Workbook, Optional ByVal ColumnNumberHeadersIncluded As Boolean = False, Optional ByVal FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, Optional ByRef Progress As ProgressBar = Nothing, Optional ByVal LeftColumnCount As Integer = 3)
        Throw New NotImplementedException("TODO")
    End Sub

    Partial Public Class tarpDataSetCollection
        Inherits System.Collections.CollectionBase

        Partial Public Class tarpDataSet
            Public Sub WriteDataToCSVFile(Optional ByRef Filename As String = "", Optional ByRef UseMatrixData As Boolean = False, Optional ByRef TruncateTimesteps As Boolean = True, Optional ByVal MaxColumns As Integer = 256, Optional ByVal MaxRows As Integer = 65536)
                Throw New NotImplementedException("TODO")
            End Sub

            Public Sub CreateGroupsOnBLSinkDataSetSheetsBL(ByRef XLBook As Excel.Workbook, ByVal DataSetIndex As Integer, Optional ByVal ColumnNumberHeadersIncluded As Boolean = False, Optional ByVal FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, Optional ByRef Progress As ProgressBar = Nothing, Optional ByVal LeftColumnCount As Integer = 3)
                Throw New NotImplementedException("TODO")
            End Sub

            Public Sub CreateGroupsOnBLSinkDataSetSheetsSinks(ByRef XLBook As Excel.Workbook, ByVal DataSetIndex As Integer, Optional ByVal ColumnNumberHeadersIncluded As Boolean = False, Optional ByVal FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, Optional ByRef Progress As ProgressBar = Nothing, Optional ByVal LeftColumnCount As Integer = 3)
                Throw New NotImplementedException("TODO")
            End Sub
        End Class
    End Class
End Class
