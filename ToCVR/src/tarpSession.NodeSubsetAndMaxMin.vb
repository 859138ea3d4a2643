' Trims a data set to a requested subset of nodes, finds each node's, local group's and local
' parameter's extremes over the last cycle, and writes the data set's settings as a "[DataSet]"
' text block. MakeNodeSubset compacts NodeList and its parallel metadata arrays in place and
' rebuilds the constant and varying node tables. CalculateMaxMinOverLastCycle reads NodeList and
' NoNodes, which MakeNodeSubset rewrites. Both it and WriteToSession use LastCycleStart,
' LastCycleEnd and OutputTimeStepsBool to pick timesteps. The max/min pass changes the shared
' tarpPreference.OptimizeDataStorage setting while it runs and puts it back on both exit paths.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO
Partial Public Class tarpSession
	Inherits System.Windows.Forms.Control
	
	Partial Public Class tarpDataSetCollection
		Inherits System.Collections.CollectionBase
		
		Partial Public Class tarpDataSet
			
			Public NodeTypeList() As String  '(NoNodes) : String list indicating either L or G (Local or Generic)
			Public NodeNosI() As Integer '(NoNodes) : Integer list of node Numbers in the Session
			Public NodeSubmodelsI() As Short '(NoNodes) : Integer list of node Submodels in the Session
			Public NodeTypes() As Byte '(NoNodes) : Byte representation of NodeTypes (1 = L, 2 = G)
			
			''' <summary>
			''' Filled by CalculateMaxMinOverLastCycle at the position GetNodeIndex returns for each
			''' node; entries for which no selected timestep was seen keep the starting values of
			''' -1e10 and 1e10.
			''' </summary>
			Public MaxOverLastCycle() As Single '(0 To NoNodes - 1) : Largest value for each node over the last cycle
			Public MinOverLastCycle() As Single '(0 To NoNodes - 1) : Smallest value for each node over the last cycle
			
			Public LocalGroupData(,) As Single '(0 To LocalGroups - 1,0 To NoTimesteps - 1) : Data for each local group at each time step
			Public LocalParameterData(,) As Single '(0 To LocalParameter_1,0 To NoTimesteps - 1) : Data for each local parameter at each time step
			
			Public LocalGroupMaxOverLastCycle() As Single '(0 To LocalGroups - 1) : Largest value for each local group over the last cycle
			Public LocalGroupMinOverLastCycle() As Single '(0 To LocalGroups - 1) : Smallest value for each local group over the last cycle
			Public LocalParamMaxOverLastCycle() As Single '(0 To LocalParameters - 1) : Largest value for each local parameter over the last cycle
			Public LocalParamMinOverLastCycle() As Single '(0 To LocalParameters - 1) : Smallest value for each local parameter over the last cycle
			
			''' <summary>
			''' Keeps only the nodes named in NodesToOutput. It walks NodeList once, keeping each
			''' match at the next free slot. Example: NodeList {"A1","-B2","C3"} with NodesToOutput
			''' {"A1","B2"}, A1 constant and B2 varying, gives n=1, p=1, NodeList(0)="A1",
			''' NodeList(1)="-B2" and NoNodes=2.
			''' </summary>
			Public Sub MakeNodeSubset(ByVal NodesToOutput() As String)
				Dim q As Integer
				Dim tNoNodes As Integer
				Dim n As Integer
				Dim t As Integer
				Dim p As Integer
				Dim tTempString As String
				Dim TempIndex As Integer
				Dim TempIndex2 As Integer
				Dim TempIndexes() As Integer
				Dim TempData() As Single
				Dim TempStrings() As String
				Dim TempIndexes2() As Integer
				Dim TempStrings2() As String
				Dim TempData2(,) As Single
				With Me
					' An empty array (upper bound -1) passes this test, but a one-element list
					' leaves the data set unchanged.
					If NodesToOutput.GetUpperBound(0) <> 0 Then
						tNoNodes = 0
						n = 0
						p = 0
						' Temporary tables are sized to the full constant and varying lists,
						' because the kept entries are a subset of them.
						ReDim TempStrings(.ConstantNodeList.GetUpperBound(0))
						ReDim TempIndexes(.ConstantNodeList.GetUpperBound(0))
						ReDim TempData(.ConstantNodeList.GetUpperBound(0))
						ReDim TempStrings2(.VaryingNodeList.GetUpperBound(0))
						ReDim TempIndexes2(.VaryingNodeList.GetUpperBound(0))
						ReDim TempData2(.VaryingNodeList.GetUpperBound(0), .VaryingData.GetUpperBound(1))
						For q = 0 To .NodeList.GetUpperBound(0)
							' A leading "-" is stripped so that "-B2" in NodeList matches "B2" in
							' the request; any result other than -1 counts as found.
							tTempString = IIf(.NodeList(q).Substring(0, 1) = "-", .NodeList(q).Substring(1), .NodeList(q))
							If (Common.BinarySearch(tTempString, NodesToOutput, Common.CompareOptions.IgnoreCase, -1, 0) <> -1) Then
								tTempString = IIf(.NodeList(q).Substring(0, 1) = "-", .NodeList(q).Substring(1), .NodeList(q))
								' The stripped name is tried first, then the raw name with its
								' "-", so either spelling in ConstantNodeList is found.
								tNoNodes = Common.BinarySearch(tTempString, .ConstantNodeList, Common.CompareOptions.IgnoreCase, -1, 0)
								If tNoNodes = -1 Then tNoNodes = Common.BinarySearch(.NodeList(q), .ConstantNodeList, Common.CompareOptions.IgnoreCase, -1, 0)
								If tNoNodes <> -1 Then
									' The value is fetched through the old data index, but the new
									' index is just n, so after rebuilding each constant entry's
									' index equals its position.
									TempIndex = .ConstantNodeIndexes(tNoNodes)
									TempStrings(n) = .ConstantNodeList(tNoNodes)
									TempData(n) = .ConstantData(TempIndex)
									TempIndexes(n) = n
									' Compacting in place is possible because the write slot n + p
									' never passes the read slot q; entries not yet read are never
									' overwritten.
									.NodeList(n + p) = .NodeList(q)
									.NodeTypes(n + p) = .NodeTypes(q)
									.NodeTypeList(n + p) = .NodeTypeList(q)
									.NodeNosI(n + p) = .NodeNosI(q)
									.NodeSubmodelsI(n + p) = .NodeSubmodelsI(q)
									n = n + 1
								Else
									tTempString = IIf(.NodeList(q).Substring(0, 1) = "-", .NodeList(q).Substring(1), .NodeList(q))
									' Nodes not found among the constants are looked up among the
									' varying nodes, again stripped name first, then raw name.
									tNoNodes = Common.BinarySearch(tTempString, .VaryingNodeList, Common.CompareOptions.IgnoreCase, -1, 0)
									If tNoNodes = -1 Then tNoNodes = Common.BinarySearch(.NodeList(q), .VaryingNodeList, Common.CompareOptions.IgnoreCase, -1, 0)
									If tNoNodes = -1 Then System.Diagnostics.Debugger.Break()
									TempIndex = .VaryingNodeIndexes(tNoNodes)
									' Varying entries store the name without its "-", and their
									' whole time row is copied across every timestep column.
									TempStrings2(p) = IIf(.NodeList(q).Substring(0, 1) = "-", .NodeList(q).Substring(1), .NodeList(q))
									TempIndexes2(p) = p
									For TempIndex2 = 0 To .VaryingData.GetUpperBound(1)
										TempData2(p, TempIndex2) = .VaryingData(TempIndex, TempIndex2)
									Next
									.NodeList(n + p) = .NodeList(q)
									.NodeTypes(n + p) = .NodeTypes(q)
									.NodeTypeList(n + p) = .NodeTypeList(q)
									.NodeNosI(n + p) = .NodeNosI(q)
									.NodeSubmodelsI(n + p) = .NodeSubmodelsI(q)
									p = p + 1
								End If
							End If
						Next
						' ReDim without Preserve discards the old contents, which are refilled
						' from the temporaries; a count of zero gives an empty array. The timestep
						' count for VaryingData is read before it is reallocated.
						ReDim .ConstantNodeList(n - 1)
						ReDim .ConstantNodeIndexes(n - 1)
						ReDim .ConstantData(n - 1)
						ReDim .VaryingNodeList(p - 1)
						ReDim .VaryingNodeIndexes(p - 1)
						ReDim .VaryingData(p - 1, .VaryingData.GetUpperBound(1))
						For q = 0 To n - 1
							.ConstantNodeList(q) = TempStrings(q)
							.ConstantNodeIndexes(q) = TempIndexes(q)
							.ConstantData(q) = TempData(q)
						Next
						For q = 0 To p - 1
							.VaryingNodeList(q) = TempStrings2(q)
							.VaryingNodeIndexes(q) = TempIndexes2(q)
							For t = 0 To TempData2.GetUpperBound(1)
								.VaryingData(q, t) = TempData2(q, t)
							Next
						Next
						Erase TempStrings
						Erase TempIndexes
						Erase TempData
						Erase TempStrings2
						Erase TempIndexes2
						Erase TempData2
						' NodeList and its parallel arrays keep their old length; only the first n
						' + p entries are meaningful, and NoNodes bounds every later loop.
						.NoNodes = n + p
					End If
				End With
			End Sub
			''' <summary>
			''' Runs only for the four source formats tested below. It calls
			''' CalculateLocalGroupsAndParameters, scans the chosen timesteps, then applies unit
			''' conversion to the node results.
			''' </summary>
			Public Sub CalculateMaxMinOverLastCycle()
				Dim Temp As Single
				Dim CurNode As Integer
				Dim CurTime As Integer
				Dim i As Integer
				' The preference is saved so it can be restored on both the normal and the error
				' path.
				Dim OriginalOptimize As Object = tarpPreference.OptimizeDataStorage
				'Calculates the max and min over the last cycle for each node and local group
				'Copies local group data into the dataset.
				'Calculates max and min for local groups over the last cycle.
				'Operates on the DataPoint Array
				If ((SourceFormat <> "SINDA/G") And (SourceFormat <> "SINDA85") And (SourceFormat <> "ESABLK") And (SourceFormat <> "TAK2000")) Then Exit Sub
				With Me
					tarpPreference.OptimizeDataStorage = 0
					' Any runtime error from here on jumps to the handler, which restores the
					' preference and shows the error text.
					On Error GoTo CannotCalculateMaxMin
					CalculateLocalGroupsAndParameters()
					ReDim .MaxOverLastCycle(.NoNodes - 1)
					ReDim .MinOverLastCycle(.NoNodes - 1)
					ReDim .LocalGroupMaxOverLastCycle(.LocalGroupList.GetUpperBound(0))
					ReDim .LocalGroupMinOverLastCycle(.LocalGroupList.GetUpperBound(0))
					ReDim .LocalParamMaxOverLastCycle(.LocalParameterList.GetUpperBound(0))
					ReDim .LocalParamMinOverLastCycle(.LocalParameterList.GetUpperBound(0))
					For CurNode = 0 To .NoNodes - 1
						' Starting values of -1e10 and 1e10 let the first selected sample replace
						' them; if no timestep in the window is selected, they remain.
						.MaxOverLastCycle(CurNode) = -10000000000.0#
						.MinOverLastCycle(CurNode) = 10000000000.0#
					Next CurNode
					For CurNode = 0 To .LocalGroupList.GetUpperBound(0)
						.LocalGroupMaxOverLastCycle(CurNode) = -10000000000.0#
						.LocalGroupMinOverLastCycle(CurNode) = 10000000000.0#
					Next CurNode
					For CurNode = 0 To .LocalParameterList.GetUpperBound(0)
						.LocalParamMaxOverLastCycle(CurNode) = -10000000000.0#
						.LocalParamMinOverLastCycle(CurNode) = 10000000000.0#
					Next CurNode
					For CurNode = 0 To .NoNodes - 1
						' Results are stored at the index GetNodeIndex returns for the node name,
						' not at CurNode.
						i = .GetNodeIndex(.NodeList(CurNode))
						If i = -1 Then System.Diagnostics.Debugger.Break()
						' LastCycleStart and LastCycleEnd both equal to -1 mean the whole run;
						' otherwise the window is inclusive at both ends. Only timesteps flagged
						' in OutputTimeStepsBool count.
						If .LastCycleStart = -1 And .LastCycleEnd = -1 Then
							For CurTime = 0 To .NoTimesteps - 1
								If .OutputTimeStepsBool(CurTime) Then
									Temp = .GetDataPoint(i, CurTime)
									If Temp > .MaxOverLastCycle(i) Then .MaxOverLastCycle(i) = Temp
									If Temp < .MinOverLastCycle(i) Then .MinOverLastCycle(i) = Temp
								End If
							Next CurTime
						Else
							For CurTime = .LastCycleStart To .LastCycleEnd
								If .OutputTimeStepsBool(CurTime) Then
									Temp = .GetDataPoint(i, CurTime)
									If Temp > .MaxOverLastCycle(i) Then .MaxOverLastCycle(i) = Temp
									If Temp < .MinOverLastCycle(i) Then .MinOverLastCycle(i) = Temp
								End If
							Next CurTime
						End If
					Next CurNode
					For CurNode = 0 To .NoNodes - 1
						' Conversion happens only when a unit pair differs. Temperature uses scale
						' and offset from table 1: with scale 2 and offset 5, a max of 10 becomes
						' 25. The other parameters only scale.
						If (.ConvertParam1From <> .ConvertParam1To) Or (.ConvertParam2From <> .ConvertParam2To) Then
							If .SourceParameter = "T" Then
								'Temperature conversion
								.MaxOverLastCycle(CurNode) = .MaxOverLastCycle(CurNode) * .ConversionArray(1, .ConvertParam1From, .ConvertParam1To, 0) + Me.ConversionArray(1, .ConvertParam1From, .ConvertParam1To, 1)
								.MinOverLastCycle(CurNode) = .MinOverLastCycle(CurNode) * .ConversionArray(1, .ConvertParam1From, .ConvertParam1To, 0) + Me.ConversionArray(1, .ConvertParam1From, .ConvertParam1To, 1)
							ElseIf Me.SourceParameter = "Q" Then
								.MaxOverLastCycle(CurNode) = .MaxOverLastCycle(CurNode) * .ConversionArray(2, .ConvertParam1From, .ConvertParam1To, 0)
								.MinOverLastCycle(CurNode) = .MinOverLastCycle(CurNode) * .ConversionArray(2, .ConvertParam1From, .ConvertParam1To, 0)
							ElseIf Me.SourceParameter = "Q""" Then
								.MaxOverLastCycle(CurNode) = .MaxOverLastCycle(CurNode) * .ConversionArray(2, .ConvertParam1From, .ConvertParam1To, 0) / .ConversionArray(3, .ConvertParam2From, .ConvertParam2To, 0)
								.MinOverLastCycle(CurNode) = .MinOverLastCycle(CurNode) * .ConversionArray(2, .ConvertParam1From, .ConvertParam1To, 0) / .ConversionArray(3, .ConvertParam2From, .ConvertParam2To, 0)
							ElseIf Me.SourceParameter = "G" Then
								' For "G", nodes of type "L" use table 4 and all others table 3;
								' any other SourceParameter value leaves results unconverted.
								If .NodeTypeList(CurNode) = "L" Then
									.MaxOverLastCycle(CurNode) = .MaxOverLastCycle(CurNode) * .ConversionArray(4, .ConvertParam1From, .ConvertParam1To, 0)
									.MinOverLastCycle(CurNode) = .MinOverLastCycle(CurNode) * .ConversionArray(4, .ConvertParam1From, .ConvertParam1To, 0)
								Else
									.MaxOverLastCycle(CurNode) = .MaxOverLastCycle(CurNode) * .ConversionArray(3, .ConvertParam1From, .ConvertParam1To, 0)
									.MinOverLastCycle(CurNode) = .MinOverLastCycle(CurNode) * .ConversionArray(3, .ConvertParam1From, .ConvertParam1To, 0)
								End If
							ElseIf Me.SourceParameter = "C" Then
								.MaxOverLastCycle(CurNode) = .MaxOverLastCycle(CurNode) * .ConversionArray(6, .ConvertParam1From, .ConvertParam1To, 0)
								.MinOverLastCycle(CurNode) = .MinOverLastCycle(CurNode) * .ConversionArray(6, .ConvertParam1From, .ConvertParam1To, 0)
							End If
						End If
					Next CurNode
					For CurNode = 0 To .LocalGroupList.GetUpperBound(0)
						' Only the first entry is tested, so a group list whose first entry is
						' Nothing skips every group. The values are taken from LocalGroupData as
						' filled by CalculateLocalGroupsAndParameters.
						If Not IsNothing(.LocalGroupList(0)) Then
							If .LastCycleStart = -1 And .LastCycleEnd = -1 Then
								For CurTime = 0 To .NoTimesteps - 1
									If .OutputTimeStepsBool(CurTime) Then
										If .LocalGroupData(CurNode, CurTime) > .LocalGroupMaxOverLastCycle(CurNode) Then .LocalGroupMaxOverLastCycle(CurNode) = .LocalGroupData(CurNode, CurTime)
										If .LocalGroupData(CurNode, CurTime) < .LocalGroupMinOverLastCycle(CurNode) Then .LocalGroupMinOverLastCycle(CurNode) = .LocalGroupData(CurNode, CurTime)
									End If
								Next CurTime
							Else
								For CurTime = .LastCycleStart To .LastCycleEnd
									If .OutputTimeStepsBool(CurTime) Then
										If .LocalGroupData(CurNode, CurTime) > .LocalGroupMaxOverLastCycle(CurNode) Then .LocalGroupMaxOverLastCycle(CurNode) = .LocalGroupData(CurNode, CurTime)
										If .LocalGroupData(CurNode, CurTime) < .LocalGroupMinOverLastCycle(CurNode) Then .LocalGroupMinOverLastCycle(CurNode) = .LocalGroupData(CurNode, CurTime)
									End If
								Next CurTime
							End If
						End If
					Next CurNode
					For CurNode = 0 To .LocalParameterList.GetUpperBound(0)
						' Same window and guard as the local groups, applied to
						' LocalParameterData.
						If Not IsNothing(.LocalParameterList(0)) Then
							If .LastCycleStart = -1 And .LastCycleEnd = -1 Then
								For CurTime = 0 To .NoTimesteps - 1
									If .OutputTimeStepsBool(CurTime) Then
										If .LocalParameterData(CurNode, CurTime) > .LocalParamMaxOverLastCycle(CurNode) Then .LocalParamMaxOverLastCycle(CurNode) = .LocalParameterData(CurNode, CurTime)
										If .LocalParameterData(CurNode, CurTime) < .LocalParamMinOverLastCycle(CurNode) Then .LocalParamMinOverLastCycle(CurNode) = .LocalParameterData(CurNode, CurTime)
									End If
								Next CurTime
							Else
								For CurTime = .LastCycleStart To .LastCycleEnd
									If .OutputTimeStepsBool(CurTime) Then
										If .LocalParameterData(CurNode, CurTime) > .LocalParamMaxOverLastCycle(CurNode) Then .LocalParamMaxOverLastCycle(CurNode) = .LocalParameterData(CurNode, CurTime)
										If .LocalParameterData(CurNode, CurTime) < .LocalParamMinOverLastCycle(CurNode) Then .LocalParamMinOverLastCycle(CurNode) = .LocalParameterData(CurNode, CurTime)
									End If
								Next CurTime
							End If
						End If
					Next CurNode
					tarpPreference.OptimizeDataStorage = OriginalOptimize
					Exit Sub
' Reached only through On Error; the preference is restored before the message box so the error
' does not leave storage optimisation off.
CannotCalculateMaxMin: 
					tarpPreference.OptimizeDataStorage = OriginalOptimize
					MsgBox("Error in CalculateMaxMinOverLastCycle Method: " & Err.Description)
				End With
			End Sub
			''' <summary>
			''' Appends one "[DataSet]" section of "  Key = value" lines followed by a blank line.
			''' It writes nothing if the stream is Nothing.
			''' </summary>
			Public Sub WriteToSession(ByRef SessionTextStream As StreamWriter)
				Dim q As Integer
				Dim tTempString As String
				Dim CurTime As Integer
				Dim NoConsRuns As Boolean
				Dim STI As Integer 'Start Time Index
				Dim ETI As Integer 'End Time Index
				Dim GoodRun As Boolean
				If IsNothing(SessionTextStream) Then
					MsgBox("Session Text Stream is not valid.  Exiting")
					Exit Sub
				End If
				' Timestamped progress messages appear only when DebugDataset is set.
				tTempString = VB.Format(VB.Now, "hh:mm:ss") & ": Beginning DataSet output to TextStream"
				If DebugDataset Then MsgBox(tTempString)
				With SessionTextStream
					.WriteLine("[DataSet]")
					.WriteLine("  File = " & SourceFile)
					.WriteLine("  Format = " & SourceFormat)
					.WriteLine("  Parameter = " & SourceParameter)
					.WriteLine("  SheetName = " & SheetName)
					.WriteLine("  Convert Time From = " & ConvertTimeFrom)
					.WriteLine("  Convert Time To = " & ConvertTimeTo)
					.WriteLine("  Convert Param1 From = " & ConvertParam1From)
					.WriteLine("  Convert Param1 To = " & ConvertParam1To)
					.WriteLine("  Convert Param2 From = " & ConvertParam2From)
					.WriteLine("  Convert Param2 To = " & ConvertParam2To)
					.WriteLine("  Transpose = " & Me.TransposeOutput)
					.WriteLine("  Filter = " & Me.FilterOutput)
					.WriteLine("  FilterCriteria = " & FilterCriteria)
					.WriteLine("  ReferencedNodes = " & ReferencedNodesOnly)
					.WriteLine("  IncludeMin = " & IncludeMin)
					.WriteLine("  IncludeAvg = " & IncludeAvg)
					.WriteLine("  IncludeMax = " & IncludeMax)
					.WriteLine("  IncludeTimeMin = " & IncludeTimeMin)
					.WriteLine("  IncludeTimeMax = " & IncludeTimeMax)
					.WriteLine("  IncludeDelta = " & IncludeDelta)
					.WriteLine("  SS Timestep Index = " & Me.SSIndex)
					.WriteLine("  TR Timestep Start Index = " & Me.LastCycleStart)
					.WriteLine("  TR Timestep End Index = " & Me.LastCycleEnd)
					tTempString = "  Output Timesteps = "
					' When there are no flags or no timesteps, the line is written with an empty
					' value.
					If (Not IsNothing(OutputTimeStepsBool)) And (Me.NoTimesteps > 0) Then
						GoodRun = True
						For CurTime = 0 To NoTimesteps - 1
							If Not OutputTimeStepsBool(CurTime) Then
								GoodRun = False
								Exit For
							End If
						Next CurTime
						' When not every timestep is selected, the code tries to describe the
						' flags as a repeating pattern of STI selected steps followed by ETI
						' skipped steps.
						If Not GoodRun Then
							STI = 0
							ETI = 0
							NoConsRuns = True
							' STI becomes the length of the first run of selected steps and ETI
							' the length of the skipped run after it; the search fails at once if
							' step 0 is not selected. For TTFFFTTFFF, STI=2 at step 1 and
							' ETI=5-2=3 at step 4.
							For CurTime = 0 To NoTimesteps - 1
								If STI = 0 And Not OutputTimeStepsBool(CurTime) Then
									NoConsRuns = False
									Exit For
								ElseIf OutputTimeStepsBool(CurTime) And STI = 0 And ETI = 0 Then
									If CurTime < NoTimesteps - 1 AndAlso Not OutputTimeStepsBool(CurTime + 1) Then STI = CurTime + 1
								ElseIf (Not OutputTimeStepsBool(CurTime)) And (STI <> 0) And ETI = 0 Then
									If CurTime < NoTimesteps - 1 AndAlso OutputTimeStepsBool(CurTime + 1) Then ETI = CurTime + 1 - STI
								ElseIf (STI <> 0) And (ETI <> 0) Then
									Exit For
								End If
							Next CurTime
							' Replays the pattern from step 0 and fails on the first mismatch.
							' Reaching the last timestep mid-period still passes, so TTFFFTT
							' writes "(2,3)".
							CurTime = 0
							' If the first skipped run reaches the end, ETI stays 0, and the
							' replay fails at the first skipped step, giving the T/F form.
							While STI <> 0
								For q = 1 To STI
									'Next timestep is output timestep
									'Then Ensure that the repeated runs are also output
									If Not OutputTimeStepsBool(CurTime) Then
										NoConsRuns = False
										Exit While
									End If
									CurTime = CurTime + 1
									If CurTime = NoTimesteps Then Exit While
								Next q
								For q = 1 To ETI
									If OutputTimeStepsBool(CurTime) Then
										NoConsRuns = False
										Exit While
									End If
									CurTime = CurTime + 1
									If CurTime = NoTimesteps Then Exit While
								Next q
							End While
							If NoConsRuns Then
								tTempString = tTempString & "(" & STI & "," & ETI & ")"
							Else
								' Fallback writes one character per timestep, for example "TFT"
								' for three steps with the middle one skipped.
								For CurTime = 0 To NoTimesteps - 1
									tTempString = tTempString & IIf(OutputTimeStepsBool(CurTime), "T", "F")
								Next
							End If
						Else
							tTempString = tTempString & "All"
						End If
					End If
					.WriteLine(tTempString)
					.WriteLine("")
					tTempString = VB.Format(VB.Now, "hh:mm:ss") & ": DataSet written output to TextStream"
					If DebugDataset Then MsgBox(tTempString)
				End With
			End Sub
		End Class
	End Class
End Class
