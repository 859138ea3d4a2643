Imports ToCVR.tarpSession.tarpDataSetCollection

Public Class ToCVRTests
    Inherits TestFolder

    Private Shared ReadOnly Sinda85() As String = {"                 Cullimore and Ring Technologies, Inc.", " FWDBCK",
        " PROBLEM TIME =   0.00000    VS. TIMEND = 200.0", " SUBMODEL NAME = A", " T     1=  20.0      T     2=  30.0",
        " SUBMODEL NAME = B", " T     7=  5.0",
        " PROBLEM TIME =   100.0    VS. TIMEND = 200.0", " SUBMODEL NAME = A", " T     1=  21.0      T     2=  30.0",
        " SUBMODEL NAME = B", " T     7=  6.0",
        " PROBLEM TIME =   200.0    VS. TIMEND = 200.0", " SUBMODEL NAME = A", " T     1=  22.0      T     2=  30.0",
        " SUBMODEL NAME = B", " T     7=  7.0"}

    Private Function Section(ByVal Cvr As String, ByVal Location As Integer) As tarpDataSet
        Section = New tarpDataSet
        Section.ReadDataFromBINFile(Cvr, Location)
    End Function

    <Fact>
    Public Sub TemperaturesReadBackFromCvr()
        Write("RUN.OUT", Sinda85)
        ToCVR.ToCVR.ConvertToCVR("-T RUN.OUT")
        Dim T = Section("RUN.cvr", 0)
        Assert.Equal("T", T.SourceParameter)
        Assert.Equal({"0", "100", "200"}, T.TimeSteps.Take(3))
        Assert.Equal(20.0!, T.GetDataPoint(T.GetNodeIndex("A.1"), 0))
        Assert.Equal(22.0!, T.GetDataPoint(T.GetNodeIndex("A.1"), 2))
        Assert.Equal(30.0!, T.GetDataPoint(T.GetNodeIndex("A.2"), 1))
        Assert.Equal(6.0!, T.GetDataPoint(T.GetNodeIndex("B.7"), 1))
    End Sub

    <Fact>
    Public Sub UsageForHelpAndNoArguments()
        ToCVR.ToCVR.ConvertToCVR("/?")
        ToCVR.ToCVR.ConvertToCVR("")
        Assert.Equal(2, Output.ToString.Split({"Usage: "}, StringSplitOptions.None).Length - 1)
    End Sub
End Class
