Imports ToCVR.tarpSession.tarpDataSetCollection

''' <summary>
''' Converts output files with ToCVR.ConvertToCVR and reads the .cvr back as tarpDataSet sections.
''' The temperature section is read at offset 0. Values are checked as Single through node indices,
''' along with the split into constant and varying nodes.
''' </summary>
Public Class ToCVRTests
    Inherits TestFolder

    ' SINDA85 output: A.1 and B.7 vary, A.2 holds 30 at every time.
    Private Shared ReadOnly Sinda85() As String = {" Cullimore and Ring Technologies, Inc.", " FWDBCK",
        " PROBLEM TIME = 0.0 VS. TIMEND = 200.0", " SUBMODEL NAME = A", " T     1=  20.0      T     2=  30.0", " SUBMODEL NAME = B", " T     7=  5.0",
        " PROBLEM TIME = 100.0 VS. TIMEND = 200.0", " SUBMODEL NAME = A", " T     1=  21.0      T     2=  30.0", " SUBMODEL NAME = B", " T     7=  6.0",
        " PROBLEM TIME = 200.0 VS. TIMEND = 200.0", " SUBMODEL NAME = A", " T     1=  22.0      T     2=  30.0", " SUBMODEL NAME = B", " T     7=  7.0"}

    ''' <summary>Reads the data set section at Location of a .cvr file.</summary>
    Friend Shared Function Section(ByVal Cvr As String, ByVal Location As Integer) As tarpDataSet
        Section = New tarpDataSet
        Section.ReadDataFromBINFile(Cvr, Location)
    End Function

    ''' <summary>
    ''' Asserts that the node exists before reading, so a missing name fails here instead of passing
    ''' -1 to GetDataPoint.
    ''' </summary>
    Friend Shared Function Value(ByVal Data As tarpDataSet, ByVal Node As String, ByVal TimeStep As Integer) As Single
        Dim Index = Data.GetNodeIndex(Node)
        Assert.NotEqual(-1, Index)
        Return Data.GetDataPoint(Index, TimeStep)
    End Function

    <Fact>
    Public Sub TemperaturesReadBackFromCvr()
        Write("RUN.OUT", Sinda85)
        ToCVR.ToCVR.ConvertToCVR("-T RUN.OUT")
        Dim T = Section("RUN.cvr", 0)
        Assert.Equal("T", T.SourceParameter)
        ' Times are compared as text, so "100.0" in the input comes back as "100". Only the first
        ' three are checked.
        Assert.Equal({"0", "100", "200"}, T.TimeSteps.Take(3))
        Assert.Equal({20.0!, 21.0!, 22.0!}, {Value(T, "A.1", 0), Value(T, "A.1", 1), Value(T, "A.1", 2)})
        Assert.Equal(30.0!, Value(T, "A.2", 1))
        Assert.Equal(6.0!, Value(T, "B.7", 1))
        ' A node whose value never changes is stored once, as a constant.
        Assert.Equal({"A.2"}, T.ConstantNodeList)
        Assert.Equal({"A.1", "B.7"}, T.VaryingNodeList)
    End Sub

    <Fact>
    Public Sub HeatRatesAddTheirSection()
        Write("RUN.OUT", Sinda85)
        Write("RUN.HRT", " Cullimore and Ring Technologies, Inc.", " FWDBCK", " PROBLEM TIME = 0.0 VS. TIMEND = 9", " SUBMODEL NAME = A",
              " Q     1=  4.0", " PROBLEM TIME = 9.0 VS. TIMEND = 9", " SUBMODEL NAME = A", " Q     1=  8.0")
        ToCVR.ToCVR.ConvertToCVR("-T RUN.OUT -H RUN.HRT")
        ' The heat-rate section is read at the offset that ReadHeaderFromBINFile returns for the
        ' header at 0.
        Dim Q = Section("RUN.cvr", New tarpDataSet().ReadHeaderFromBINFile("RUN.cvr", 0))
        Assert.Equal("Q", Q.SourceParameter)
        Assert.Equal({4.0!, 8.0!}, {Value(Q, "A.1", 0), Value(Q, "A.1", 1)})
    End Sub

    <Fact>
    Public Sub NamesWithoutSubmodelAreStoredWithAnEmptyOne()
        Write("RUN.OUT", "-99999 0.0", "101 20.0", "102 30.0", "-99999 10.0", "101 21.0", "102 30.0")
        ToCVR.ToCVR.ConvertToCVR("-T RUN.OUT")
        Dim T = Section("RUN.cvr", 0)
        ' Sorting makes the check independent of the stored order. Each TMG name gains an empty
        ' submodel and its dot.
        Assert.Equal({".101", ".102"}, T.NodeList.OrderBy(Function(n) n))
        Assert.Equal(21.0!, Value(T, ".101", 1))
    End Sub

    <Fact>
    Public Sub NodesAndTimestepsOnlyReadsNoValues()
        Write("RUN.OUT", Sinda85)
        Dim T As New tarpDataSet With {.SourceFile = "RUN.OUT", .SourceFormat = "SINDA85", .SourceParameter = "T"}
        ' Only names and the time-step count are read, so VaryingData stays Nothing.
        T.GetCSVData(tarpDataSet.ValidData.NodesAndTimestepsOnly)
        Assert.Equal({"A.1", "A.2", "B.7"}, T.NodeListSorted)
        Assert.Equal(3, T.NoTimesteps)
        Assert.Null(T.VaryingData)
    End Sub

    <Fact>
    Public Sub UsageForHelpAndNoArguments()
        ToCVR.ToCVR.ConvertToCVR("/?")
        ToCVR.ToCVR.ConvertToCVR("")
        ' Both /? and an empty command line print one usage message each.
        Assert.Equal(2, Output.ToString.Split({"Usage: "}, StringSplitOptions.None).Length - 1)
    End Sub
End Class
