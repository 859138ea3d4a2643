Partial Public Class tarpSession
    Inherits Control

    Public Enum OnOff As Byte
        Off = 0
        [On] = 1
    End Enum

    ''' <summary>
    ''' The first byte of a network block in a .cvr file: 11 for the group network that
    ''' MakeBinaryHeatmap writes, 16 for the component network of ThermalModel.WriteToBinaryFile.
    ''' </summary>
    Public Enum tarpFileUnitID As Byte
        Network_Group = 11
        Network_Component = 16
    End Enum

    ''' <summary>
    ''' Creates the session's collections, empty, and reads SessionFile into them when one is named.
    ''' </summary>
    Public Sub New(ByVal SessionFile As String)
        tarpDataSets = New tarpDataSetCollection
        tarpGroups = New tarpGroupCollection
        tarpParameters = New tarpParameterCollection
        tarpPlots = New tarpPlotCollection
        tarpStripCharts = New tarpStripChartCollection
        tarpTables = New tarpTableCollection
        tarpGraphicalTables = New tarpGraphicalTableCollection
        tarpRadkManipulations = New tarpRadkManipulationCollection
        tarpRadkSynchronizations = New tarpRadkSynchronizationCollection
        tarpRadkCompares = New tarpRadkCompareCollection
        tarpBackloads = New tarpBackloadCollection
        tarpBinaryHeatmaps = New tarpBinaryHeatMapCollection
        tarpStaticHeatmaps = New tarpStaticHeatMapCollection
        tarpWorkBookProperties = New tarpWorkBookProperty
        ' The additional files, which look for Unit_Conversion.csv, belong to a session read
        ' from a file.
        If SessionFile <> "" Then
            AdditionalFiles = New tarpAdditionalFiles
            ReadSession(SessionFile)
        End If
    End Sub

    Partial Public Class tarpGroupCollection
        Inherits CollectionBase
        Public LinearCombinationCalc As Object
    End Class

    Partial Public Class tarpBackloadCollection
        Inherits CollectionBase

        Partial Public Class tarpBackload
            Public Sub ReadFromSession(ByRef SessionFile As StreamReaderPlus)
                Throw New NotImplementedException("TODO")
            End Sub
        End Class
    End Class

    Partial Public Class tarpPreference
        Public Sub LoadPreferences()
            Throw New NotImplementedException("TODO")
        End Sub
    End Class
End Class
