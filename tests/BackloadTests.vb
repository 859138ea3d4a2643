Imports ToCVR.tarpSession.tarpDataSetCollection

''' <summary>
''' Runs the ToCVR converter on small input files and checks the backload and sink sections it
''' writes into the .cvr file. Each test calls WriteInputs first, because the conversion reads those
''' files by relative name. It then calls ConvertToCVR with a command line and passes the resulting
''' file to Sections, which splits it by section type byte so that values can be read through
''' ToCVRTests. The assertions expect section 14 to hold backloads and section 15 sinks. Section 0
''' is the only one left when the optional inputs are missing.
''' </summary>
Public Class BackloadTests
    Inherits TestFolder

    Private Const Sigma As Double = 0.0000000567, Offset As Double = 273.15

    ' Steady state, then times 0 and 10; A.1 and A.2 see each other through a radk of 0.5, and
    ' A.1 has a heat rate of 5, given by SINDA85 (RUN.HRT) or Thermal Desktop (TD.HRT).
    Private Sub WriteInputs()
        ' The three records give three time points: k = 0 is the steady state at time 0, k = 1 the
        ' transient start at time 0, and k = 2 time 10, matching the three entries of the T and T2
        ' arrays in the theory.
        Write("RUN.OUT", " Cullimore and Ring Technologies, Inc.", " STDSTL", " PROBLEM TIME = 0.0 VS. TIMEND = 10", " SUBMODEL NAME = A", " T     1=  20.0      T     2=  30.0",
              " FWDBCK", " PROBLEM TIME = 0.0 VS. TIMEND = 10", " SUBMODEL NAME = A", " T     1=  20.0      T     2=  30.0",
              " PROBLEM TIME = 10.0 VS. TIMEND = 10", " SUBMODEL NAME = A", " T     1=  25.0      T     2=  35.0")
        Write("RUN.HRT", " Cullimore and Ring Technologies, Inc.", " STDSTL", " PROBLEM TIME = 0.0 VS. TIMEND = 10", " SUBMODEL NAME = A", " Q     1=  5.0",
              " FWDBCK", " PROBLEM TIME = 0.0 VS. TIMEND = 10", " SUBMODEL NAME = A", " Q     1=  5.0",
              " PROBLEM TIME = 10.0 VS. TIMEND = 10", " SUBMODEL NAME = A", " Q     1=  5.0")
        Write("RUN.RDK", "C Radks", "", "      -1, A.1, A.2, 0.5  $ A to A")
        ' TD.HRT gives the same heat rates as RUN.HRT, 5 on A.1 and 0 on A.2 at both times, so
        ' both cases of the theory expect identical results.
        Write("TD.HRT", "C SINDA/FLUINT data created with Thermal Desktop 6.2", "C", "HEADER ARRAY DATA, A", "C TIME ARRAY", "        1 = 0.0, 10.0",
              "C Heating rates for node A.1 solar albedo planetshine", "        2 = 5.0, 5.0",
              "C Heating rates for node A.2 solar albedo planetshine", "        3 = 0.0, 0.0", "C AVERAGE HEATING", "        4 = 5.0, 0.0", "C RELATIVE NODE STORAGE", "HEADER CARRAY DATA, A", "        5 = A, 1, 2")
    End Sub

    ''' <summary>The data set sections of a .cvr file by their type byte.</summary>
    Private Function Sections(ByVal Cvr As String) As Dictionary(Of Byte, tarpDataSet)
        Dim Found As New Dictionary(Of Byte, tarpDataSet)
        Dim Location As Integer = 0
        Dim Bytes = File.ReadAllBytes(Cvr)
        Do While Location < Bytes.Length
            ' Byte 17 marks the radks section, whose length comes from the radks header reader;
            ' that section is skipped, not recorded. Any other byte is recorded under its type,
            ' with a later section of the same type replacing an earlier one, and the loop moves
            ' on by that header's length.
            If Bytes(Location) = 17 Then
                Location += CInt(New ToCVR.ThermalModel().ReadRadksHeaderFromBinaryFile(Cvr, Location))
            Else
                Found(Bytes(Location)) = ToCVRTests.Section(Cvr, Location)
                Location += New tarpDataSet().ReadHeaderFromBINFile(Cvr, Location, True)
            End If
        Loop
        Return Found
    End Function

    <Theory>
    <InlineData("RUN.HRT")>
    <InlineData("TD.HRT")>
    Public Sub BackloadsAndSinksAgreeWithTheRadks(ByVal HeatFile As String)
        WriteInputs()
        ToCVR.ToCVR.ConvertToCVR("-T RUN.OUT -H " & HeatFile & " -R RUN.RDK -BS 5.67E-8 273.15")
        Dim S = Sections("RUN.cvr")
        Dim T = {20.0, 20.0, 25.0}, T2 = {30.0, 30.0, 35.0}
        For k = 0 To 2
            ' Backload = sigma G (Tj + offset)^4; sink = ((backload + Q) / G / sigma)^(1/4) - offset.
            Dim BL1 = Sigma * 0.5 * (T2(k) + Offset) ^ 4, BL2 = Sigma * 0.5 * (T(k) + Offset) ^ 4
            Assert.Equal(BL1, ToCVRTests.Value(S(14), "A.1", k), 2)
            Assert.Equal(BL2, ToCVRTests.Value(S(14), "A.2", k), 2)
            Assert.Equal(((BL1 + 5) / 0.5 / Sigma) ^ 0.25 - Offset, ToCVRTests.Value(S(15), "A.1", k), 2)
            ' A.2 has no heat rate, so its sink simply undoes the backload formula and gives back
            ' A.1's temperature.
            Assert.Equal(T(k), ToCVRTests.Value(S(15), "A.2", k), 2)
        Next
        Assert.Equal({0.5!, 0.5!}, S(15).NodeWeighting)
    End Sub

    <Fact>
    Public Sub BackloadsOrSinksAloneWriteTheirOwnSectionWithDefaultConstants()
        WriteInputs()
        ToCVR.ToCVR.ConvertToCVR("-T RUN.OUT -H RUN.HRT -R RUN.RDK -B")
        Dim B = Sections("RUN.cvr")
        ' With -B alone the file holds sections 0, 1 and 14 but no sink section 15. The backload
        ' at time 10 (k = 2, A.2 at 35) still matches Sigma and Offset, so the default constants
        ' equal these values.
        Assert.Equal({0, 1, 14}, B.Keys.Select(Function(k) CInt(k)).OrderBy(Function(k) k))
        Assert.Equal(Sigma * 0.5 * (35.0 + Offset) ^ 4, ToCVRTests.Value(B(14), "A.1", 2), 2)
        ' The output file is copied under a new name so this conversion writes its own SNK.cvr,
        ' named after the output file, instead of reusing RUN.cvr.
        File.Copy("RUN.OUT", "SNK.OUT")
        ToCVR.ToCVR.ConvertToCVR("-T SNK.OUT -H RUN.HRT -R RUN.RDK -S")
        Assert.Equal({0, 1, 15}, Sections("SNK.cvr").Keys.Select(Function(k) CInt(k)).OrderBy(Function(k) k))
        ' Sigma alone: the offset keeps its default.
        File.Copy("RUN.OUT", "ONE.OUT")
        ToCVR.ToCVR.ConvertToCVR("-T ONE.OUT -H RUN.HRT -R RUN.RDK -BS 5.67E-8")
        Assert.Equal(Sigma * 0.5 * (35.0 + Offset) ^ 4, ToCVRTests.Value(Sections("ONE.cvr")(14), "A.1", 2), 2)
    End Sub

    <Fact>
    Public Sub AFileThatDoesNotExistLeavesItsSectionOut()
        WriteInputs()
        ' With the output file missing, no .cvr is written at all.
        ToCVR.ToCVR.ConvertToCVR("-T NOPE.OUT")
        Assert.Empty(Directory.GetFiles(Folder, "*.cvr"))
        For Each Missing In {"-N NOPE.INP", "-H NOPE.HRT", "-R NOPE.RDK"}
            ToCVR.ToCVR.ConvertToCVR("-T RUN.OUT " & Missing)
            ' Each missing optional file leaves only section 0, from the output file. Deleting
            ' RUN.cvr lets the next pass start fresh.
            Assert.Equal({CByte(0)}, Sections("RUN.cvr").Keys)
            File.Delete("RUN.cvr")
        Next
        ' Every section goes into the .cvr that the output file starts.
        ToCVR.ToCVR.ConvertToCVR("-H RUN.HRT")
        ' Without -T nothing is written, and the converter reports that no output file was found.
        Assert.Empty(Directory.GetFiles(Folder, "*.cvr"))
        Assert.Contains("ERROR: No TMM Output file found", Output.ToString)
    End Sub
End Class
