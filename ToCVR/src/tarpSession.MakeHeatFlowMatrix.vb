' Flattens one grouping level's four-dimensional heat-flow arrays into HeatFlowMatrix, a
' two-dimensional string table with one column for each pair of groups whose flow components 1, 3
' and 5 sum to a nonzero value at a chosen timestep. MakeHeatFlowMatrix picks a name list and a
' flow array by GroupLevel. It walks every pair once, with the first index below the second, and
' copies the two names and six flow components into fixed rows. The name and flow arrays are class
' fields that must be filled before the call; the method only reads them and replaces
' HeatFlowMatrix. Option Strict Off is what lets the Single flow values be stored in string cells
' without explicit conversion.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Math
Imports System.Windows.Forms
Partial Public Class tarpSession
    Inherits System.Windows.Forms.Control

#Region "tarpBinaryHeatMapCollection"
    Partial Public Class tarpBinaryHeatMapCollection
        Inherits CollectionBase

#Region " tarpBinaryHeatMap"
        Partial Public Class tarpBinaryHeatMap
            ''' <summary>
            ''' Output of MakeHeatFlowMatrix: rows 0 and 1 hold a pair's names, rows 2 to 7 hold
            ''' flow components 1, 3, 0, 2, 5 and 4 in that order, and dimension 1 indexes the
            ''' pairs. Pairs sit in the last dimension because ReDim Preserve can only resize the
            ''' last dimension of an array.
            ''' </summary>
            Public HeatFlowMatrix As String(,)
            ''' <summary>
            ''' Group names per level; an entry's position is the index used in the third and fourth
            ''' dimensions of the matching HeatFlows array, so each name array and its flow array
            ''' must stay aligned.
            ''' </summary>
            Dim MajorGroupNames() As String
            Dim MinorGroupNames() As String
            Dim SubGroupNames() As String
            Dim Sub2GroupNames() As String
            Dim Sub3GroupNames() As String
            Dim MajorSubmodelGroupNames() As String
            ''' <summary>
            ''' Flow arrays are indexed as (component, timestep, first group, second group);
            ''' MakeHeatFlowMatrix reads components 0 to 5 and only the cells where the second group
            ''' index is above the first.
            ''' </summary>
            Dim MajorGroupHeatFlows(,,,) As Single
            Dim MinorGroupHeatFlows(,,,) As Single
            Dim SubGroupHeatFlows(,,,) As Single
            Dim Sub2GroupHeatFlows(,,,) As Single
            Dim Sub3GroupHeatFlows(,,,) As Single
            Dim MajorSubmodelGroupHeatFlows(,,,) As Single

            ''' <summary>
            ''' GroupLevel 1 to 5 picks the major, minor, sub, sub2 and sub3 arrays, and 255 picks
            ''' the major-submodel arrays; any other value leaves HeatFlowMatrix as it was.
            ''' TimestepIndex selects the second dimension of the flow array and defaults to 1.
            ''' </summary>
            Sub MakeHeatFlowMatrix(ByVal GroupLevel As Byte, Optional ByVal TimestepIndex As Int32 = 1)
                ' NameCounter starts at zero on every call and is both the next free column and,
                ' at the end, the count of pairs stored.
                Dim NameCounter As Int32, Name As Int32, CV As Int32
                Select Case GroupLevel
                    Case 1
                        ' Starts with 101 columns (0 to 100), discarding any table from an earlier
                        ' call.
                        ReDim HeatFlowMatrix(7, 100)
                        ' Initialize HeatFlowMatrix
                        For Name = 0 To MajorGroupNames.GetUpperBound(0)
                            ' Starting CV at Name + 1 visits each unordered pair once and skips
                            ' the diagonal; with four names this gives six pairs (0-1, 0-2, 0-3,
                            ' 1-2, 1-3, 2-3). A name array with a single entry yields no pairs.
                            For CV = Name + 1 To MajorGroupNames.GetUpperBound(0)
                                ' A pair is kept when components 1, 3 and 5 sum to a nonzero
                                ' value; components 0, 2 and 4 play no part in the test, and
                                ' values such as 2, -2 and 0 sum to zero, so that pair is left
                                ' out.
                                If MajorGroupHeatFlows(1, TimestepIndex, Name, CV) + MajorGroupHeatFlows(3, TimestepIndex, Name, CV) + MajorGroupHeatFlows(5, TimestepIndex, Name, CV) <> 0.0 Then
                                    HeatFlowMatrix(0, NameCounter) = MajorGroupNames(Name)
                                    HeatFlowMatrix(1, NameCounter) = MajorGroupNames(CV)
                                    ' Single values become strings through implicit conversion,
                                    ' which Option Strict Off allows; the odd components go to
                                    ' rows 2, 3 and 6 and the even ones to rows 4, 5 and 7.
                                    HeatFlowMatrix(2, NameCounter) = MajorGroupHeatFlows(1, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(3, NameCounter) = MajorGroupHeatFlows(3, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(4, NameCounter) = MajorGroupHeatFlows(0, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(5, NameCounter) = MajorGroupHeatFlows(2, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(6, NameCounter) = MajorGroupHeatFlows(5, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(7, NameCounter) = MajorGroupHeatFlows(4, TimestepIndex, Name, CV)
                                    NameCounter += 1
                                    ' Adds 100 spare columns whenever the next free column falls
                                    ' past the end: after the 101st stored pair NameCounter is
                                    ' 101, above the bound of 100, so the bound becomes 201 while
                                    ' the stored columns are kept.
                                    If NameCounter > HeatFlowMatrix.GetUpperBound(1) Then ReDim Preserve HeatFlowMatrix(7, NameCounter + 100)
                                End If
                            Next CV
                        Next Name
                        ' Trims the spare columns so the upper bound of dimension 1 is the last
                        ' stored pair; with 7 pairs the bound becomes 6, and with none it becomes
                        ' -1, leaving a table with no columns.
                        ReDim Preserve HeatFlowMatrix(7, NameCounter - 1)
                    ' Cases 2 to 5 and 255 repeat the level 1 steps with their own name and flow
                    ' arrays, so a change to the row layout or the filter must be made in every
                    ' case.
                    Case 2
                        ReDim HeatFlowMatrix(7, 100)
                        ' GetUpperBound throws if this level's name array was never assigned, and
                        ' the flow array must be at least as large as the name array in its last
                        ' two dimensions or the index read fails.
                        For Name = 0 To MinorGroupNames.GetUpperBound(0)
                            For CV = Name + 1 To MinorGroupNames.GetUpperBound(0)
                                If MinorGroupHeatFlows(1, TimestepIndex, Name, CV) + MinorGroupHeatFlows(3, TimestepIndex, Name, CV) + MinorGroupHeatFlows(5, TimestepIndex, Name, CV) <> 0.0 Then
                                    HeatFlowMatrix(0, NameCounter) = MinorGroupNames(Name)
                                    HeatFlowMatrix(1, NameCounter) = MinorGroupNames(CV)
                                    HeatFlowMatrix(2, NameCounter) = MinorGroupHeatFlows(1, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(3, NameCounter) = MinorGroupHeatFlows(3, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(4, NameCounter) = MinorGroupHeatFlows(0, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(5, NameCounter) = MinorGroupHeatFlows(2, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(6, NameCounter) = MinorGroupHeatFlows(5, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(7, NameCounter) = MinorGroupHeatFlows(4, TimestepIndex, Name, CV)
                                    NameCounter += 1
                                    If NameCounter > HeatFlowMatrix.GetUpperBound(1) Then ReDim Preserve HeatFlowMatrix(7, NameCounter + 100)
                                End If
                            Next CV
                        Next Name
                        ReDim Preserve HeatFlowMatrix(7, NameCounter - 1)
                    Case 3
                        ReDim HeatFlowMatrix(7, 100)
                        For Name = 0 To SubGroupNames.GetUpperBound(0)
                            For CV = Name + 1 To SubGroupNames.GetUpperBound(0)
                                If SubGroupHeatFlows(1, TimestepIndex, Name, CV) + SubGroupHeatFlows(3, TimestepIndex, Name, CV) + SubGroupHeatFlows(5, TimestepIndex, Name, CV) <> 0.0 Then
                                    HeatFlowMatrix(0, NameCounter) = SubGroupNames(Name)
                                    HeatFlowMatrix(1, NameCounter) = SubGroupNames(CV)
                                    HeatFlowMatrix(2, NameCounter) = SubGroupHeatFlows(1, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(3, NameCounter) = SubGroupHeatFlows(3, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(4, NameCounter) = SubGroupHeatFlows(0, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(5, NameCounter) = SubGroupHeatFlows(2, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(6, NameCounter) = SubGroupHeatFlows(5, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(7, NameCounter) = SubGroupHeatFlows(4, TimestepIndex, Name, CV)
                                    NameCounter += 1
                                    If NameCounter > HeatFlowMatrix.GetUpperBound(1) Then ReDim Preserve HeatFlowMatrix(7, NameCounter + 100)
                                End If
                            Next CV
                        Next Name
                        ReDim Preserve HeatFlowMatrix(7, NameCounter - 1)
                    Case 4
                        ReDim HeatFlowMatrix(7, 100)
                        For Name = 0 To Sub2GroupNames.GetUpperBound(0)
                            For CV = Name + 1 To Sub2GroupNames.GetUpperBound(0)
                                If Sub2GroupHeatFlows(1, TimestepIndex, Name, CV) + Sub2GroupHeatFlows(3, TimestepIndex, Name, CV) + Sub2GroupHeatFlows(5, TimestepIndex, Name, CV) <> 0.0 Then
                                    HeatFlowMatrix(0, NameCounter) = Sub2GroupNames(Name)
                                    HeatFlowMatrix(1, NameCounter) = Sub2GroupNames(CV)
                                    HeatFlowMatrix(2, NameCounter) = Sub2GroupHeatFlows(1, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(3, NameCounter) = Sub2GroupHeatFlows(3, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(4, NameCounter) = Sub2GroupHeatFlows(0, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(5, NameCounter) = Sub2GroupHeatFlows(2, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(6, NameCounter) = Sub2GroupHeatFlows(5, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(7, NameCounter) = Sub2GroupHeatFlows(4, TimestepIndex, Name, CV)
                                    NameCounter += 1
                                    If NameCounter > HeatFlowMatrix.GetUpperBound(1) Then ReDim Preserve HeatFlowMatrix(7, NameCounter + 100)
                                End If
                            Next CV
                        Next Name
                        ReDim Preserve HeatFlowMatrix(7, NameCounter - 1)
                    Case 5
                        ReDim HeatFlowMatrix(7, 100)
                        For Name = 0 To Sub3GroupNames.GetUpperBound(0)
                            For CV = Name + 1 To Sub3GroupNames.GetUpperBound(0)
                                If Sub3GroupHeatFlows(1, TimestepIndex, Name, CV) + Sub3GroupHeatFlows(3, TimestepIndex, Name, CV) + Sub3GroupHeatFlows(5, TimestepIndex, Name, CV) <> 0.0 Then
                                    HeatFlowMatrix(0, NameCounter) = Sub3GroupNames(Name)
                                    HeatFlowMatrix(1, NameCounter) = Sub3GroupNames(CV)
                                    HeatFlowMatrix(2, NameCounter) = Sub3GroupHeatFlows(1, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(3, NameCounter) = Sub3GroupHeatFlows(3, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(4, NameCounter) = Sub3GroupHeatFlows(0, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(5, NameCounter) = Sub3GroupHeatFlows(2, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(6, NameCounter) = Sub3GroupHeatFlows(5, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(7, NameCounter) = Sub3GroupHeatFlows(4, TimestepIndex, Name, CV)
                                    NameCounter += 1
                                    If NameCounter > HeatFlowMatrix.GetUpperBound(1) Then ReDim Preserve HeatFlowMatrix(7, NameCounter + 100)
                                End If
                            Next CV
                        Next Name
                        ReDim Preserve HeatFlowMatrix(7, NameCounter - 1)
                    ' Level 255 sits apart from the numbered levels 1 to 5 and uses the
                    ' major-submodel name and flow arrays.
                    Case 255
                        ReDim HeatFlowMatrix(7, 100)
                        For Name = 0 To MajorSubmodelGroupNames.GetUpperBound(0)
                            For CV = Name + 1 To MajorSubmodelGroupNames.GetUpperBound(0)
                                If MajorSubmodelGroupHeatFlows(1, TimestepIndex, Name, CV) + MajorSubmodelGroupHeatFlows(3, TimestepIndex, Name, CV) + MajorSubmodelGroupHeatFlows(5, TimestepIndex, Name, CV) <> 0.0 Then
                                    HeatFlowMatrix(0, NameCounter) = MajorSubmodelGroupNames(Name)
                                    HeatFlowMatrix(1, NameCounter) = MajorSubmodelGroupNames(CV)
                                    HeatFlowMatrix(2, NameCounter) = MajorSubmodelGroupHeatFlows(1, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(3, NameCounter) = MajorSubmodelGroupHeatFlows(3, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(4, NameCounter) = MajorSubmodelGroupHeatFlows(0, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(5, NameCounter) = MajorSubmodelGroupHeatFlows(2, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(6, NameCounter) = MajorSubmodelGroupHeatFlows(5, TimestepIndex, Name, CV)
                                    HeatFlowMatrix(7, NameCounter) = MajorSubmodelGroupHeatFlows(4, TimestepIndex, Name, CV)
                                    NameCounter += 1
                                    If NameCounter > HeatFlowMatrix.GetUpperBound(1) Then ReDim Preserve HeatFlowMatrix(7, NameCounter + 100)
                                End If
                            Next CV
                        Next Name
                        ' After this trim, callers can read the pair count as
                        ' HeatFlowMatrix.GetUpperBound(1) + 1.
                        ReDim Preserve HeatFlowMatrix(7, NameCounter - 1)
                End Select

            End Sub

        End Class

#End Region

    End Class

#End Region

End Class
