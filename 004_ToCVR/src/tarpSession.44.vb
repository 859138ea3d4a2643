Partial Public Class tarpSession
    Inherits Control

    Partial Public Class tarpDataSetCollection
        Inherits System.Collections.CollectionBase

        Partial Public Class tarpDataSet
            Public LocalGroups As tarpGroupCollection
            Public LocalGroupLevel() As Byte
            Public LocalParameters As tarpParameterCollection
            Public LocalSubmodelGroups As tarpGroupCollection
            Public LocalSubmodelList() As String
            Public LocalSubmodelLevel() As Byte
            Public LocalSubmodelData(,) As Single
            Public LocalSubmodelParameters As tarpParameterCollection
            Public LocalSubmodelParameterList() As String
            Public LocalSubmodelParameterData(,) As Single
            Public ConversionUnits(,) As String
            Public NoOutputNodes As Integer
            Public OutputNodeIndexes() As Integer
            Public Reload As Boolean

            ''' <summary>
            ''' The first byte of each data block in a .cvr file: the ToCVRDataType that
            ''' WriteDataToBINFile writes for temperatures, heats, conductances and capacitances.
            ''' </summary>
            Public Enum UnitID As Byte
                K = 0
                W = 1
                E = 2
                F = 12
            End Enum

            ''' <summary>
            ''' Starts with the defaults of Clear and conversion tables that convert nothing: each
            ''' same-unit pair of the 7 categories scales by 1 and offsets by 0.
            ''' </summary>
            Public Sub New()
                Clear()
                ReDim ConversionArray(6, 10, 10, 1)
                ReDim ConversionUnits(6, 10)
                For i As Integer = 0 To 6
                    For j As Integer = 0 To 10
                        ConversionArray(i, j, j, 0) = 1.0!
                    Next
                Next
            End Sub

            Public Sub GetCSVData(Optional ByVal ValidDataSet As ValidData = ValidData.AllData, Optional ByRef FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, Optional ByRef Progress As ProgressBar = Nothing, Optional ByRef RemoveCase As Boolean = True, Optional ByVal RadkFile As String = "")
                Throw New NotImplementedException("GetCSVData is written by issue 6")
            End Sub

        End Class
    End Class
End Class
