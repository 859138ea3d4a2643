' Marks node entries in each parameter that name a deleted group with the string "DELETE", keeping
' every node list the same length.
Imports System.Windows.Forms

Partial Public Class tarpSession
    Inherits Control

#Region " Webmerge Clean-Up and Optimisation "

    Public Sub PurgeDeletedGroupAndParamReferences(ByVal DeletedGroups() As String, ByVal DeletedParams() As String)

        'mark any deleted groups in nodes for deletion
        For i As Integer = 0 To tarpParameters.Count - 1
            ' Starts at index 1, so the entry at index 0 of each node list is never compared or
            ' marked.
            For j As Integer = 1 To tarpParameters.Item(i).NodesInParameter.GetUpperBound(0)
                ' An empty DeletedGroups array has upper bound -1, so this loop does not run and
                ' nothing is marked.
                For k As Integer = 0 To DeletedGroups.GetUpperBound(0)
                    If tarpParameters.Item(i).NodesInParameter(j) = DeletedGroups(k) Then
                        tarpParameters.Item(i).NodesInParameter(j) = "DELETE"
                    End If
                Next
            Next
            Dim tempnum As Integer = 1
            For m As Integer = 1 To tarpParameters.Item(i).NodesInParameter.GetUpperBound(0)
            Next
        Next

    End Sub

#End Region

End Class
