' Loads thermal model results into the datasets of one binary heat-map entry, either from two
' binary cover files or from the model's text output and input files. CompareBHFData walks each
' cover file with a byte offset: it peeks one marker byte, lets a dataset read the section when
' the marker matches, and moves the offset past that section. Sections are checked in a fixed
' order: temperatures, heats, conductances, capacitances, then the network. LoadData instead
' points Temps, Heats and Conds at TMMOutputFile and loads them in that order, so that Heats and
' Conds can copy the time-step mask from Temps. It then reads the network from TMMInputFile.
Imports Common
Imports System.IO

Partial Public Class tarpSession
    Inherits Control

#Region " BHF Data Class "
    Partial Public Class tarpBinaryHeatMapCollection
        Inherits CollectionBase
        Partial Public Class tarpBinaryHeatMap
            Public FileName As String

            ''' <summary>
            ''' LoadData copies this into SourceFormat on each dataset and into FileType on the
            ''' network, so one format string governs both the output and input reads.
            ''' </summary>
            Public TMMFormat As String
            ''' <summary>
            ''' LoadData uses this as the FileName of the new ThermalModel it reads at the end.
            ''' </summary>
            Public TMMInputFile As String
            ''' <summary>
            ''' LoadData uses this as the default source file for Temps, Heats and Conds when their
            ''' own SourceFile is empty or Nothing.
            ''' </summary>
            Public TMMOutputFile As String

            ''' <summary>
            ''' Dataset for Temperatures
            ''' </summary>
            Public Temps As tarpDataSetCollection.tarpDataSet

            ''' <summary>
            ''' Dataset for Heats
            ''' </summary>
            Public Heats As tarpDataSetCollection.tarpDataSet

            ''' <summary>
            ''' LoadData fills this from the same output file as Temps, using parameter G.
            ''' </summary>
            Public Conds As tarpDataSetCollection.tarpDataSet

            Public Caps As tarpDataSetCollection.tarpDataSet

            ''' <summary>
            ''' Dataset for Physical Network
            ''' </summary>
            Public TMMNetwork As ThermalModel

            ''' <summary>
            ''' Compares the two covers, only works for NON integrated.
            ''' </summary>
            Public Overloads Sub CompareBHFData(ByVal CoverFilename1 As String, ByVal CoverFilename2 As String, Optional ByVal IsGroup As Boolean = True)

                ' Each section of each file goes into its own local dataset, so the instance's
                ' dataset fields are not filled by this method. Only the shared IsRunning flag and
                ' the log stream outside the method are touched.
                Dim Temps1 As tarpDataSetCollection.tarpDataSet
                Dim Temps2 As tarpDataSetCollection.tarpDataSet
                Dim Heats1 As tarpDataSetCollection.tarpDataSet
                Dim Heats2 As tarpDataSetCollection.tarpDataSet
                Dim Conds1 As tarpDataSetCollection.tarpDataSet
                Dim Conds2 As tarpDataSetCollection.tarpDataSet
                Dim Caps1 As tarpDataSetCollection.tarpDataSet
                Dim Caps2 As tarpDataSetCollection.tarpDataSet

                Dim Cover1 As New tarpDataSetCollection.tarpDataSet
                ' Byte offset into CoverFilename1 of the next section marker. It starts at 0 and
                ' only moves forward, by the value ReadHeaderFromBINFile returns.
                Dim CoverPtr1 As Integer

                ' Offset into CoverFilename2, advanced independently, so the two files may differ
                ' in section sizes or in which sections they contain.
                Dim CoverPtr2 As Integer

                Dim ConvertRetval As Integer
                Dim bit As Integer

                Dim fso As New Common.FSO2
                Dim nf As System.IO.FileStream
                Dim line As String
                Dim ifile As Integer
                Dim ifile2 As Integer
                Dim v1 As String
                Dim v2 As String
                Dim ts2 As Integer
                Dim parts As String()
                Dim node As String
                ' Scratch alias for whichever dataset is being filled. As a local, it shadows the
                ' class's Temps field, so that field is not changed here.
                Dim Temps As tarpDataSetCollection.tarpDataSet
                Dim reader As StreamReaderPlus

                Dim Network1 As New ThermalModel
                Dim Network2 As New ThermalModel

                ' Each log write is flushed straight away, so the last completed step is on disk
                ' even if a later read throws.
                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("Loading BHF Data in function")
                    CoverLogStream.Flush()
                End If

                'Load Temps
                If (IsNothing(Temps1)) Then
                    ' Temps1 is an unassigned local at this point, so this creates the dataset
                    ' that receives the first file's temperature section.
                    Temps1 = New tarpDataSetCollection.tarpDataSet
                End If

                Temps1.SheetName = "Temp1"
                Temps = Temps1

                CoverPtr1 = 0
                ' The stream is opened only to peek the single marker byte at the offset. It is
                ' closed before the dataset reopens the file by name. FileShare.ReadWrite allows
                ' the file to be open for writing elsewhere at the same time.
                nf = New System.IO.FileStream(CoverFilename1, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                nf.Position = CoverPtr1
                ' A K marker at the current offset means a temperature section starts here. Any
                ' other byte skips the section and leaves CoverPtr1 unchanged.
                If (nf.ReadByte() = tarpDataSetCollection.tarpDataSet.UnitID.K) Then
                    nf.Close()
                    Temps.ReadDataFromBINFile(CoverFilename1, CoverPtr1)
                    ' The pointer advances only when at least one node was read. Otherwise the
                    ' next marker is read at this same offset.
                    If Temps.NoNodes > 0 Then
                        ' The returned value is added to the offset, so the next marker is read
                        ' just past this section. Example: with a section at offset 0 and a return
                        ' of 1200, CoverPtr1 becomes 1200, and the W check below reads the byte at
                        ' 1200.
                        CoverPtr1 += Temps.ReadHeaderFromBINFile(CoverFilename1, CoverPtr1)
                    End If
                Else
                    nf.Close()
                End If
                Temps = Nothing
                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("LoadBHFData: Loaded Temps")
                    CoverLogStream.Flush()
                End If

                'Load Temps2
                If (IsNothing(Temps2)) Then
                    Temps2 = New tarpDataSetCollection.tarpDataSet
                End If

                Temps2.SheetName = "Temp2"
                Temps = Temps2

                ' The second file is scanned exactly like the first, starting again from offset 0.
                CoverPtr2 = 0
                nf = New System.IO.FileStream(CoverFilename2, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                nf.Position = CoverPtr2
                If (nf.ReadByte() = tarpDataSetCollection.tarpDataSet.UnitID.K) Then
                    nf.Close()
                    Temps.ReadDataFromBINFile(CoverFilename2, CoverPtr2)
                    If Temps.NoNodes > 0 Then
                        CoverPtr2 += Temps.ReadHeaderFromBINFile(CoverFilename2, CoverPtr2)
                    End If
                Else
                    nf.Close()
                End If
                Temps = Nothing
                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("LoadBHFData: Loaded Temps")
                    CoverLogStream.Flush()
                End If


                'Load Heats
                If (IsNothing(Heats1)) Then
                    Heats1 = New tarpDataSetCollection.tarpDataSet
                End If
                Heats1.SheetName = "Heat1"
                Temps = Heats1

                nf = New System.IO.FileStream(CoverFilename1, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                nf.Position = CoverPtr1
                ' The W check uses whatever offset the temperature step left. Example: if a file
                ' holds W then E sections, the K check fails at 0, CoverPtr1 stays 0, and the
                ' heats section is read from 0.
                If (nf.ReadByte() = tarpDataSetCollection.tarpDataSet.UnitID.W) Then
                    nf.Close()
                    Temps.ReadDataFromBINFile(CoverFilename1, CoverPtr1)
                    If Temps.NoNodes > 0 Then
                        CoverPtr1 += Temps.ReadHeaderFromBINFile(CoverFilename1, CoverPtr1)
                    End If
                Else
                    nf.Close()
                End If
                Temps = Nothing
                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("LoadBHFData: Loaded Heats")
                    CoverLogStream.Flush()
                End If


                'Load Heats2
                If (IsNothing(Heats2)) Then
                    Heats2 = New tarpDataSetCollection.tarpDataSet
                End If
                Heats2.SheetName = "Heat2"
                Temps = Heats2

                nf = New System.IO.FileStream(CoverFilename2, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                nf.Position = CoverPtr2
                If (nf.ReadByte() = tarpDataSetCollection.tarpDataSet.UnitID.W) Then
                    nf.Close()
                    Temps.ReadDataFromBINFile(CoverFilename2, CoverPtr2)
                    If Temps.NoNodes > 0 Then
                        CoverPtr2 += Temps.ReadHeaderFromBINFile(CoverFilename2, CoverPtr2)
                    End If
                Else
                    nf.Close()
                End If
                Temps = Nothing
                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("LoadBHFData: Loaded Heats")
                    CoverLogStream.Flush()
                End If


                'load Conds
                If (IsNothing(Conds1)) Then
                    Conds1 = New tarpDataSetCollection.tarpDataSet
                End If
                Conds1.SheetName = "Conds"
                Temps = Conds1

                nf = New System.IO.FileStream(CoverFilename1, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                nf.Position = CoverPtr1
                ' An E marker at the current offset starts a conductance section. It can only be
                ' found after any K and W sections have been consumed.
                If (nf.ReadByte() = tarpDataSetCollection.tarpDataSet.UnitID.E) Then
                    nf.Close()
                    Temps.ReadDataFromBINFile(CoverFilename1, CoverPtr1)
                    If Temps.NoNodes > 0 Then
                        CoverPtr1 += Temps.ReadHeaderFromBINFile(CoverFilename1, CoverPtr1)
                    End If
                Else
                    nf.Close()
                End If
                Temps = Nothing
                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("LoadBHFData: Loaded Conds")
                    CoverLogStream.Flush()
                End If


                'Load Conds2
                If (IsNothing(Conds2)) Then
                    Conds2 = New tarpDataSetCollection.tarpDataSet
                End If
                Conds2.SheetName = "Conds"
                Temps = Conds2

                nf = New System.IO.FileStream(CoverFilename2, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                nf.Position = CoverPtr2
                If (nf.ReadByte() = tarpDataSetCollection.tarpDataSet.UnitID.E) Then
                    nf.Close()
                    Temps.ReadDataFromBINFile(CoverFilename2, CoverPtr2)
                    If Temps.NoNodes > 0 Then
                        CoverPtr2 += Temps.ReadHeaderFromBINFile(CoverFilename2, CoverPtr2)
                    End If
                Else
                    nf.Close()
                End If
                Temps = Nothing
                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("LoadBHFData: Loaded Conds")
                    CoverLogStream.Flush()
                End If


                'load Caps1
                If (IsNothing(Caps1)) Then
                    Caps1 = New tarpDataSetCollection.tarpDataSet
                End If
                Caps1.SheetName = "Cap1"
                Temps = Caps1

                nf = New System.IO.FileStream(CoverFilename1, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                nf.Position = CoverPtr1
                ' An F marker starts a capacitance section, the last dataset section before the
                ' network.
                If (nf.ReadByte() = tarpDataSetCollection.tarpDataSet.UnitID.F) Then
                    nf.Close()
                    Temps.ReadDataFromBINFile(CoverFilename1, CoverPtr1)
                    If Temps.NoNodes > 0 Then
                        CoverPtr1 += Temps.ReadHeaderFromBINFile(CoverFilename1, CoverPtr1)
                    End If
                Else
                    nf.Close()
                End If
                Temps = Nothing
                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("LoadBHFData: Loaded Caps")
                    CoverLogStream.Flush()
                End If


                'Load Caps2
                If (IsNothing(Caps2)) Then
                    Caps2 = New tarpDataSetCollection.tarpDataSet
                End If
                Caps2.SheetName = "Cap2"
                Temps = Caps2

                nf = New System.IO.FileStream(CoverFilename2, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                nf.Position = CoverPtr2
                If (nf.ReadByte() = tarpDataSetCollection.tarpDataSet.UnitID.F) Then
                    nf.Close()
                    Temps.ReadDataFromBINFile(CoverFilename2, CoverPtr2)
                    If Temps.NoNodes > 0 Then
                        CoverPtr2 += Temps.ReadHeaderFromBINFile(CoverFilename2, CoverPtr2)
                    End If
                Else
                    nf.Close()
                End If
                Temps = Nothing

                ' The conductance datasets are released and a collection is forced before the
                ' networks are read, which frees their memory for the network loads. The
                ' temperature, heat and capacitance datasets stay referenced until the method
                ' ends.
                Conds1 = Nothing
                Conds2 = Nothing
                GC.Collect()
                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("LoadBHFData: Loaded Caps")
                    CoverLogStream.Flush()
                End If


                'Load the Network
                nf = New System.IO.FileStream(CoverFilename1, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                nf.Position = CoverPtr1
                ' The byte is kept in bit because it is compared against two markers: a group
                ' network and a component network both start a network section.
                bit = nf.ReadByte()
                If (bit = tarpFileUnitID.Network_Group) Or (bit = tarpFileUnitID.Network_Component) Then
                    nf.Close()
                    ' IsRunning is raised only around the network read. If ReadFromBinaryFile
                    ' throws, the flag stays True.
                    IsRunning = True
                    Network1.ReadFromBinaryFile(CoverFilename1, CoverPtr1)
                    IsRunning = False
                Else
                    ' When no network marker is found, the model is dropped. Network1 being
                    ' Nothing therefore means the file had no network section at the offset
                    ' reached.
                    Network1 = Nothing
                    nf.Close()
                End If
                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("LoadBHFData: Loaded Network")
                    CoverLogStream.Flush()
                End If

                ' The second file's network is located at CoverPtr2, which reflects only the
                ' sections found in that file.
                nf = New System.IO.FileStream(CoverFilename2, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                nf.Position = CoverPtr2
                bit = nf.ReadByte()
                If (bit = tarpFileUnitID.Network_Group) Or (bit = tarpFileUnitID.Network_Component) Then
                    nf.Close()
                    IsRunning = True
                    Network2.ReadFromBinaryFile(CoverFilename2, CoverPtr2)
                    IsRunning = False
                Else
                    Network2 = Nothing
                    nf.Close()
                End If
                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("LoadBHFData: Loaded Network")
                    CoverLogStream.Flush()
                End If


            End Sub


            ''' <summary>
            ''' Configures Temps, Heats and Conds and a fresh network from the TMM fields, then
            ''' loads all four. FormOutput, Status and Progress are passed unchanged to every
            ''' loader.
            ''' </summary>
            Public Overloads Sub LoadData(Optional ByRef FormOutput As Boolean = False, _
                                        Optional ByRef Status As StatusBar = Nothing, _
                                        Optional ByRef Progress As ProgressBar = Nothing, _
                                        Optional ByRef LocalGroups As tarpGroupCollection = Nothing)
                Dim ConvertRetval As Integer
                Dim TotalNodes As Integer
                Dim TotalComps As Integer
                Dim TotalGroups As Integer
                Dim TxtFileName As String
                Dim TxtTempFileName As String

                Dim fso As New Common.FSO2
                Dim nf As System.IO.FileStream
                Dim line As String
                Dim line2 As String
                Dim ifile As Integer
                Dim ifile2 As Integer
                Dim Pos As Integer
                Dim Pos2 As Integer
                Dim Temp As Double
                Dim s As String
                Dim v1 As String
                Dim v2 As String
                Dim parts As String()
                Dim ts2 As Integer
                Dim node As String
                Dim idata As Integer
                Dim data As Double
                Dim reader As StreamReaderPlus
                Dim Network As ThermalModel

                Dim i As Integer

                'Load Temps
                If (IsNothing(CoverLogStream) = False) Then
                    CoverLogStream.WriteLine("Loading BHF Data in function")
                    CoverLogStream.Flush()
                End If
                ' An existing dataset is reused, so a SourceFile set before this call is kept.
                If (IsNothing(Temps)) Then
                    Temps = New tarpDataSetCollection.tarpDataSet
                End If
                Temps.SheetName = "Temp"
                ' In VB a Nothing string compares equal to "", so the fallback to TMMOutputFile
                ' applies whenever no source file has been chosen.
                If Temps.SourceFile = "" Or IsNothing(Temps.SourceFile) Then
                    Temps.SourceFile = TMMOutputFile
                End If
                Temps.SourceFormat = TMMFormat
                ' All three datasets may read the same output file. They are told apart by this
                ' parameter letter: T here, Q for heats, G for conductances.
                Temps.SourceParameter = "T"

                'load Heats
                If (IsNothing(Heats)) Then
                    Heats = New tarpDataSetCollection.tarpDataSet
                End If
                Heats.SheetName = "Heat"
                If Heats.SourceFile = "" Or IsNothing(Heats.SourceFile) Then
                    Heats.SourceFile = TMMOutputFile
                End If
                Heats.SourceFormat = TMMFormat
                Heats.SourceParameter = "Q"

                'load Conds
                If (IsNothing(Conds)) Then
                    Conds = New tarpDataSetCollection.tarpDataSet
                End If
                Conds.SheetName = "Cond"
                If Conds.SourceFile = "" Or IsNothing(Conds.SourceFile) Then
                    Conds.SourceFile = TMMOutputFile
                End If
                Conds.SourceFormat = TMMFormat
                Conds.SourceParameter = "G"

                If IsNothing(TMMNetwork) Then
                    TMMNetwork = New ThermalModel
                End If
                ' TMMNetwork is replaced on every call, even when one already existed, so any
                ' previously read network is discarded.
                TMMNetwork = New ThermalModel
                TMMNetwork.FileType = TMMFormat
                TMMNetwork.FileName = TMMInputFile

                ' Temps has to load first, because the Heats and Conds time-step masks below are
                ' copied from the array this call produces.
                Temps.GetCSVData(tarpDataSetCollection.tarpDataSet.ValidData.AllData, FormOutput, Status, Progress, True)
                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("LoadData: Loaded Temps")
                    CoverLogStream.Flush()
                End If

                Heats.GetCSVData(tarpDataSetCollection.tarpDataSet.ValidData.AllData, FormOutput, Status, Progress, True)
                ' A new array sized from Temps is built and filled element by element, overwriting
                ' whatever GetCSVData set. Heats then uses the same time-step mask as Temps
                ' without sharing the array itself. Example: if Temps has 5 flags (upper bound 4),
                ' Heats gets a new 5-element array with the same True/False pattern.
                Heats.OutputTimeStepsBool = New Boolean(Temps.OutputTimeStepsBool.GetUpperBound(0)) {}
                For i = 0 To Heats.OutputTimeStepsBool.GetUpperBound(0)
                    Heats.OutputTimeStepsBool(i) = Temps.OutputTimeStepsBool(i)
                Next
                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("LoadData: Loaded Heats")
                    CoverLogStream.Flush()
                End If

                Conds.GetCSVData(tarpDataSetCollection.tarpDataSet.ValidData.AllData, FormOutput, Status, Progress, True)
                ' Same copy for the conductances, again sized from Temps, so all three datasets
                ' agree on which time steps are output.
                Conds.OutputTimeStepsBool = New Boolean(Temps.OutputTimeStepsBool.GetUpperBound(0)) {}
                For i = 0 To Conds.OutputTimeStepsBool.GetUpperBound(0)
                    Conds.OutputTimeStepsBool(i) = Temps.OutputTimeStepsBool(i)
                Next

                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("LoadData: Loaded Conds")
                    CoverLogStream.Flush()
                End If

                ' The network is read last, from TMMInputFile in TMMFormat as set above, with the
                ' same output and progress controls as the datasets.
                TMMNetwork.ReadModel(True, True, False, FormOutput, Status, Progress)
                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("LoadData: Loaded Network")
                    CoverLogStream.Flush()
                End If

            End Sub
        End Class
    End Class
#End Region

End Class
