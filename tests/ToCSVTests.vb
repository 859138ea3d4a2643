Public Class ToCSVTests
    Inherits TestFolder

    <Fact>
    Public Sub Sinda85TemperaturesBecomeCsvRows()
        Write("RUN.OUT", "                 Cullimore and Ring Technologies, Inc.", " FWDBCK",
              " PROBLEM TIME =   0.00000    VS. TIMEND = 200.0", " SUBMODEL NAME = X",
              " T     1=  20.0      T     2=  30.0",
              " PROBLEM TIME =   100.0    VS. TIMEND = 200.0", " SUBMODEL NAME = X",
              " T     1=  21.0      T     2=  31.0")
        ToCSV.Module1.ConvertFile("-T RUN.OUT")
        Assert.Equal({"Node#,0.00000,100.0", "X.1,20.0,21.0", "X.2,30.0,31.0"}, Read("RUN.csv"))
    End Sub

    <Fact>
    Public Sub MissingInputAndHelpPrintToConsole()
        ToCSV.Module1.ConvertFile("-T NONE.OUT")
        Assert.Contains("Input File not found", Output.ToString)
        ToCSV.Module1.ConvertFile("/?")
        Assert.Contains("Usage: ToCSV.exe -parameter filename", Output.ToString)
    End Sub
End Class
