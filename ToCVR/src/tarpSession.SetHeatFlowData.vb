' Builds the heat-flow table for one selected submodel, group or node and leaves it in
' HeatFlowData, whose first index is the output column and whose second is the row. First
' TextMatrix gets one column per connected partner: name, conductor type (L, R or Rk), an optional
' Bij row, then temperature, conductance and heat rows for each timestep. Those columns are then
' ordered by type and a chosen key through the BubbleSort permutation. Finally they are copied
' after seven summary columns, dropping columns whose heats never pass MinHeat. ShowTemperatures,
' ShowConductances and ShowHeatFlows fix the row layout, and both halves must use the same row
' order.
Option Strict Off
Option Explicit On

Imports System.Math

Partial Public Class tarpSession
    Inherits Control

    Partial Public Class tarpBinaryHeatMapCollection
        Inherits CollectionBase

        Partial Public Class tarpBinaryHeatMap

            ''' <summary>
            ''' Only one selection is used. A non-empty SubmodelStr wins; otherwise GroupStr at
            ''' level GroupLevel (1 Major through 5 Sub3) is used; otherwise NodeStr. In the
            ''' submodel and group paths, NetworkDoneCalculating picks the plain flow arrays (True)
            ''' or the Network-prefixed ones (False). The node path instead computes each heat from
            ''' Temps and Conds. MinHeat is compared by magnitude only. An unrecognised SortByValue
            ''' is treated as Type then Heat.
            ''' </summary>
            Public Sub SetHeatFlowData(ByVal NodeStr As String, ByVal SubmodelStr As String, ByVal GroupStr As String, _
                                       ByVal GroupLevel As Byte, ByVal SortByValue As String, ByVal MinHeat As Single, _
                                       Optional ByVal NetworkDoneCalculating As Boolean = True)
                'SortByValue can be one of the following:  Type then Heat, Type then Temp, Type Then Node, Type Then Cond

                Dim CapSum As Single, i As Integer, j As Integer, NodeIndex As Integer, SubmodelKey As Integer, MajorSubmodelGroupKey As Integer, GroupKey As Integer, NodeRow As Integer
                Dim RowIndex As Integer, ColCount As Integer, ValueCount As Integer, TempNodeStr As String
                Dim Flag As Boolean, UpperBound As Integer, MajorGroupKey As Integer, UpperBound2 As Integer
                Dim tString As String, TimeIndex As Integer, ListIndex As Integer, H23Temp As Single, TempH23 As Single, NodeHeat As Single, TempNodeIndex As Single
                ' ValueTextArray labels each TextMatrix row and TimeStep holds each row's time
                ' value. SortSubmodelArray holds, per row, the selected item's own temperature or
                ' heat, which later fills the Temp/Source summary column. A row index means the
                ' same row in all three.
                Dim ValueTextArray() As String, SortSubmodelArray() As String, TimeStep() As String, HIn As Single, DataLine As Single
                ' BubbleSort becomes the column permutation produced by the sort and Unused holds
                ' the per-column sort keys. RkLast marks the last sorted position typed L.
                ' UnusedCount keeps the total row count while RowIndex is reused as a loop cursor.
                Dim BubbleSort() As Integer, Unused() As String, RkLast As Integer, UnusedCount As Integer, TempIndex As Integer
                ' Per-row running totals of the heat cells that pass the MinHeat test, split by
                ' sign. Linear conductors feed the L arrays; R and Rk conductors feed the Rk
                ' arrays together.
                Dim RHLIn() As Single, RHLOut() As Single, RHRkIn() As Single, RHRkOut() As Single
                Dim RkSum As Single
                ' Maps a conductor's CondType to its column label: types 0 to 4 show as L, 5 to 9
                ' as R and 10 to 14 as Rk. The node path indexes this array directly, so a
                ' CondType outside 0 to 14 raises an error that lands in ErrTrap.
                Dim ConductorArray() As String = {"L", "L", "L", "L", "L", "R", "R", "R", "R", "R", "Rk", "Rk", "Rk", "Rk", "Rk"}

                ' From here on, any runtime error jumps to ErrTrap, such as a CSng on a
                ' non-numeric cell or an index past an array bound. The method then returns with
                ' TextMatrix and HeatFlowData only partly built.
                On Error GoTo ErrTrap
                ' SigmaMultiplier rescales radiative (non-L) heat cells and the radiative totals
                ' further down. For example, if LocalSigma is half of SigmaVal, a radiative heat
                ' of 40 in TextMatrix is shown as 20 in HeatFlowData.
                SigmaMultiplier = LocalSigma / SigmaVal '(don't change SigmaVal to SigmaVal in Heats,Temps, Conds unless you're really sure I thought this through correctly)

                ' Row budget for TextMatrix: a base of 5, plus one row per timestep for each
                ' quantity shown. With 10 timesteps and all three quantities shown this gives 35,
                ' and a positive CapSum below adds one more for the Bij row.
                RowIndex = 5
                ColCount = 0
                If ShowTemperatures Then
                    RowIndex = RowIndex + Temps.NoTimesteps
                End If
                If ShowConductances Then
                    RowIndex = RowIndex + Temps.NoTimesteps
                End If
                If ShowHeatFlows Then
                    RowIndex = RowIndex + Temps.NoTimesteps
                End If

                ' ValueNodeArray and CondArray hold each network node's ID and capacitance side by
                ' side, at the same index. This lets the node path find the selected node's
                ' capacitance for the Bij ratio. CapSum totals all capacitances and decides
                ' whether a Bij row exists at all.
                Dim ValueNodeArray(0) As String, CondArray(0) As String
                If Not IsNothing(TMMNetwork.tmmNodes) Then
                    If TMMNetwork.tmmNodes.Count > 0 Then
                        ReDim ValueNodeArray(TMMNetwork.tmmNodes.Count - 1)
                        ReDim CondArray(TMMNetwork.tmmNodes.Count - 1)
                        For j = 0 To TMMNetwork.tmmNodes.Count - 1
                            ValueNodeArray(j) = TMMNetwork.tmmNodes(j).NodeID
                            ' CondArray is a string array, so each capacitance is stored as text
                            ' under Option Strict Off and converted back to a number when the node
                            ' path divides by it.
                            CondArray(j) = TMMNetwork.tmmNodes(j).CapValue
                            CapSum = CapSum + TMMNetwork.tmmNodes(j).CapValue
                        Next j
                    End If
                End If
                ' A positive total capacitance adds the Bij row to the budget. Otherwise both
                ' arrays shrink to a single element, which makes ValueNodeArray.GetUpperBound(0)
                ' zero and so also stops the node path from reserving a Bij row. A negative total
                ' is handled like zero.
                If CapSum > 0 Then
                    RowIndex = RowIndex + 1
                Else
                    ReDim ValueNodeArray(0)
                    ReDim CondArray(0)
                End If

                ' TextMatrix starts with 501 columns, and only the node path grows it, 500 at a
                ' time. The three per-row arrays get the same row count as TextMatrix so that one
                ' row index addresses matching entries in all four.
                ReDim TextMatrix(RowIndex, 500)
                ReDim ValueTextArray(RowIndex)
                ReDim TimeStep(RowIndex)
                ReDim SortSubmodelArray(RowIndex)

                ' Submodel path: three passes (L, then R, then Rk) over all submodels, adding one
                ' column for each partner with nonzero flow. ColCount only grows, so each pass
                ' appends after the previous one and the type order here does not matter, since
                ' the columns are sorted by type later.
                If SubmodelStr <> "" Then 'Edit Submodel Option has been selected
                    ' A result of -1 is treated as not found. In that case no column is written,
                    ' ColCount stays 0, and the trim after the passes leaves TextMatrix with no
                    ' columns.
                    SubmodelKey = BinarySearch(SubmodelStr, MajorSubmodelGroupNames, , -1, 0)

                    If SubmodelKey <> -1 Then
                        'Write "Located Conductor to Submodel" Heat Flows at top of matrix
                        For MajorSubmodelGroupKey = 0 To MajorSubmodelGroupNames.GetUpperBound(0)
                            ' A submodel gets an L column only if quantity 0 of the flow array is
                            ' nonzero at some timestep. Exit For stops at the first such timestep,
                            ' since one hit is enough.
                            Flag = False
                            For TimeIndex = 0 To MajorSubmodelGroupHeatFlows.GetUpperBound(1)
                                If NetworkDoneCalculating Then
                                    If MajorSubmodelGroupHeatFlows(0, TimeIndex, SubmodelKey, MajorSubmodelGroupKey) <> 0 Then
                                        Flag = True
                                        Exit For
                                    End If
                                Else
                                    If NetworkMajorSubmodelGroupHeatFlows(0, TimeIndex, SubmodelKey, MajorSubmodelGroupKey) <> 0 Then
                                        Flag = True
                                        Exit For
                                    End If
                                End If
                            Next TimeIndex
                            ' The selected submodel never gets a column against itself, even when
                            ' its own flow entries are nonzero.
                            If SubmodelStr = MajorSubmodelGroupNames(MajorSubmodelGroupKey) Then Flag = False
                            If Flag Then
                                ' Each new column starts at row 0 with the partner name, then its
                                ' type at row 1. Data starts at row 2, or at row 3 when a Bij row
                                ' exists. In the L and R passes the Bij cell is left empty; only
                                ' Rk columns get a ratio.
                                RowIndex = 0
                                'add cell: majorsubmodelgroupname(majorsubmodelgroupkey)--type=Located->Submodel
                                TextMatrix(RowIndex, ColCount) = MajorSubmodelGroupNames(MajorSubmodelGroupKey)
                                TextMatrix(RowIndex + 1, ColCount) = "L"
                                RowIndex = RowIndex + 2
                                If CapSum > 0 Then 'add cell: bij
                                    TextMatrix(RowIndex + 1, ColCount) = ""
                                    RowIndex = RowIndex + 1
                                End If
                                ' The timestep bound follows the same array that the values are
                                ' read from, so each mode writes one set of rows per timestep of
                                ' its own array.
                                If NetworkDoneCalculating Then
                                    UpperBound = MajorSubmodelGroupHeatFlows.GetUpperBound(1)
                                Else
                                    UpperBound = NetworkMajorSubmodelGroupHeatFlows.GetUpperBound(1)
                                End If
                                ' For each timestep, rows are written in the order temperature,
                                ' conductance, heat, each only when its Show flag is set. The
                                ' label loop for ValueTextArray further down uses the same order,
                                ' and the copy into HeatFlowData pairs rows by index alone.
                                ' Changing the order in one place and not the other mislabels
                                ' every row.
                                For TimeIndex = 0 To UpperBound
                                    If ShowTemperatures Then
                                        TempIndex = -1
                                        'The following variable (tstring) is a workaround to an apparent bug in VisualBasic
                                        '(makes the for loop evaluation statement thread safe... I think)
                                        tString = MajorSubmodelGroupNames(MajorSubmodelGroupKey)
                                        ' Linear scan for the partner submodel's name in Temps.
                                        ' TempIndex stays -1 when the name is absent, and then a
                                        ' zero temperature is written into the partner's cell
                                        ' instead.
                                        For ListIndex = 0 To Temps.LocalSubmodelList.GetUpperBound(0) - 1
                                            If Temps.LocalSubmodelList(ListIndex) = tString Then
                                                TempIndex = ListIndex
                                                Exit For
                                            End If
                                        Next ListIndex
                                        If TempIndex = -1 Then
                                            TextMatrix(RowIndex, ColCount) = Format$(0.0, "0.000")
                                        Else
                                            TextMatrix(RowIndex, ColCount) = Format$(Temps.LocalSubmodelData(TempIndex, TimeIndex), "0.000")
                                        End If

                                        ' Same scan for the selected submodel, whose temperature
                                        ' goes to SortSubmodelArray for the Temp/Source column.
                                        ' Every L column writes the same value into the same row
                                        ' for a given timestep, so repeated writes leave the same
                                        ' result.
                                        TempIndex = -1
                                        For ListIndex = 0 To Temps.LocalSubmodelList.GetUpperBound(0) - 1
                                            If Temps.LocalSubmodelList(ListIndex) = SubmodelStr Then
                                                TempIndex = ListIndex
                                                Exit For
                                            End If
                                        Next ListIndex
                                        If TempIndex = -1 Then
                                            SortSubmodelArray(RowIndex) = Format$(0.0, "0.000")
                                        Else
                                            SortSubmodelArray(RowIndex) = Format$(Temps.LocalSubmodelData(TempIndex, TimeIndex), "0.000")
                                        End If

                                        RowIndex = RowIndex + 1
                                    End If

                                    ' L columns show quantity 0 in the conductance row and
                                    ' quantity 1 in the heat row. The Single is stored into a
                                    ' String cell through the implicit conversion that Option
                                    ' Strict Off allows.
                                    If ShowConductances Then
                                        If NetworkDoneCalculating Then
                                            TextMatrix(RowIndex, ColCount) = MajorSubmodelGroupHeatFlows(0, TimeIndex, SubmodelKey, MajorSubmodelGroupKey)
                                        Else
                                            TextMatrix(RowIndex, ColCount) = NetworkMajorSubmodelGroupHeatFlows(0, TimeIndex, SubmodelKey, MajorSubmodelGroupKey)
                                        End If
                                        RowIndex = RowIndex + 1
                                    End If
                                    If ShowHeatFlows Then
                                        If NetworkDoneCalculating Then
                                            TextMatrix(RowIndex, ColCount) = MajorSubmodelGroupHeatFlows(1, TimeIndex, SubmodelKey, MajorSubmodelGroupKey)
                                        Else
                                            TextMatrix(RowIndex, ColCount) = NetworkMajorSubmodelGroupHeatFlows(1, TimeIndex, SubmodelKey, MajorSubmodelGroupKey)
                                        End If

                                        ' The selected submodel's own heat at this timestep,
                                        ' looked up in Heats, goes to SortSubmodelArray for the
                                        ' Temp/Source column of the heat row.
                                        TempIndex = -1
                                        For ListIndex = 0 To Heats.LocalSubmodelList.GetUpperBound(0) - 1
                                            If Heats.LocalSubmodelList(ListIndex) = SubmodelStr Then
                                                TempIndex = ListIndex
                                                Exit For
                                            End If
                                        Next ListIndex
                                        If TempIndex = -1 Then
                                            SortSubmodelArray(RowIndex) = Format$(-0.0, "0.000")
                                        Else
                                            SortSubmodelArray(RowIndex) = Format$(Heats.LocalSubmodelData(TempIndex, TimeIndex), "0.000")
                                        End If

                                        RowIndex = RowIndex + 1
                                    End If
                                Next TimeIndex
                                ' ColCount advances only after every timestep of this column has
                                ' been written, which keeps all of a column's rows in one
                                ' TextMatrix column.
                                ColCount = ColCount + 1
                            End If
                        Next MajorSubmodelGroupKey


                        'Write "Submodel to Located Conductor" Heat Flows at top of matrix
                        For MajorSubmodelGroupKey = 0 To MajorSubmodelGroupNames.GetUpperBound(0)
                            ' R pass: same layout as the L pass, but inclusion and values come
                            ' from quantities 2 (conductance row) and 3 (heat row), and the column
                            ' is typed R.
                            Flag = False
                            For TimeIndex = 0 To MajorSubmodelGroupHeatFlows.GetUpperBound(1)
                                If NetworkDoneCalculating Then
                                    If MajorSubmodelGroupHeatFlows(2, TimeIndex, SubmodelKey, MajorSubmodelGroupKey) <> 0 Then
                                        Flag = True
                                        Exit For
                                    End If
                                Else
                                    If NetworkMajorSubmodelGroupHeatFlows(2, TimeIndex, SubmodelKey, MajorSubmodelGroupKey) <> 0 Then
                                        Flag = True
                                        Exit For
                                    End If
                                End If
                            Next TimeIndex
                            If SubmodelStr = MajorSubmodelGroupNames(MajorSubmodelGroupKey) Then Flag = False
                            If Flag Then
                                RowIndex = 0
                                'Add cell: majorsubmodelgroupname(majorsubmodelgroupkey)--type=Submodel->Located
                                TextMatrix(RowIndex, ColCount) = MajorSubmodelGroupNames(MajorSubmodelGroupKey)
                                TextMatrix(RowIndex + 1, ColCount) = "R"
                                RowIndex = RowIndex + 2
                                If CapSum > 0 Then 'add cell: bij
                                    TextMatrix(RowIndex + 1, ColCount) = ""
                                    RowIndex = RowIndex + 1
                                End If
                                If NetworkDoneCalculating Then
                                    UpperBound = MajorSubmodelGroupHeatFlows.GetUpperBound(1)
                                Else
                                    UpperBound = NetworkMajorSubmodelGroupHeatFlows.GetUpperBound(1)
                                End If

                                For TimeIndex = 0 To UpperBound
                                    If ShowTemperatures Then
                                        TempIndex = -1
                                        'The following variable (tstring) is a workaround to an apparent bug in VisualBasic
                                        '(makes the for loop evaluation statement thread safe... I think)
                                        tString = MajorSubmodelGroupNames(MajorSubmodelGroupKey)
                                        For ListIndex = 0 To Temps.LocalSubmodelList.GetUpperBound(0) - 1
                                            If Temps.LocalSubmodelList(ListIndex) = tString Then
                                                TempIndex = ListIndex
                                                Exit For
                                            End If
                                        Next ListIndex
                                        If TempIndex = -1 Then
                                            TextMatrix(RowIndex, ColCount) = Format$(-0.0, "0.000")
                                        Else
                                            TextMatrix(RowIndex, ColCount) = Format$(Temps.LocalSubmodelData(TempIndex, TimeIndex), "0.000")
                                        End If

                                        TempIndex = -1
                                        For ListIndex = 0 To Temps.LocalSubmodelList.GetUpperBound(0) - 1
                                            If Temps.LocalSubmodelList(ListIndex) = SubmodelStr Then
                                                TempIndex = ListIndex
                                                Exit For
                                            End If
                                        Next ListIndex
                                        If TempIndex = -1 Then
                                            SortSubmodelArray(RowIndex) = Format$(-0.0, "0.000")
                                        Else
                                            SortSubmodelArray(RowIndex) = Format$(Temps.LocalSubmodelData(TempIndex, TimeIndex), "0.000")
                                        End If

                                        RowIndex = RowIndex + 1
                                    End If

                                    If ShowConductances Then
                                        If NetworkDoneCalculating Then
                                            ' Quantity 2 fills the conductance row of R columns.
                                            TextMatrix(RowIndex, ColCount) = MajorSubmodelGroupHeatFlows(2, TimeIndex, SubmodelKey, MajorSubmodelGroupKey)
                                        Else
                                            TextMatrix(RowIndex, ColCount) = NetworkMajorSubmodelGroupHeatFlows(2, TimeIndex, SubmodelKey, MajorSubmodelGroupKey)
                                        End If
                                        RowIndex = RowIndex + 1
                                    End If
                                    If ShowHeatFlows Then
                                        If NetworkDoneCalculating Then
                                            ' Quantity 3 fills the heat row of R columns. This is
                                            ' the value that the later MinHeat test scales by
                                            ' SigmaMultiplier, because the type is not L.
                                            TextMatrix(RowIndex, ColCount) = MajorSubmodelGroupHeatFlows(3, TimeIndex, SubmodelKey, MajorSubmodelGroupKey)
                                        Else
                                            TextMatrix(RowIndex, ColCount) = NetworkMajorSubmodelGroupHeatFlows(3, TimeIndex, SubmodelKey, MajorSubmodelGroupKey)
                                        End If

                                        TempIndex = -1
                                        For ListIndex = 0 To Heats.LocalSubmodelList.GetUpperBound(0) - 1
                                            If Heats.LocalSubmodelList(ListIndex) = SubmodelStr Then
                                                TempIndex = ListIndex
                                                Exit For
                                            End If
                                        Next ListIndex
                                        If TempIndex = -1 Then
                                            SortSubmodelArray(RowIndex) = Format$(-0.0, "0.000")
                                        Else
                                            SortSubmodelArray(RowIndex) = Format$(Heats.LocalSubmodelData(TempIndex, TimeIndex), "0.000")
                                        End If

                                        RowIndex = RowIndex + 1
                                    End If
                                Next TimeIndex
                                ColCount = ColCount + 1
                            End If
                        Next MajorSubmodelGroupKey

                        'Write "Submodel to Submodel Radiative Conductance" Heat Flows at top of matrix
                        For MajorSubmodelGroupKey = 0 To MajorSubmodelGroupNames.GetUpperBound(0)
                            ' Rk pass: inclusion is tested on quantity 5, the heat, and only
                            ' MajorSubmodelGroupHeatFlows is read, whatever NetworkDoneCalculating
                            ' says. The conductance and heat rows below read the same array.
                            Flag = False
                            For TimeIndex = 0 To MajorSubmodelGroupHeatFlows.GetUpperBound(1)
                                If MajorSubmodelGroupHeatFlows(5, TimeIndex, SubmodelKey, MajorSubmodelGroupKey) <> 0 Then
                                    Flag = True
                                    Exit For
                                End If
                            Next TimeIndex
                            If SubmodelStr = MajorSubmodelGroupNames(MajorSubmodelGroupKey) Then Flag = False
                            If Flag Then
                                RowIndex = 0
                                'Add cell: majorsubmodelgroupname(majorsubmodelgroupkey)--type = Submodel <->Submodel
                                TextMatrix(RowIndex, ColCount) = MajorSubmodelGroupNames(MajorSubmodelGroupKey)
                                ' Rk is the only submodel column type whose Bij cell gets a value,
                                ' computed below from the first timestep alone.
                                TextMatrix(RowIndex + 1, ColCount) = "Rk"
                                RowIndex = RowIndex + 2
                                If CapSum > 0 Then
                                    ' RkSum is the sum, at the first timestep, of quantity 4
                                    ' from the selected submodel to every other submodel.
                                    ' CapSum keeps the total capacitance, so the Bij header
                                    ' and the final row count still match. TimeIndex serves as
                                    ' a submodel index in this loop.
                                    RkSum = 0
                                    For TimeIndex = 0 To MajorSubmodelGroupNames.GetUpperBound(0)
                                        If TimeIndex <> SubmodelKey Then
                                            RkSum = RkSum + MajorSubmodelGroupHeatFlows(4, 0, SubmodelKey, TimeIndex)
                                        End If
                                    Next TimeIndex
                                    ' Bij is this submodel's share of that sum. With values 2,
                                    ' 3 and 5 toward three other submodels the sum is 10, and
                                    ' the column holding 3 shows 0.3. A zero sum leaves it blank.
                                    If RkSum <> 0 Then
                                        TextMatrix(RowIndex, ColCount) = MajorSubmodelGroupHeatFlows(4, 0, SubmodelKey, MajorSubmodelGroupKey) / RkSum
                                    End If
                                    ' RowIndex moves past the Bij row even when RkSum is zero and
                                    ' the cell stays blank, so the data rows keep the positions
                                    ' the labels expect.
                                    RowIndex = RowIndex + 1
                                End If

                                ' The rows of Rk columns follow the same temperature, conductance,
                                ' heat order as the other passes.
                                For TimeIndex = 0 To MajorSubmodelGroupHeatFlows.GetUpperBound(1)
                                    If ShowTemperatures Then
                                        TempIndex = -1
                                        'The following variable (tstring) is a workaround to an apparent bug in VisualBasic
                                        '(makes the for loop evaluation statement thread safe... I think)
                                        tString = MajorSubmodelGroupNames(MajorSubmodelGroupKey)
                                        For ListIndex = 0 To Temps.LocalSubmodelList.GetUpperBound(0) - 1
                                            If Temps.LocalSubmodelList(ListIndex) = tString Then
                                                TempIndex = ListIndex
                                                Exit For
                                            End If
                                        Next ListIndex
                                        If TempIndex = -1 Then
                                            TextMatrix(RowIndex, ColCount) = Format$(-0.0, "0.000")
                                        Else
                                            TextMatrix(RowIndex, ColCount) = Format$(Temps.LocalSubmodelData(TempIndex, TimeIndex), "0.000")
                                        End If

                                        TempIndex = -1
                                        For ListIndex = 0 To Temps.LocalSubmodelList.GetUpperBound(0) - 1
                                            If Temps.LocalSubmodelList(ListIndex) = SubmodelStr Then
                                                TempIndex = ListIndex
                                                Exit For
                                            End If
                                        Next ListIndex
                                        If TempIndex = -1 Then
                                            SortSubmodelArray(RowIndex) = Format$(-0.0, "0.000")
                                        Else
                                            SortSubmodelArray(RowIndex) = Format$(Temps.LocalSubmodelData(TempIndex, TimeIndex), "0.000")
                                        End If

                                        RowIndex = RowIndex + 1
                                    End If

                                    If ShowConductances Then
                                        'Since only one Major Submodel Group Matrix is used here (not 4), there
                                        'is no NetworkMajorSubmodelGroupHeatFlows Array, so just use MajorSubmodelGroupHeatFlows
                                        TextMatrix(RowIndex, ColCount) = MajorSubmodelGroupHeatFlows(4, TimeIndex, SubmodelKey, MajorSubmodelGroupKey)
                                        RowIndex = RowIndex + 1
                                    End If
                                    If ShowHeatFlows Then
                                        'Since only one Major Submodel Group Matrix is used here (not 4), there
                                        'is no NetworkMajorSubmodelGroupHeatFlows Array, so just use MajorSubmodelGroupHeatFlows
                                        TextMatrix(RowIndex, ColCount) = MajorSubmodelGroupHeatFlows(5, TimeIndex, SubmodelKey, MajorSubmodelGroupKey)

                                        TempIndex = -1
                                        For ListIndex = 0 To Heats.LocalSubmodelList.GetUpperBound(0) - 1
                                            If Heats.LocalSubmodelList(ListIndex) = SubmodelStr Then
                                                TempIndex = ListIndex
                                                Exit For
                                            End If
                                        Next ListIndex
                                        If TempIndex = -1 Then
                                            SortSubmodelArray(RowIndex) = Format$(-0.0, "0.000")
                                        Else
                                            SortSubmodelArray(RowIndex) = Format$(Heats.LocalSubmodelData(TempIndex, TimeIndex), "0.000")
                                        End If

                                        RowIndex = RowIndex + 1
                                    End If
                                Next TimeIndex
                                ColCount = ColCount + 1
                            End If
                        Next MajorSubmodelGroupKey
                    End If
                    ' Trims TextMatrix to the columns actually written. With no columns, ColCount
                    ' - 1 is -1 and the second dimension ends up empty.
                    ReDim Preserve TextMatrix(TextMatrix.GetUpperBound(0), ColCount - 1)
                    ' tString becomes the title that is later written to the top three cells of
                    ' HeatFlowData's first column.
                    tString = SubmodelStr

                Else 'Edit Submodel Option was not selected
                    ' Group path: the same three passes over the groups of one level, with
                    ' GroupLevel choosing which name arrays and which flow arrays are read.
                    If GroupStr <> "" Then 'User has clicked on a known Group name

                        ' Levels map as 1 Major, 2 Minor, 3 Sub, 4 Sub2, 5 Sub3. For any other
                        ' level no case runs: GroupKey keeps its initial 0, UpperBound stays 0 and
                        ' no flag loop runs, so no column is added.
                        Select Case GroupLevel
                            Case 1 'Major
                                GroupKey = BinarySearch(GroupStr, MajorGroupNames, , -1, MajorGroupNames.GetUpperBound(0) - 1)
                            Case 2 'Minor
                                GroupKey = BinarySearch(GroupStr, MinorGroupNames, , -1, MinorGroupNames.GetUpperBound(0) - 1)
                            Case 3 'Sub
                                GroupKey = BinarySearch(GroupStr, SubGroupNames, , -1, SubGroupNames.GetUpperBound(0) - 1)
                            Case 4 'Sub2
                                GroupKey = BinarySearch(GroupStr, Sub2GroupNames, , -1, Sub2GroupNames.GetUpperBound(0) - 1)
                            Case 5 'Sub3
                                GroupKey = BinarySearch(GroupStr, Sub3GroupNames, , -1, Sub3GroupNames.GetUpperBound(0) - 1)
                        End Select
                        If GroupKey <> -1 Then

                            ' UpperBound is the last group index at this level; it is looped over
                            ' to find partner groups. UpperBound2 is the last timestep index of
                            ' that level's flow array.
                            Select Case GroupLevel
                                Case 1 'Major
                                    UpperBound = MajorGroupNames.GetUpperBound(0)
                                    UpperBound2 = MajorGroupHeatFlows.GetUpperBound(1)
                                Case 2 'Minor
                                    UpperBound = MinorGroupNames.GetUpperBound(0)
                                    UpperBound2 = MinorGroupHeatFlows.GetUpperBound(1)
                                Case 3 'Sub
                                    UpperBound = SubGroupNames.GetUpperBound(0)
                                    UpperBound2 = SubGroupHeatFlows.GetUpperBound(1)
                                Case 4 'Sub2
                                    UpperBound = Sub2GroupNames.GetUpperBound(0)
                                    UpperBound2 = Sub2GroupHeatFlows.GetUpperBound(1)
                                Case 5 'Sub3
                                    UpperBound = Sub3GroupNames.GetUpperBound(0)
                                    UpperBound2 = Sub3GroupHeatFlows.GetUpperBound(1)
                            End Select

                            'Write "Located Conductor to Group" Heat Flows (Lg) at top of matrix
                            For MajorGroupKey = 0 To UpperBound
                                ' A partner group gets an L column when quantity 0 is nonzero at
                                ' any timestep. The five branches differ only in the array read,
                                ' and the Network-prefixed arrays are used while the network is
                                ' still calculating.
                                Flag = False
                                If GroupLevel = 1 Then
                                    For TimeIndex = 0 To UpperBound2
                                        If NetworkDoneCalculating Then
                                            If MajorGroupHeatFlows(0, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        Else
                                            If NetworkMajorGroupHeatFlows(0, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        End If
                                    Next TimeIndex
                                ElseIf GroupLevel = 2 Then
                                    For TimeIndex = 0 To UpperBound2
                                        If NetworkDoneCalculating Then
                                            If MinorGroupHeatFlows(0, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        Else
                                            If NetworkMinorGroupHeatFlows(0, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        End If
                                    Next TimeIndex
                                ElseIf GroupLevel = 3 Then
                                    For TimeIndex = 0 To UpperBound2
                                        If NetworkDoneCalculating Then
                                            If SubGroupHeatFlows(0, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        Else
                                            If NetworkSubGroupHeatFlows(0, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        End If
                                    Next TimeIndex
                                ElseIf GroupLevel = 4 Then
                                    For TimeIndex = 0 To UpperBound2
                                        If NetworkDoneCalculating Then
                                            If Sub2GroupHeatFlows(0, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        Else
                                            If NetworkSub2GroupHeatFlows(0, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        End If
                                    Next TimeIndex
                                ElseIf GroupLevel = 5 Then
                                    For TimeIndex = 0 To UpperBound2
                                        If NetworkDoneCalculating Then
                                            If Sub3GroupHeatFlows(0, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        Else
                                            If NetworkSub3GroupHeatFlows(0, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        End If
                                    Next TimeIndex
                                End If

                                ' As in the submodel path, the selected group never becomes its
                                ' own partner column.
                                Select Case GroupLevel
                                    Case 1 'Major
                                        If GroupStr = MajorGroupNames(MajorGroupKey) Then Flag = False
                                    Case 2 'Minor
                                        If GroupStr = MinorGroupNames(MajorGroupKey) Then Flag = False
                                    Case 3 'Sub
                                        If GroupStr = SubGroupNames(MajorGroupKey) Then Flag = False
                                    Case 4 'Sub2
                                        If GroupStr = Sub2GroupNames(MajorGroupKey) Then Flag = False
                                    Case 5 'Sub3
                                        If GroupStr = Sub3GroupNames(MajorGroupKey) Then Flag = False
                                End Select

                                If Flag Then
                                    ' The column header is the partner group's name, taken from
                                    ' the name array of the chosen level, then the type L and the
                                    ' optional blank Bij cell.
                                    RowIndex = 0
                                    'Add cell: MajorGroupNames(MajorGroupKey)--type = Located->Group
                                    Select Case GroupLevel
                                        Case 1 'Major
                                            TextMatrix(RowIndex, ColCount) = MajorGroupNames(MajorGroupKey)
                                        Case 2 'Minor
                                            TextMatrix(RowIndex, ColCount) = MinorGroupNames(MajorGroupKey)
                                        Case 3 'Sub
                                            TextMatrix(RowIndex, ColCount) = SubGroupNames(MajorGroupKey)
                                        Case 4 'Sub2
                                            TextMatrix(RowIndex, ColCount) = Sub2GroupNames(MajorGroupKey)
                                        Case 5 'Sub3
                                            TextMatrix(RowIndex, ColCount) = Sub3GroupNames(MajorGroupKey)
                                    End Select
                                    TextMatrix(RowIndex + 1, ColCount) = "L"
                                    RowIndex = RowIndex + 2
                                    If CapSum > 0 Then 'add cell: bij
                                        TextMatrix(RowIndex + 1, ColCount) = ""
                                        RowIndex = RowIndex + 1
                                    End If

                                    ' Per-timestep rows keep the same temperature, conductance,
                                    ' heat order as the submodel path.
                                    For TimeIndex = 0 To UpperBound2
                                        If ShowTemperatures Then
                                            TempIndex = -1
                                            For ListIndex = 0 To Temps.LocalGroupList.GetUpperBound(0) - 1
                                                ' Temps stores group levels one lower than
                                                ' GroupLevel, so GroupLevel 3 matches entries whose
                                                ' LocalGroupLevel is 2. The match needs both the
                                                ' name and the level. TextMatrix(0, ColCount) is the
                                                ' partner name written just above.
                                                If Temps.LocalGroupList(ListIndex) = TextMatrix(0, ColCount) And Temps.LocalGroupLevel(ListIndex) = (GroupLevel - 1) Then
                                                    TempIndex = ListIndex
                                                    Exit For
                                                End If
                                            Next ListIndex

                                            ' Group temperatures use four decimals, and a group
                                            ' with no Temps entry shows the text Unknown instead
                                            ' of a number.
                                            If TempIndex = -1 Then  'There is no data available for this Group
                                                TextMatrix(RowIndex, ColCount) = "Unknown"
                                            Else
                                                TextMatrix(RowIndex, ColCount) = Format$(Temps.LocalGroupData(TempIndex, TimeIndex), "0.0000")
                                            End If

                                            ' The selected group's own temperature, also matched
                                            ' by name and level, goes to SortSubmodelArray for the
                                            ' Temp/Source column.
                                            TempIndex = -1
                                            For ListIndex = 0 To Temps.LocalGroupList.GetUpperBound(0) - 1
                                                If Temps.LocalGroupList(ListIndex) = GroupStr And Temps.LocalGroupLevel(ListIndex) = (GroupLevel - 1) Then
                                                    TempIndex = ListIndex
                                                    Exit For
                                                End If
                                            Next ListIndex
                                            If TempIndex = -1 Then
                                                SortSubmodelArray(RowIndex) = "Unknown"
                                            Else
                                                SortSubmodelArray(RowIndex) = Format$(Temps.LocalGroupData(TempIndex, TimeIndex), "0.0000")
                                            End If

                                            RowIndex = RowIndex + 1
                                        End If

                                        ' The conductance row of group L columns reads quantity 0
                                        ' for the chosen level and mode.
                                        If ShowConductances Then
                                            If NetworkDoneCalculating Then
                                                Select Case GroupLevel
                                                    Case 1 'Major
                                                        TextMatrix(RowIndex, ColCount) = MajorGroupHeatFlows(0, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 2 'Minor
                                                        TextMatrix(RowIndex, ColCount) = MinorGroupHeatFlows(0, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 3 'Sub
                                                        TextMatrix(RowIndex, ColCount) = SubGroupHeatFlows(0, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 4 'Sub2
                                                        TextMatrix(RowIndex, ColCount) = Sub2GroupHeatFlows(0, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 5 'Sub3
                                                        TextMatrix(RowIndex, ColCount) = Sub3GroupHeatFlows(0, TimeIndex, GroupKey, MajorGroupKey)
                                                End Select
                                            Else
                                                Select Case GroupLevel
                                                    Case 1 'Major
                                                        TextMatrix(RowIndex, ColCount) = NetworkMajorGroupHeatFlows(0, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 2 'Minor
                                                        TextMatrix(RowIndex, ColCount) = NetworkMinorGroupHeatFlows(0, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 3 'Sub
                                                        TextMatrix(RowIndex, ColCount) = NetworkSubGroupHeatFlows(0, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 4 'Sub2
                                                        TextMatrix(RowIndex, ColCount) = NetworkSub2GroupHeatFlows(0, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 5 'Sub3
                                                        TextMatrix(RowIndex, ColCount) = NetworkSub3GroupHeatFlows(0, TimeIndex, GroupKey, MajorGroupKey)
                                                End Select
                                            End If
                                            RowIndex = RowIndex + 1
                                        End If
                                        ' The heat row of group L columns reads quantity 1 for the
                                        ' chosen level and mode.
                                        If ShowHeatFlows Then
                                            If NetworkDoneCalculating Then
                                                Select Case GroupLevel
                                                    Case 1 'Major
                                                        TextMatrix(RowIndex, ColCount) = MajorGroupHeatFlows(1, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 2 'Minor
                                                        TextMatrix(RowIndex, ColCount) = MinorGroupHeatFlows(1, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 3 'Sub
                                                        TextMatrix(RowIndex, ColCount) = SubGroupHeatFlows(1, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 4 'Sub2
                                                        TextMatrix(RowIndex, ColCount) = Sub2GroupHeatFlows(1, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 5 'Sub3
                                                        TextMatrix(RowIndex, ColCount) = Sub3GroupHeatFlows(1, TimeIndex, GroupKey, MajorGroupKey)
                                                End Select
                                            Else
                                                Select Case GroupLevel
                                                    Case 1 'Major
                                                        TextMatrix(RowIndex, ColCount) = NetworkMajorGroupHeatFlows(1, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 2 'Minor
                                                        TextMatrix(RowIndex, ColCount) = NetworkMinorGroupHeatFlows(1, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 3 'Sub
                                                        TextMatrix(RowIndex, ColCount) = NetworkSubGroupHeatFlows(1, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 4 'Sub2
                                                        TextMatrix(RowIndex, ColCount) = NetworkSub2GroupHeatFlows(1, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 5 'Sub3
                                                        TextMatrix(RowIndex, ColCount) = NetworkSub3GroupHeatFlows(1, TimeIndex, GroupKey, MajorGroupKey)
                                                End Select
                                            End If

                                            ' The selected group's own heat at this timestep feeds
                                            ' the Temp/Source column. It shows Unknown when Heats
                                            ' has no entry for that name and level.
                                            TempIndex = -1
                                            For ListIndex = 0 To Heats.LocalGroupList.GetUpperBound(0) - 1
                                                If Heats.LocalGroupList(ListIndex) = GroupStr And Heats.LocalGroupLevel(ListIndex) = (GroupLevel - 1) Then
                                                    TempIndex = ListIndex
                                                    Exit For
                                                End If
                                            Next ListIndex
                                            If TempIndex = -1 Then
                                                SortSubmodelArray(RowIndex) = "Unknown"
                                            Else
                                                SortSubmodelArray(RowIndex) = Format$(Heats.LocalGroupData(TempIndex, TimeIndex), "0.0000")
                                            End If

                                            RowIndex = RowIndex + 1
                                        End If
                                    Next TimeIndex
                                    ColCount = ColCount + 1
                                End If
                            Next MajorGroupKey

                            'Write "Located Group to Conductor" Heat Flows (gL) at top of matrix
                            For MajorGroupKey = 0 To UpperBound
                                ' Group R pass: inclusion and values come from quantities 2
                                ' (conductance) and 3 (heat), and the column is typed R.
                                Flag = False
                                If GroupLevel = 1 Then
                                    For TimeIndex = 0 To UpperBound2
                                        If NetworkDoneCalculating Then
                                            If MajorGroupHeatFlows(2, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        Else
                                            If NetworkMajorGroupHeatFlows(2, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        End If
                                    Next TimeIndex
                                ElseIf GroupLevel = 2 Then
                                    For TimeIndex = 0 To UpperBound2
                                        If NetworkDoneCalculating Then
                                            If MinorGroupHeatFlows(2, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        Else
                                            If NetworkMinorGroupHeatFlows(2, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        End If
                                    Next TimeIndex
                                ElseIf GroupLevel = 3 Then
                                    For TimeIndex = 0 To UpperBound2
                                        If NetworkDoneCalculating Then
                                            If SubGroupHeatFlows(2, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        Else
                                            If NetworkSubGroupHeatFlows(2, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        End If
                                    Next TimeIndex
                                ElseIf GroupLevel = 4 Then
                                    For TimeIndex = 0 To UpperBound2
                                        If NetworkDoneCalculating Then
                                            If Sub2GroupHeatFlows(2, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        Else
                                            If NetworkSub2GroupHeatFlows(2, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        End If
                                    Next TimeIndex
                                ElseIf GroupLevel = 5 Then
                                    For TimeIndex = 0 To UpperBound2
                                        If NetworkDoneCalculating Then
                                            If Sub3GroupHeatFlows(2, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        Else
                                            If NetworkSub3GroupHeatFlows(2, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        End If
                                    Next TimeIndex
                                End If

                                Select Case GroupLevel
                                    Case 1 'Major
                                        If GroupStr = MajorGroupNames(MajorGroupKey) Then Flag = False
                                    Case 2 'Minor
                                        If GroupStr = MinorGroupNames(MajorGroupKey) Then Flag = False
                                    Case 3 'Sub
                                        If GroupStr = SubGroupNames(MajorGroupKey) Then Flag = False
                                    Case 4 'Sub2
                                        If GroupStr = Sub2GroupNames(MajorGroupKey) Then Flag = False
                                    Case 5 'Sub3
                                        If GroupStr = Sub3GroupNames(MajorGroupKey) Then Flag = False
                                End Select

                                If Flag Then
                                    RowIndex = 0
                                    'Add cell: MajorGroupNames(MajorGroupKey)--type = Group->Located
                                    Select Case GroupLevel
                                        Case 1 'Major
                                            TextMatrix(RowIndex, ColCount) = MajorGroupNames(MajorGroupKey)
                                        Case 2 'Minor
                                            TextMatrix(RowIndex, ColCount) = MinorGroupNames(MajorGroupKey)
                                        Case 3 'Sub
                                            TextMatrix(RowIndex, ColCount) = SubGroupNames(MajorGroupKey)
                                        Case 4 'Sub2
                                            TextMatrix(RowIndex, ColCount) = Sub2GroupNames(MajorGroupKey)
                                        Case 5 'Sub3
                                            TextMatrix(RowIndex, ColCount) = Sub3GroupNames(MajorGroupKey)
                                    End Select
                                    TextMatrix(RowIndex + 1, ColCount) = "R"
                                    RowIndex = RowIndex + 2
                                    If CapSum > 0 Then 'add cell: bij
                                        TextMatrix(RowIndex + 1, ColCount) = ""
                                        RowIndex = RowIndex + 1
                                    End If

                                    For TimeIndex = 0 To UpperBound2
                                        ' Unlike the L pass, this temperature row writes only the
                                        ' partner's cell and sets nothing in SortSubmodelArray.
                                        If ShowTemperatures Then
                                            TempIndex = -1
                                            For ListIndex = 0 To Temps.LocalGroupList.GetUpperBound(0) - 1
                                                If Temps.LocalGroupList(ListIndex) = TextMatrix(0, ColCount) And Temps.LocalGroupLevel(ListIndex) = (GroupLevel - 1) Then
                                                    TempIndex = ListIndex
                                                    Exit For
                                                End If
                                            Next ListIndex
                                            If TempIndex = -1 Then  'There is no data available for this Group
                                                TextMatrix(RowIndex, ColCount) = "Unknown"
                                            Else
                                                TextMatrix(RowIndex, ColCount) = Format$(Temps.LocalGroupData(TempIndex, TimeIndex), "0.0000")
                                            End If
                                            RowIndex = RowIndex + 1
                                        End If

                                        ' Quantity 2 fills the conductance row of group R columns.
                                        If ShowConductances Then
                                            If NetworkDoneCalculating Then
                                                Select Case GroupLevel
                                                    Case 1 'Major
                                                        TextMatrix(RowIndex, ColCount) = MajorGroupHeatFlows(2, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 2 'Minor
                                                        TextMatrix(RowIndex, ColCount) = MinorGroupHeatFlows(2, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 3 'Sub
                                                        TextMatrix(RowIndex, ColCount) = SubGroupHeatFlows(2, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 4 'Sub2
                                                        TextMatrix(RowIndex, ColCount) = Sub2GroupHeatFlows(2, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 5 'Sub3
                                                        TextMatrix(RowIndex, ColCount) = Sub3GroupHeatFlows(2, TimeIndex, GroupKey, MajorGroupKey)
                                                End Select
                                            Else
                                                Select Case GroupLevel
                                                    Case 1 'Major
                                                        TextMatrix(RowIndex, ColCount) = NetworkMajorGroupHeatFlows(2, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 2 'Minor
                                                        TextMatrix(RowIndex, ColCount) = NetworkMinorGroupHeatFlows(2, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 3 'Sub
                                                        TextMatrix(RowIndex, ColCount) = NetworkSubGroupHeatFlows(2, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 4 'Sub2
                                                        TextMatrix(RowIndex, ColCount) = NetworkSub2GroupHeatFlows(2, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 5 'Sub3
                                                        TextMatrix(RowIndex, ColCount) = NetworkSub3GroupHeatFlows(2, TimeIndex, GroupKey, MajorGroupKey)
                                                End Select
                                            End If
                                            RowIndex = RowIndex + 1
                                        End If
                                        ' Quantity 3 fills the heat row of group R columns, and
                                        ' the selected group's heat is looked up again for
                                        ' SortSubmodelArray.
                                        If ShowHeatFlows Then
                                            If NetworkDoneCalculating Then
                                                Select Case GroupLevel
                                                    Case 1 'Major
                                                        TextMatrix(RowIndex, ColCount) = MajorGroupHeatFlows(3, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 2 'Minor
                                                        TextMatrix(RowIndex, ColCount) = MinorGroupHeatFlows(3, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 3 'Sub
                                                        TextMatrix(RowIndex, ColCount) = SubGroupHeatFlows(3, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 4 'Sub2
                                                        TextMatrix(RowIndex, ColCount) = Sub2GroupHeatFlows(3, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 5 'Sub3
                                                        TextMatrix(RowIndex, ColCount) = Sub3GroupHeatFlows(3, TimeIndex, GroupKey, MajorGroupKey)
                                                End Select
                                            Else
                                                Select Case GroupLevel
                                                    Case 1 'Major
                                                        TextMatrix(RowIndex, ColCount) = NetworkMajorGroupHeatFlows(3, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 2 'Minor
                                                        TextMatrix(RowIndex, ColCount) = NetworkMinorGroupHeatFlows(3, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 3 'Sub
                                                        TextMatrix(RowIndex, ColCount) = NetworkSubGroupHeatFlows(3, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 4 'Sub2
                                                        TextMatrix(RowIndex, ColCount) = NetworkSub2GroupHeatFlows(3, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 5 'Sub3
                                                        TextMatrix(RowIndex, ColCount) = NetworkSub3GroupHeatFlows(3, TimeIndex, GroupKey, MajorGroupKey)
                                                End Select
                                            End If

                                            TempIndex = -1
                                            For ListIndex = 0 To Heats.LocalGroupList.GetUpperBound(0) - 1
                                                If Heats.LocalGroupList(ListIndex) = GroupStr And Heats.LocalGroupLevel(ListIndex) = (GroupLevel - 1) Then
                                                    TempIndex = ListIndex
                                                    Exit For
                                                End If
                                            Next ListIndex
                                            If TempIndex = -1 Then
                                                SortSubmodelArray(RowIndex) = "Unknown"
                                            Else
                                                SortSubmodelArray(RowIndex) = Format$(Heats.LocalGroupData(TempIndex, TimeIndex), "0.0000")
                                            End If

                                            RowIndex = RowIndex + 1
                                        End If
                                    Next TimeIndex
                                    ColCount = ColCount + 1
                                End If
                            Next MajorGroupKey

                            'Write "Located Group to Group" Heat Flows (gRk) at top of matrix
                            For MajorGroupKey = 0 To UpperBound
                                ' Group Rk pass: inclusion is tested on quantity 4. The
                                ' conductance row reads quantity 4 and the heat row reads quantity
                                ' 5, and the column is typed Rk.
                                Flag = False
                                If GroupLevel = 1 Then
                                    For TimeIndex = 0 To UpperBound2
                                        If NetworkDoneCalculating Then
                                            If MajorGroupHeatFlows(4, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        Else
                                            If NetworkMajorGroupHeatFlows(4, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        End If
                                    Next TimeIndex
                                ElseIf GroupLevel = 2 Then
                                    For TimeIndex = 0 To UpperBound2
                                        If NetworkDoneCalculating Then
                                            If MinorGroupHeatFlows(4, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        Else
                                            If NetworkMinorGroupHeatFlows(4, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        End If
                                    Next TimeIndex
                                ElseIf GroupLevel = 3 Then
                                    For TimeIndex = 0 To UpperBound2
                                        If NetworkDoneCalculating Then
                                            If SubGroupHeatFlows(4, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        Else
                                            If NetworkSubGroupHeatFlows(4, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        End If
                                    Next TimeIndex
                                ElseIf GroupLevel = 4 Then
                                    For TimeIndex = 0 To UpperBound2
                                        If NetworkDoneCalculating Then
                                            If Sub2GroupHeatFlows(4, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        Else
                                            If NetworkSub2GroupHeatFlows(4, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        End If
                                    Next TimeIndex
                                ElseIf GroupLevel = 5 Then
                                    For TimeIndex = 0 To UpperBound2
                                        If NetworkDoneCalculating Then
                                            If Sub3GroupHeatFlows(4, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        Else
                                            If NetworkSub3GroupHeatFlows(4, TimeIndex, GroupKey, MajorGroupKey) <> 0 Then
                                                Flag = True
                                                Exit For
                                            End If
                                        End If
                                    Next TimeIndex
                                End If

                                Select Case GroupLevel
                                    Case 1 'Major
                                        If GroupStr = MajorGroupNames(MajorGroupKey) Then Flag = False
                                    Case 2 'Minor
                                        If GroupStr = MinorGroupNames(MajorGroupKey) Then Flag = False
                                    Case 3 'Sub
                                        If GroupStr = SubGroupNames(MajorGroupKey) Then Flag = False
                                    Case 4 'Sub2
                                        If GroupStr = Sub2GroupNames(MajorGroupKey) Then Flag = False
                                    Case 5 'Sub3
                                        If GroupStr = Sub3GroupNames(MajorGroupKey) Then Flag = False
                                End Select

                                If Flag Then
                                    RowIndex = 0
                                    'Add cell: MajorGroupNames(MajorGroupKey)--type = Group <-> Group
                                    Select Case GroupLevel
                                        Case 1 'Major
                                            TextMatrix(RowIndex, ColCount) = MajorGroupNames(MajorGroupKey)
                                        Case 2 'Minor
                                            TextMatrix(RowIndex, ColCount) = MinorGroupNames(MajorGroupKey)
                                        Case 3 'Sub
                                            TextMatrix(RowIndex, ColCount) = SubGroupNames(MajorGroupKey)
                                        Case 4 'Sub2
                                            TextMatrix(RowIndex, ColCount) = Sub2GroupNames(MajorGroupKey)
                                        Case 5 'Sub3
                                            TextMatrix(RowIndex, ColCount) = Sub3GroupNames(MajorGroupKey)
                                    End Select
                                    TextMatrix(RowIndex + 1, ColCount) = "Rk"
                                    RowIndex = RowIndex + 2
                                    ' RkSum is the first-timestep sum of quantity 4 toward
                                    ' every other group at this level. The cell holds this
                                    ' group's share of it, and CapSum keeps the total
                                    ' capacitance for every later CapSum > 0 test. A zero sum
                                    ' leaves the cell blank.
                                    If CapSum > 0 Then 'add cell: bij
                                        RkSum = 0
                                        For TimeIndex = 0 To UpperBound
                                            If TimeIndex <> GroupKey Then
                                                If NetworkDoneCalculating Then
                                                    Select Case GroupLevel
                                                        Case 1 'Major
                                                            RkSum = RkSum + MajorGroupHeatFlows(4, 0, GroupKey, TimeIndex)
                                                        Case 2 'Minor
                                                            RkSum = RkSum + MinorGroupHeatFlows(4, 0, GroupKey, TimeIndex)
                                                        Case 3 'Sub
                                                            RkSum = RkSum + SubGroupHeatFlows(4, 0, GroupKey, TimeIndex)
                                                        Case 4 'Sub2
                                                            RkSum = RkSum + Sub2GroupHeatFlows(4, 0, GroupKey, TimeIndex)
                                                        Case 5 'Sub3
                                                            RkSum = RkSum + Sub3GroupHeatFlows(4, 0, GroupKey, TimeIndex)
                                                    End Select
                                                Else
                                                    Select Case GroupLevel
                                                        Case 1 'Major
                                                            RkSum = RkSum + NetworkMajorGroupHeatFlows(4, 0, GroupKey, TimeIndex)
                                                        Case 2 'Minor
                                                            RkSum = RkSum + NetworkMinorGroupHeatFlows(4, 0, GroupKey, TimeIndex)
                                                        Case 3 'Sub
                                                            RkSum = RkSum + NetworkSubGroupHeatFlows(4, 0, GroupKey, TimeIndex)
                                                        Case 4 'Sub2
                                                            RkSum = RkSum + NetworkSub2GroupHeatFlows(4, 0, GroupKey, TimeIndex)
                                                        Case 5 'Sub3
                                                            RkSum = RkSum + NetworkSub3GroupHeatFlows(4, 0, GroupKey, TimeIndex)
                                                    End Select
                                                End If
                                            End If
                                        Next TimeIndex

                                        ' Both branches advance RowIndex past the Bij row whether
                                        ' or not RkSum allowed a value to be written, so the data
                                        ' rows stay where the labels expect them.
                                        If NetworkDoneCalculating Then
                                            If RkSum <> 0 Then
                                                Select Case GroupLevel
                                                    Case 1 'Major
                                                        TextMatrix(RowIndex, ColCount) = MajorGroupHeatFlows(4, 0, GroupKey, MajorGroupKey) / RkSum
                                                    Case 2 'Minor
                                                        TextMatrix(RowIndex, ColCount) = MinorGroupHeatFlows(4, 0, GroupKey, MajorGroupKey) / RkSum
                                                    Case 3 'Sub
                                                        TextMatrix(RowIndex, ColCount) = SubGroupHeatFlows(4, 0, GroupKey, MajorGroupKey) / RkSum
                                                    Case 4 'Sub2
                                                        TextMatrix(RowIndex, ColCount) = Sub2GroupHeatFlows(4, 0, GroupKey, MajorGroupKey) / RkSum
                                                    Case 5 'Sub3
                                                        TextMatrix(RowIndex, ColCount) = Sub3GroupHeatFlows(4, 0, GroupKey, MajorGroupKey) / RkSum
                                                End Select
                                            End If
                                            RowIndex = RowIndex + 1
                                        Else
                                            If RkSum <> 0 Then
                                                Select Case GroupLevel
                                                    Case 1 'Major
                                                        TextMatrix(RowIndex, ColCount) = NetworkMajorGroupHeatFlows(4, 0, GroupKey, MajorGroupKey) / RkSum
                                                    Case 2 'Minor
                                                        TextMatrix(RowIndex, ColCount) = NetworkMinorGroupHeatFlows(4, 0, GroupKey, MajorGroupKey) / RkSum
                                                    Case 3 'Sub
                                                        TextMatrix(RowIndex, ColCount) = NetworkSubGroupHeatFlows(4, 0, GroupKey, MajorGroupKey) / RkSum
                                                    Case 4 'Sub2
                                                        TextMatrix(RowIndex, ColCount) = NetworkSub2GroupHeatFlows(4, 0, GroupKey, MajorGroupKey) / RkSum
                                                    Case 5 'Sub3
                                                        TextMatrix(RowIndex, ColCount) = NetworkSub3GroupHeatFlows(4, 0, GroupKey, MajorGroupKey) / RkSum
                                                End Select
                                            End If
                                            RowIndex = RowIndex + 1
                                        End If

                                    End If

                                    ' Rows of group Rk columns follow the same temperature,
                                    ' conductance, heat order as the other passes.
                                    For TimeIndex = 0 To UpperBound2
                                        If ShowTemperatures Then
                                            TempIndex = -1
                                            For ListIndex = 0 To Temps.LocalGroupList.GetUpperBound(0) - 1
                                                If Temps.LocalGroupList(ListIndex) = TextMatrix(0, ColCount) And Temps.LocalGroupLevel(ListIndex) = (GroupLevel - 1) Then
                                                    TempIndex = ListIndex
                                                    Exit For
                                                End If
                                            Next ListIndex
                                            If TempIndex = -1 Then  'There is no data available for this Group
                                                TextMatrix(RowIndex, ColCount) = "Unknown"
                                            Else
                                                TextMatrix(RowIndex, ColCount) = Format$(Temps.LocalGroupData(TempIndex, TimeIndex), "0.0000")
                                            End If
                                            RowIndex = RowIndex + 1
                                        End If

                                        If ShowConductances Then
                                            If NetworkDoneCalculating Then
                                                Select Case GroupLevel
                                                    Case 1 'Major
                                                        TextMatrix(RowIndex, ColCount) = MajorGroupHeatFlows(4, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 2 'Minor
                                                        TextMatrix(RowIndex, ColCount) = MinorGroupHeatFlows(4, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 3 'Sub
                                                        TextMatrix(RowIndex, ColCount) = SubGroupHeatFlows(4, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 4 'Sub2
                                                        TextMatrix(RowIndex, ColCount) = Sub2GroupHeatFlows(4, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 5 'Sub3
                                                        TextMatrix(RowIndex, ColCount) = Sub3GroupHeatFlows(4, TimeIndex, GroupKey, MajorGroupKey)
                                                End Select
                                            Else
                                                Select Case GroupLevel
                                                    Case 1 'Major
                                                        TextMatrix(RowIndex, ColCount) = NetworkMajorGroupHeatFlows(4, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 2 'Minor
                                                        TextMatrix(RowIndex, ColCount) = NetworkMinorGroupHeatFlows(4, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 3 'Sub
                                                        TextMatrix(RowIndex, ColCount) = NetworkSubGroupHeatFlows(4, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 4 'Sub2
                                                        TextMatrix(RowIndex, ColCount) = NetworkSub2GroupHeatFlows(4, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 5 'Sub3
                                                        TextMatrix(RowIndex, ColCount) = NetworkSub3GroupHeatFlows(4, TimeIndex, GroupKey, MajorGroupKey)
                                                End Select
                                            End If
                                            RowIndex = RowIndex + 1
                                        End If
                                        If ShowHeatFlows Then
                                            If NetworkDoneCalculating Then
                                                Select Case GroupLevel
                                                    Case 1 'Major
                                                        TextMatrix(RowIndex, ColCount) = MajorGroupHeatFlows(5, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 2 'Minor
                                                        TextMatrix(RowIndex, ColCount) = MinorGroupHeatFlows(5, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 3 'Sub
                                                        TextMatrix(RowIndex, ColCount) = SubGroupHeatFlows(5, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 4 'Sub2
                                                        TextMatrix(RowIndex, ColCount) = Sub2GroupHeatFlows(5, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 5 'Sub3
                                                        TextMatrix(RowIndex, ColCount) = Sub3GroupHeatFlows(5, TimeIndex, GroupKey, MajorGroupKey)
                                                End Select
                                            Else
                                                Select Case GroupLevel
                                                    Case 1 'Major
                                                        TextMatrix(RowIndex, ColCount) = NetworkMajorGroupHeatFlows(5, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 2 'Minor
                                                        TextMatrix(RowIndex, ColCount) = NetworkMinorGroupHeatFlows(5, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 3 'Sub
                                                        TextMatrix(RowIndex, ColCount) = NetworkSubGroupHeatFlows(5, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 4 'Sub2
                                                        TextMatrix(RowIndex, ColCount) = NetworkSub2GroupHeatFlows(5, TimeIndex, GroupKey, MajorGroupKey)
                                                    Case 5 'Sub3
                                                        TextMatrix(RowIndex, ColCount) = NetworkSub3GroupHeatFlows(5, TimeIndex, GroupKey, MajorGroupKey)
                                                End Select
                                            End If

                                            TempIndex = -1
                                            For ListIndex = 0 To Heats.LocalGroupList.GetUpperBound(0) - 1
                                                If Heats.LocalGroupList(ListIndex) = GroupStr And Heats.LocalGroupLevel(ListIndex) = (GroupLevel - 1) Then
                                                    TempIndex = ListIndex
                                                    Exit For
                                                End If
                                            Next ListIndex
                                            If TempIndex = -1 Then
                                                SortSubmodelArray(RowIndex) = "Unknown"
                                            Else
                                                SortSubmodelArray(RowIndex) = Format$(Heats.LocalGroupData(TempIndex, TimeIndex), "0.0000")
                                            End If

                                            RowIndex = RowIndex + 1
                                        End If
                                    Next TimeIndex
                                    ColCount = ColCount + 1
                                End If
                            Next MajorGroupKey
                        End If
                        ' Trims TextMatrix to the group columns actually written. tString then
                        ' becomes the group name for the title rows.
                        ReDim Preserve TextMatrix(TextMatrix.GetUpperBound(0), ColCount - 1)
                        tString = GroupStr
                    Else

                        If NodeStr <> "" Then 'User has clicked on a known Node name

                            ' AndAlso stops before tmmConductors is read when TMMNetwork is
                            ' Nothing. A network without conductors builds no columns.
                            If Not IsNothing(TMMNetwork) AndAlso TMMNetwork.tmmConductors.Count > 0 Then
                                NodeIndex = -1
                                ' NodeHeat is the selected node's heat at the first timestep, and
                                ' it fills every heat row of the Temp/Source column. NodeIndex is
                                ' only a scratch value here and is replaced by the master search
                                ' below.
                                If Not IsNothing(Heats) Then
                                    NodeIndex = Heats.GetNodeIndex(NodeStr)
                                    NodeHeat = Heats.GetDataPoint(NodeIndex, 0)
                                End If
                                ' TempNodeIndex gets the first-timestep temperature here, but each
                                ' timestep loop below overwrites it with the selected node's
                                ' temperature at that step.
                                If Not IsNothing(Temps) Then
                                    NodeIndex = Temps.GetNodeIndex(NodeStr)
                                    TempNodeIndex = Temps.GetDataPoint(NodeIndex, 0)
                                End If

                                NodeIndex = BinarySearch(NodeStr, CondNodeIMaster, , -1, 0)
                                If NodeIndex <> -1 Then
                                    'Find first occurrence of named node in CondNodeIMaster
                                    Do While NodeIndex >= 0 AndAlso CondNodeIMaster(NodeIndex) = NodeStr
                                        If NodeIndex = 0 Then Exit Do
                                        NodeIndex = NodeIndex - 1
                                        If NodeIndex = 0 Then Exit Do
                                    Loop

                                    ' After the walk, NodeIndex is either inside the run or one
                                    ' place before it. This step handles the second case.
                                    If CondNodeIMaster(NodeIndex) <> NodeStr Then
                                        NodeIndex = NodeIndex + 1
                                    End If

                                    ' Each conductor in the run becomes one column. RowIndex
                                    ' restarts at 2 because rows 0 and 1 take the partner name and
                                    ' the conductor type.
                                    Do While NodeIndex <= CondNodeIMaster.GetUpperBound(0) AndAlso CondNodeIMaster(NodeIndex) = NodeStr
                                        RowIndex = 2

                                        For TimeIndex = 0 To Temps.NoTimesteps - 1
                                            'find node --> temps.getdatapoint(condlinks(condnodeicondindex(nodeindex)).nodejindex,timeindex)
                                            TempNodeIndex = Temps.GetDataPoint(CondLinks(CondNodeICondIndex(NodeIndex)).NodeIIndex, TimeIndex)
                                            TempNodeStr = Temps.GetNodeStr(CondLinks(CondNodeICondIndex(NodeIndex)).NodeJIndex)
                                            TempH23 = Temps.GetDataPoint(CondLinks(CondNodeICondIndex(NodeIndex)).NodeJIndex, TimeIndex)
                                            ' H23Temp is TempH23 passed through its string form
                                            ' and back. It is the partner temperature used both in
                                            ' the temperature row and in the heat formula.
                                            H23Temp = CSng(TempH23.ToString)
                                            'find hf --> heats.getdatapoint(condlinks(condnodeicondindex(nodeindex)).condindex,timeindex)
                                            If TimeIndex > Conds.NoTimesteps - 1 Then   'These steady state conductors only have one value for Conds
                                                DataLine = Conds.GetDataPoint(CondLinks(CondNodeICondIndex(NodeIndex)).CondIndex, 0)
                                            Else
                                                ' Transient conductors have one Conds value per
                                                ' timestep. The branch above reuses the first value
                                                ' once TimeIndex passes Conds.NoTimesteps.
                                                DataLine = Conds.GetDataPoint(CondLinks(CondNodeICondIndex(NodeIndex)).CondIndex, TimeIndex)
                                            End If

                                            ' Name, type and Bij cells are written once per
                                            ' column, on the first timestep.
                                            If TimeIndex = 0 Then
                                                TextMatrix(0, ColCount) = TempNodeStr
                                                TextMatrix(1, ColCount) = ConductorArray(CondLinks(CondNodeICondIndex(NodeIndex)).CondType)
                                                ' The Bij row is reserved only when ValueNodeArray
                                                ' has more than one element. That needs CapSum > 0
                                                ' and at least two nodes, since a zero CapSum shrank
                                                ' the array to one element.
                                                If ValueNodeArray.GetUpperBound(0) > 0 Then
                                                    TextMatrix(2, ColCount) = ""
                                                    RowIndex = RowIndex + 1
                                                End If
                                                ' For Rk conductors, Bij is the first-timestep
                                                ' conductance divided by the selected node's
                                                ' capacitance, and it is shown only when below 1.05.
                                                ' For example, 0.4 over 0.5 shows 0.8, while 0.6
                                                ' over 0.5 gives 1.2 and the cell stays blank. A
                                                ' node missing from ValueNodeArray also leaves it
                                                ' blank.
                                                If ConductorArray(CondLinks(CondNodeICondIndex(NodeIndex)).CondType) = "Rk" Then
                                                    If BinarySearch(NodeStr, ValueNodeArray, , -1, 0) = -1 Then
                                                    Else
                                                        If DataLine / CondArray(BinarySearch(NodeStr, ValueNodeArray, , -1, 0)) < 1.05 Then
                                                            TextMatrix(2, ColCount) = DataLine / CondArray(BinarySearch(NodeStr, ValueNodeArray, , -1, 0))
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            ' The temperature row shows the partner's temperature.
                                            ' SortSubmodelArray gets the selected node's
                                            ' temperature for the Temp/Source column.
                                            If ShowTemperatures Then
                                                TextMatrix(RowIndex, ColCount) = H23Temp
                                                ' TimeStep entries for data rows are written here
                                                ' and again by the label loop after the paths, which
                                                ' covers rows the submodel and group paths leave
                                                ' unset.
                                                TimeStep(RowIndex) = Temps.TimeSteps(TimeIndex)
                                                SortSubmodelArray(RowIndex) = TempNodeIndex.ToString  'Send this for sorting purposes later

                                                RowIndex = RowIndex + 1
                                            End If
                                            If ShowConductances Then
                                                TextMatrix(RowIndex, ColCount) = DataLine
                                                TimeStep(RowIndex) = Temps.TimeSteps(TimeIndex)

                                                RowIndex = RowIndex + 1
                                            End If
                                            ' Heat into the selected node. For L it is -G(Ti -
                                            ' Tj), with Ti the selected node: G 2, Ti 300 and Tj
                                            ' 290 give -20, meaning heat leaves the node.
                                            ' Otherwise the radiative form with SigmaVal and
                                            ' Toffset is used. The later SigmaMultiplier scaling
                                            ' of non-L heat cells then turns SigmaVal into
                                            ' LocalSigma in the shown value.
                                            If TextMatrix(1, ColCount) = "L" Then
                                                HIn = -DataLine * (TempNodeIndex - H23Temp)
                                            Else
                                                HIn = -DataLine * SigmaVal * ((TempNodeIndex + Toffset) ^ 4 - (H23Temp + Toffset) ^ 4)
                                            End If

                                            If ShowHeatFlows Then
                                                ' Magnitudes below 0.0001 use exponent form so that
                                                ' small flows keep digits; 0.00003 becomes 3.00E-05.
                                                ' Larger values keep five decimals.
                                                If Abs(HIn) < 0.0001 Then
                                                    TextMatrix(RowIndex, ColCount) = Format$(HIn, "0.00E-00")
                                                Else
                                                    TextMatrix(RowIndex, ColCount) = Format$(HIn, "0.00000")
                                                End If
                                                ' Every heat row of the Temp/Source column gets the
                                                ' same first-timestep NodeHeat, whatever the row's
                                                ' timestep.
                                                SortSubmodelArray(RowIndex) = CStr(NodeHeat)
                                                TimeStep(RowIndex) = Temps.TimeSteps(TimeIndex)

                                                RowIndex = RowIndex + 1
                                            End If
                                        Next TimeIndex

                                        ' Once ColCount passes the last column index, TextMatrix
                                        ' grows by 500 columns, keeping existing cells. This lets
                                        ' a node with more than 501 conductors still fit.
                                        ColCount = ColCount + 1
                                        If ColCount > TextMatrix.GetUpperBound(1) Then
                                            ReDim Preserve TextMatrix(TextMatrix.GetUpperBound(0), TextMatrix.GetUpperBound(1) + 500)
                                        End If
                                        NodeIndex = NodeIndex + 1
                                    Loop
                                End If

                                ' tString is set here, so the title is the node name even when no
                                ' conductor has NodeStr at its J end.
                                tString = NodeStr
                                NodeIndex = BinarySearch(NodeStr, CondNodeJMaster, , -1, 0)
                                If NodeIndex <> -1 Then
                                    'Find first occurrence of named node in CondNodeJMaster
                                    Do While NodeIndex >= 0 AndAlso CondNodeJMaster(NodeIndex) = NodeStr
                                        If NodeIndex = 0 Then Exit Do
                                        NodeIndex = NodeIndex - 1
                                        If NodeIndex = 0 Then Exit Do
                                    Loop

                                    If CondNodeJMaster(NodeIndex) <> NodeStr Then
                                        NodeIndex = NodeIndex + 1
                                    End If

                                    Do While NodeIndex <= CondNodeJMaster.GetUpperBound(0) AndAlso CondNodeJMaster(NodeIndex) = NodeStr
                                        RowIndex = 2

                                        For TimeIndex = 0 To Temps.NoTimesteps - 1
                                            'find node --> temps.getdatapoint(condlinks(condnodejcondindex(nodeindex)).nodeiindex,timeindex)
                                            TempNodeIndex = Temps.GetDataPoint(CondLinks(CondNodeJCondIndex(NodeIndex)).NodeJIndex, TimeIndex)
                                            TempNodeStr = Temps.GetNodeStr(CondLinks(CondNodeJCondIndex(NodeIndex)).NodeIIndex)
                                            TempH23 = Temps.GetDataPoint(CondLinks(CondNodeJCondIndex(NodeIndex)).NodeIIndex, TimeIndex)
                                            H23Temp = CSng(TempH23.ToString)
                                            'find hf --> heats.getdatapoint(condlinks(condnodejcondindex(nodeindex)).condindex,timeindex)
                                            If TimeIndex > Conds.NoTimesteps - 1 Then   'These steady state conductors only have one value for Conds
                                                DataLine = Conds.GetDataPoint(CondLinks(CondNodeJCondIndex(NodeIndex)).CondIndex, 0)
                                            Else
                                                DataLine = Conds.GetDataPoint(CondLinks(CondNodeJCondIndex(NodeIndex)).CondIndex, TimeIndex)
                                            End If

                                            If TimeIndex = 0 Then
                                                TextMatrix(0, ColCount) = TempNodeStr
                                                TextMatrix(1, ColCount) = ConductorArray(CondLinks(CondNodeJCondIndex(NodeIndex)).CondType)
                                                If ValueNodeArray.GetUpperBound(0) > 0 Then
                                                    TextMatrix(2, ColCount) = ""
                                                    RowIndex = RowIndex + 1
                                                End If
                                                If ConductorArray(CondLinks(CondNodeJCondIndex(NodeIndex)).CondType) = "Rk" Then
                                                    If BinarySearch(NodeStr, ValueNodeArray, , -1, 0) = -1 Then
                                                    Else
                                                        If DataLine / CondArray(BinarySearch(NodeStr, ValueNodeArray, , -1, 0)) < 1.05 Then
                                                            TextMatrix(2, ColCount) = DataLine / CondArray(BinarySearch(NodeStr, ValueNodeArray, , -1, 0))
                                                        End If
                                                    End If
                                                End If
                                            End If

                                            If ShowTemperatures Then
                                                TextMatrix(RowIndex, ColCount) = H23Temp
                                                TimeStep(RowIndex) = Temps.TimeSteps(TimeIndex)
                                                SortSubmodelArray(RowIndex) = TempNodeIndex.ToString  'Send this for sorting purposes later

                                                RowIndex = RowIndex + 1
                                            End If

                                            If ShowConductances Then
                                                TextMatrix(RowIndex, ColCount) = DataLine
                                                TimeStep(RowIndex) = Temps.TimeSteps(TimeIndex)

                                                RowIndex = RowIndex + 1
                                            End If
                                            If TextMatrix(1, ColCount) = "L" Then
                                                HIn = -DataLine * (TempNodeIndex - H23Temp)
                                            Else
                                                HIn = -DataLine * SigmaVal * ((TempNodeIndex + Toffset) ^ 4 - (H23Temp + Toffset) ^ 4)
                                            End If
                                            If ShowHeatFlows Then
                                                If Abs(HIn) < 0.0001 Then
                                                    TextMatrix(RowIndex, ColCount) = Format$(HIn, "0.00E-00")
                                                Else
                                                    TextMatrix(RowIndex, ColCount) = Format$(HIn, "0.00000")
                                                End If
                                                TimeStep(RowIndex) = Temps.TimeSteps(TimeIndex)
                                                SortSubmodelArray(RowIndex) = CStr(NodeHeat)

                                                RowIndex = RowIndex + 1
                                            End If
                                        Next TimeIndex

                                        ColCount = ColCount + 1
                                        If ColCount > TextMatrix.GetUpperBound(1) Then
                                            ReDim Preserve TextMatrix(TextMatrix.GetUpperBound(0), TextMatrix.GetUpperBound(1) + 500)
                                        End If
                                        NodeIndex = NodeIndex + 1
                                    Loop

                                    tString = NodeStr
                                End If
                            End If
                        End If
                    End If
                End If

                'Sort TextMatrix
                NodeRow = 7
                ' Final trim. For the node path it drops the unused part of the last 500-column
                ' block, and afterwards TextMatrix has exactly ColCount columns.
                ReDim Preserve TextMatrix(TextMatrix.GetUpperBound(0), ColCount - 1)
                ' Rebuilds the row labels with the same row count as TextMatrix. The labels decide
                ' which rows count as heat in the copy below.
                ReDim ValueTextArray(TextMatrix.GetUpperBound(0))
                ValueTextArray(0) = "Node"
                ValueTextArray(1) = "Type"
                ValueCount = 2
                ' The Bij label exists only when CapSum > 0, which shifts every data label down by
                ' one row.
                If CapSum > 0 Then
                    ValueTextArray(2) = "Bij"
                    ValueCount = ValueCount + 1
                End If
                ' Labels follow the writers' per-timestep order: Temp j, Cond j, Heat j. With 2
                ' timesteps, CapSum > 0 and all three shown, rows 3 to 8 read Temp j, Cond j, Heat
                ' j, Temp j, Cond j, Heat j.
                For i = 0 To Temps.NoTimesteps - 1
                    If ShowTemperatures Then
                        ValueTextArray(ValueCount) = "Temp j"
                        TimeStep(ValueCount) = Temps.TimeSteps(i)
                        ValueCount = ValueCount + 1
                    End If
                    If ShowConductances Then
                        ValueTextArray(ValueCount) = "Cond j"
                        TimeStep(ValueCount) = Temps.TimeSteps(i)
                        ValueCount = ValueCount + 1
                    End If
                    If ShowHeatFlows Then
                        ValueTextArray(ValueCount) = "Heat j"
                        TimeStep(ValueCount) = Temps.TimeSteps(i)
                        ValueCount = ValueCount + 1
                    End If
                Next i

                'Optimized Sort (eliminates rows that don't have values in them)
                RkLast = 0
                ' Unused first holds each column's type, and BubbleSort holds the identity order 0
                ' to ColCount - 1. The code below relies on QuickSort reordering BubbleSort in
                ' step with Unused, so that BubbleSort(i) is the TextMatrix column shown at sorted
                ' position i.
                ReDim Unused(ColCount - 1)
                ReDim BubbleSort(ColCount - 1)
                For i = 0 To ColCount - 1
                    Unused(i) = TextMatrix(1, i)
                    BubbleSort(i) = i
                Next i

                ' A single column needs no sort. With no columns, the arrays above are empty and
                ' the loops below do nothing.
                If ColCount > 1 Then
                    QuickSort(Unused, 0, ColCount - 1, True, CompareOptions.LongThenString, BubbleSort, Nothing, Nothing, Nothing, -1, False, "tarpBinaryHeatMap.SetHeatFlowData")
                End If
                ' RkLast ends as the last sorted position typed L, or -1 when no column is L. The
                ' positions after it are treated as the radiative block, so this assumes L columns
                ' sort ahead of R and Rk.
                RkLast = -1
                For i = 0 To ColCount - 1
                    If Unused(i) = "L" Then
                        RkLast = i
                    End If
                    ' The key row per choice is row 4 for Heat, row 2 for Temp, row 0 for Node and
                    ' row 3 for Cond. With no Bij row and all three quantities shown, rows 2, 3
                    ' and 4 hold the first timestep's temperature, conductance and heat, so only
                    ' that timestep drives the order.
                    Select Case SortByValue
                        Case "Type then Heat"
                            Unused(i) = TextMatrix(4, BubbleSort(i))
                        Case "Type then Temp"
                            Unused(i) = TextMatrix(2, BubbleSort(i))
                        Case "Type then Node"
                            Unused(i) = TextMatrix(0, BubbleSort(i))
                        Case "Type then Cond"
                            Unused(i) = TextMatrix(3, BubbleSort(i))
                        Case Else
                            ' The parameter itself is replaced, so the block choice below also
                            ' takes the numeric Values comparison for an unrecognised key.
                            SortByValue = "Type then Heat"
                            Unused(i) = TextMatrix(4, BubbleSort(i))
                    End Select
                Next i
                ' Each block is sorted separately, so L columns stay ahead of R and Rk whatever
                ' the key. Node names compare with LongThenString; every other key compares with
                ' Values.
                If SortByValue = "Type then Node" Then
                    'Sort the "L" part of the matrix first if needed
                    If RkLast > -1 Then
                        QuickSort(Unused, 0, RkLast, True, CompareOptions.LongThenString, BubbleSort, Nothing, Nothing, Nothing, -1, False, "tarpBinaryHeatMap.SetHeatFlowData")
                    End If
                    'Sort the "R" part of the matrix if needed
                    If RkLast + 1 < ColCount - 1 Then
                        QuickSort(Unused, RkLast + 1, ColCount - 1, True, CompareOptions.LongThenString, BubbleSort, Nothing, Nothing, Nothing, -1, False, "tarpBinaryHeatMap.SetHeatFlowData")
                    End If
                Else
                    'Sort the "L" part of the matrix first if needed
                    If RkLast > -1 Then
                        QuickSort(Unused, 0, RkLast, True, CompareOptions.Values, BubbleSort, Nothing, Nothing, Nothing, -1, False, "tarpBinaryHeatMap.SetHeatFlowData")
                    End If
                    'Sort the "R" part of the matrix if needed
                    If RkLast + 1 < ColCount - 1 Then
                        QuickSort(Unused, RkLast + 1, ColCount - 1, True, CompareOptions.Values, BubbleSort, Nothing, Nothing, Nothing, -1, False, "tarpBinaryHeatMap.SetHeatFlowData")
                    End If
                End If

                ' Recomputes the same row count as at the start: a base of 5, one Bij row when
                ' CapSum > 0, and one row per timestep for each shown quantity.
                RowIndex = 5
                If CapSum > 0 Then
                    RowIndex = RowIndex + 1
                End If
                If ShowTemperatures Then
                    RowIndex = RowIndex + Temps.NoTimesteps
                End If
                If ShowConductances Then
                    RowIndex = RowIndex + Temps.NoTimesteps
                End If
                If ShowHeatFlows Then
                    RowIndex = RowIndex + Temps.NoTimesteps
                End If
                ' HeatFlowData has seven summary columns before the conductor columns, which start
                ' at NodeRow 7. The summary columns are 0 time, 1 Temp/Source, 2 to 5 heat totals
                ' and 6 row label. Its rows are TextMatrix rows shifted down by 3, leaving rows 0
                ' to 2 for the title and Plot markers.
                ReDim HeatFlowData(ColCount + 7, RowIndex)
                ' The running totals are indexed by TextMatrix row.
                ReDim RHLIn(RowIndex - 1)
                ReDim RHLOut(RowIndex - 1)
                ReDim RHRkIn(RowIndex - 1)
                ReDim RHRkOut(RowIndex - 1)

                UnusedCount = RowIndex       'Preserves this so I can reuse RowIndex
                For i = 0 To ColCount - 1
                    ' Each candidate column is written at NodeRow, with its 1-based sorted
                    ' position and T and Q markers in the title rows. If the column is not kept,
                    ' the next column overwrites the same slot.
                    HeatFlowData(NodeRow, 0) = (i + 1).ToString()
                    HeatFlowData(NodeRow, 1) = "T"
                    HeatFlowData(NodeRow, 2) = "Q"
                    Flag = False

                    ' UnusedCount - 4 is the last TextMatrix row index. With CapSum > 0, 2
                    ' timesteps and all three quantities shown, UnusedCount is 12 and j runs 0 to
                    ' 8, covering Node, Type, Bij and six data rows.
                    For j = 0 To UnusedCount - 4   'This gets j to go to the number of timesteps
                        ' For any row index below 300000, RowIndex simply equals j.
                        If j < 300000 Then
                            RowIndex = j
                        Else
                            If ShowTemperatures And (j - 3) Mod 3 = 0 Then
                                RowIndex = RowIndex + 1
                            End If
                            If ShowConductances And (j - 3) Mod 3 = 1 Then
                                RowIndex = RowIndex + 1
                            End If
                            If ShowHeatFlows And (j - 3) Mod 3 = 2 Then
                                RowIndex = RowIndex + 1
                            End If
                        End If

                        ' L cells and all non-heat cells are copied as text. Radiative heat cells
                        ' are parsed, multiplied by SigmaMultiplier and converted back, so a
                        ' non-numeric radiative heat cell raises an error into ErrTrap.
                        If TextMatrix(1, BubbleSort(i)) = "L" Or ValueTextArray(j) <> "Heat j" Then
                            HeatFlowData(NodeRow, RowIndex + 3) = TextMatrix(j, BubbleSort(i))
                        Else
                            HeatFlowData(NodeRow, RowIndex + 3) = CStr(SigmaMultiplier * CSng(TextMatrix(j, BubbleSort(i)))).Trim  'kluge fix.... for some reason I don't understand, this heatflowdata grid gets multiplied by SigmaVal (very large number) after heat flows are calculated.  To get rid of the extra multiplier, divide by sigmaval here.
                        End If

                        ' Time and row label are the same for every column, so they are written
                        ' once, while the first column is copied.
                        If i = 0 Then
                            HeatFlowData(0, RowIndex + 3) = TimeStep(RowIndex)
                            HeatFlowData(6, RowIndex + 3) = ValueTextArray(RowIndex)
                        End If

                        ' The threshold test runs for every Heat j row, whatever MinHeat's sign,
                        ' and compares magnitudes. A radiative cell is scaled before the
                        ' comparison; an L cell is not. One passing heat cell keeps the whole
                        ' column: with MinHeat 0.5, heats of 0.2 and -0.7 keep it.
                        If MinHeat > 0 Or True Then
                            If ValueTextArray(j) = "Heat j" Then
                                If (TextMatrix(1, BubbleSort(i)) = "L" AndAlso ValueTextArray(j) = "Heat j" _
                                    AndAlso Abs(CSng(TextMatrix(j, BubbleSort(i)))) > Abs(MinHeat)) _
                                        OrElse (TextMatrix(1, BubbleSort(i)) <> "L" AndAlso ValueTextArray(j) = "Heat j" _
                                        AndAlso Abs(SigmaMultiplier * CSng(TextMatrix(j, BubbleSort(i)))) > Abs(MinHeat)) Then
                                    Flag = True

                                    ' Only heat cells that pass the threshold count toward the
                                    ' totals. Positive L values go to RHLIn and negative ones to
                                    ' RHLOut; R and Rk values go together to RHRkIn or RHRkOut.
                                    ' The radiative totals are stored unscaled and scaled when
                                    ' written out.
                                    If TextMatrix(1, BubbleSort(i)) = "L" And CSng(TextMatrix(j, BubbleSort(i))) > 0 Then
                                        RHLIn(j) += CSng(TextMatrix(j, BubbleSort(i)))
                                    ElseIf TextMatrix(1, BubbleSort(i)) = "L" And CSng(TextMatrix(j, BubbleSort(i))) < 0 Then
                                        RHLOut(j) += CSng(TextMatrix(j, BubbleSort(i)))
                                    ElseIf TextMatrix(1, BubbleSort(i)) = "R" And CSng(TextMatrix(j, BubbleSort(i))) > 0 Then
                                        RHRkIn(j) += CSng(TextMatrix(j, BubbleSort(i)))
                                    ElseIf TextMatrix(1, BubbleSort(i)) = "R" And CSng(TextMatrix(j, BubbleSort(i))) < 0 Then
                                        RHRkOut(j) += CSng(TextMatrix(j, BubbleSort(i)))
                                    ElseIf TextMatrix(1, BubbleSort(i)) = "Rk" And CSng(TextMatrix(j, BubbleSort(i))) > 0 Then
                                        RHRkIn(j) += CSng(TextMatrix(j, BubbleSort(i)))
                                    ElseIf TextMatrix(1, BubbleSort(i)) = "Rk" And CSng(TextMatrix(j, BubbleSort(i))) < 0 Then
                                        RHRkOut(j) += CSng(TextMatrix(j, BubbleSort(i)))
                                    End If
                                End If
                            End If
                        End If
                    Next j
                    ' Only kept columns advance NodeRow. A dropped column's slot is reused, and a
                    ' dropped last column lies past NodeRow - 1 and is cut off by the trim below.
                    ' With heat flows hidden, no row is labelled Heat j, so no column is kept and
                    ' only the seven summary columns remain.
                    If Flag Then
                        NodeRow += 1
                    End If
                Next i

                ' Fills the summary columns row by row. HeatFlowData row j is TextMatrix row j -
                ' 3, so SortSubmodelArray(j - 3) and the totals line up with the rows the columns
                ' came from. Starting at 5 skips the title rows and the Node and Type rows.
                For j = 5 To HeatFlowData.GetUpperBound(1) - 1
                    If j < 300000 Then
                        RowIndex = j
                        ' Temperature rows take the selected item's own temperature into the
                        ' Temp/Source column.
                        If HeatFlowData(6, RowIndex) = "Temp j" Then
                            HeatFlowData(1, RowIndex) = SortSubmodelArray(RowIndex - 3)
                        End If

                        ' Heat rows take the selected item's own heat and the four totals. The
                        ' radiative totals get the same SigmaMultiplier scaling as the radiative
                        ' cells they were summed from.
                        If HeatFlowData(6, RowIndex) = "Heat j" Then
                            HeatFlowData(1, RowIndex) = SortSubmodelArray(RowIndex - 3)
                            HeatFlowData(2, RowIndex) = RHLIn(RowIndex - 3)
                            HeatFlowData(3, RowIndex) = RHLOut(RowIndex - 3)
                            HeatFlowData(4, RowIndex) = RHRkIn(RowIndex - 3) * SigmaMultiplier
                            HeatFlowData(5, RowIndex) = RHRkOut(RowIndex - 3) * SigmaMultiplier
                        End If
                    Else
                        If ShowTemperatures And (j - 3) Mod 3 = 0 Then
                            RowIndex = RowIndex + 1
                        End If
                        If ShowConductances And (j - 3) Mod 3 = 1 Then
                            RowIndex = RowIndex + 1
                        End If
                        If ShowHeatFlows And (j - 3) Mod 3 = 2 Then
                            RowIndex = RowIndex + 1
                            HeatFlowData(2, RowIndex) = RHLIn(RowIndex)
                            HeatFlowData(3, RowIndex) = RHLOut(RowIndex)
                            HeatFlowData(4, RowIndex) = RHRkIn(RowIndex) * SigmaMultiplier
                            HeatFlowData(5, RowIndex) = RHRkOut(RowIndex) * SigmaMultiplier
                        End If
                    End If
                Next j

                ' The new first bound is NodeRow - 1, the last kept column. The row bound shrinks
                ' by one and still covers the last data row, which sits at TextMatrix row
                ' UnusedCount - 4 plus 3.
                HeatFlowData = RedimArrayPreserve(NodeRow - 1, HeatFlowData.GetUpperBound(1) - 1, HeatFlowData)

                ' Rows 0 to 2 of the first column repeat the title that the chosen path left in
                ' tString.
                HeatFlowData(0, 0) = tString
                HeatFlowData(0, 1) = tString
                HeatFlowData(0, 2) = tString
                HeatFlowData(6, 1) = "Plot"
                HeatFlowData(6, 2) = "Plot" 'This is so the row heights get adjusted

                ' Row 3 is the header row. The conductor columns hold the partner names there,
                ' copied from TextMatrix row 0, and these labels name the summary columns.
                HeatFlowData(1, 3) = "Temp/Source:"
                HeatFlowData(2, 3) = "Lin Heat In:"
                HeatFlowData(3, 3) = "Lin Heat Out:"
                HeatFlowData(4, 3) = "Rad Heat In:"
                HeatFlowData(5, 3) = "Rad Heat Out:"

                'convert the data to a presentable form
                'This next nested "For" Loop has to run independently of any other loops in this sub, since this sub is called
                'recursively by the output window (need to sort)
                For i = 0 To HeatFlowData.GetUpperBound(0)
                    For j = 0 To HeatFlowData.GetUpperBound(1)
                        ' Column 0 (times) and row 0 (titles) are skipped, and every other numeric
                        ' cell is reformatted by magnitude through Single. For example, 0.00005
                        ' gives 5.000E-05, 2500 gives 2.500E+03, 150.456 gives 150.46, 12.5 gives
                        ' 12.500, 3.14159 gives 3.142 and 0.25 gives 0.25000.
                        If Not (i = 0) And Not (j = 0) And IsNumericPlus(HeatFlowData(i, j)) Then

                            ' The range bounds are strict, except for 0.0001. Exactly 1000 takes
                            ' the ###0.00 branch (1000.00), exactly 10 takes #0.000 (10.000), and
                            ' exactly 1 takes 0.00000 (1.00000).
                            If Abs(CSng(HeatFlowData(i, j))) < 0.0001 Then
                                'I want to preserve scientific notation for values less than 0.0001
                                HeatFlowData(i, j) = Format$(CSng(HeatFlowData(i, j)), "0.000E+00")
                            ElseIf Abs(CSng(HeatFlowData(i, j))) > 1000 Then
                                'I want to preserve scientific notation for values greater than 1000
                                HeatFlowData(i, j) = Format$(CSng(HeatFlowData(i, j)), "0.000E+00")
                            ElseIf Abs(CSng(HeatFlowData(i, j))) > 100 Then
                                'I want to preserve all digits for values between 1000 and 100
                                HeatFlowData(i, j) = Format$(CSng(HeatFlowData(i, j)), "###0.00")
                            ElseIf Abs(CSng(HeatFlowData(i, j))) > 10 Then
                                'I want to preserve all digits for values between 100 and 10
                                HeatFlowData(i, j) = Format$(CSng(HeatFlowData(i, j)), "##0.000")
                            ElseIf Abs(CSng(HeatFlowData(i, j))) > 1 Then
                                'I want to preserve all digits for values between 10 and 1
                                HeatFlowData(i, j) = Format$(CSng(HeatFlowData(i, j)), "#0.000")
                            ElseIf Abs(CSng(HeatFlowData(i, j))) >= 0.0001 Then
                                'I want to preserve some digits after the decimal place for values between 0.0001 and 1
                                HeatFlowData(i, j) = Format$(CSng(HeatFlowData(i, j)), "0.00000")
                            Else
                                'I want to preserve some digits after the decimal place for values less than 0.0001
                                HeatFlowData(i, j) = Format$(CSng(HeatFlowData(i, j)), "0.00000")
                            End If
                        End If
                    Next j
                Next i

                ' Normal exit, so the block below runs only after an error jump.
                Exit Sub
ErrTrap:
                ' Breaks into an attached debugger. The error is not rethrown, so the caller gets
                ' a normal return with whatever results were built before it.
                If Debugger.IsAttached Then Stop
            End Sub
        End Class
    End Class

End Class
