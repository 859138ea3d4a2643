''' <summary>
''' Checks ToCSV.ConvertFile, which takes a parameter switch and an output file name as one command
''' line and writes name.csv. That file has a header row of time steps and one row per node or
''' conductor. The inputs cover SINDA85 pages, TMG blocks that each start at a -99999 line, and ESA
''' conductor listings, all passed with the same kind of switch. One test reads a CSV back directly
''' through tarpDataSet.GetCSVData.
''' </summary>
Public Class ToCSVTests
    Inherits TestFolder

    <Fact>
    Public Sub Sinda85TemperaturesBecomeCsvRows()
        Write("RUN.OUT", "                 Cullimore and Ring Technologies, Inc.", " FWDBCK",
              " PROBLEM TIME =   0.00000    VS. TIMEND = 200.0", " SUBMODEL NAME = X",
              " T     1=  20.0      T     2=  30.0",
              " PROBLEM TIME =   100.0    VS. TIMEND = 200.0", " SUBMODEL NAME = X",
              " T     1=  21.0      T     2=  31.0")
        ToCSV.ToCSV.ConvertFile("-T RUN.OUT")
        Assert.Equal({"Node#,0.00000,100.0", "X.1,20.0,21.0", "X.2,30.0,31.0"}, Read("RUN.csv"))
    End Sub

    <Fact>
    Public Sub Sinda85TimeRepeatedAtPageSplitKeepsOneColumn()
        ' Time 0.0 appears twice because its nodes span two pages, and both parts must land in a
        ' single 0.0 column.
        Write("RUN.OUT", " Cullimore and Ring Technologies, Inc.", " FWDBCK", " PROBLEM TIME = 0.0 VS. TIMEND = 9", " SUBMODEL NAME = X",
              " T     1=  20.0", " PROBLEM TIME = 0.0 VS. TIMEND = 9", " SUBMODEL NAME = X", " T     2=  30.0",
              " PROBLEM TIME = 9.0 VS. TIMEND = 9", " SUBMODEL NAME = X", " T     1=  21.0      T     2=  31.0")
        ToCSV.ToCSV.ConvertFile("-T RUN.OUT")
        Assert.Equal({"Node#,0.0,9.0", "X.1,20.0,21.0", "X.2,30.0,31.0"}, Read("RUN.csv"))
    End Sub

    <Fact>
    Public Sub TmgBlocksBecomeColumnsWithFullNodeNames()
        ' Each -99999 line starts a block whose second field is the time, and bare node numbers
        ' stay without a submodel prefix.
        Write("RUN.OUT", "-99999 0.0", "101 20.0", "102 30.0", "-99999 10.0", "101 21.0", "102 31.0")
        ToCSV.ToCSV.ConvertFile("-T RUN.OUT")
        Assert.Equal({"Node#,0.0,10.0", "101,20.0,21.0", "102,30.0,31.0"}, Read("RUN.csv"))
        Write("ONE.OUT", "-99999 5.0", "101 20.0")
        ToCSV.ToCSV.ConvertFile("-T ONE.OUT")
        Assert.Equal({"Node#,5.0", "101,20.0"}, Read("ONE.csv"))
    End Sub

    <Fact>
    Public Sub MoreThan1001TimeStepsAllBecomeColumns()
        Dim Lines As New List(Of String) From {" Cullimore and Ring Technologies, Inc.", " FWDBCK"}
        Dim Times As New List(Of String)
        ' Times 0 to 1004 give 1005 columns, which is more than 1001.
        For i = 0 To 1004
            Lines.AddRange({" PROBLEM TIME = " & i & " VS. TIMEND = 2000", " SUBMODEL NAME = X", " T     1=  " & i})
            Times.Add(i.ToString)
        Next
        Write("RUN.OUT", Lines.ToArray)
        ToCSV.ToCSV.ConvertFile("-T RUN.OUT")
        Assert.Equal({"Node#," & String.Join(",", Times), "X.1," & String.Join(",", Times)}, Read("RUN.csv"))
    End Sub

    <Fact>
    Public Sub EsablkConductorsKeepNodeNumbersAndSubmodelNames()
        ' The "Z1 =" and "= PANEL" lines rename Z1 to PANEL, so GL(Z1:13,Z1:20) = 5.0 becomes
        ' (PANEL.13;PANEL.20),5.0. Only that conductor appears in the expected rows.
        Write("RUN.OUT", " EUROPEAN  SPACE  AGENCY", " SOLVIT", " GL(Z1:13,Z1:20) = 5.0", " GR(Z1:14,Z1:7) = 2.0",
              " Z1 =", " = PANEL")
        ToCSV.ToCSV.ConvertFile("-G RUN.OUT")
        Assert.Equal({"Cond#,SS", "(PANEL.13;PANEL.20),5.0"}, Read("RUN.csv"))
    End Sub

    <Fact>
    Public Sub CsvSourceKeepsRowNamesAndOneTimestepPerLabel()
        Write("RUN.CSV", "Node#,0.0,10.0", "X.1,20.0,21.0", "X.2,30.0,31.0")
        Dim Data As New ToCSV.tarpDataSet With {.SourceFile = Path.Combine(Folder, "RUN.CSV"), .SourceFormat = "CSV", .SourceParameter = "T"}
        Data.GetCSVData()
        Assert.Equal({"X.1", "X.2"}, Data.NodeList)
        Assert.Equal({"0.0", "10.0"}, Data.TimeSteps)
    End Sub

    <Fact>
    Public Sub MissingInputAndHelpPrintToConsole()
        ' A switch with no file name also reports a missing input.
        ToCSV.ToCSV.ConvertFile("-T")
        Assert.Contains("Input File not found", Output.ToString)
        ToCSV.ToCSV.ConvertFile("-T NONE.OUT")
        Assert.Contains("Input File not found", Output.ToString)
        ToCSV.ToCSV.ConvertFile("/?")
        Assert.Contains("Usage: ToCSV.exe -parameter filename", Output.ToString)
    End Sub
End Class
