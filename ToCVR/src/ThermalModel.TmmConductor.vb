' Stores a thermal model's conductor records and finds them by a text key. Each tmmConductor sits
' in the list inherited from CollectionBase. The indexer builds a key from each entry's Submodel
' and CondNo and scans the list in order. Clone copies a conductor's fields into a new object.
Option Strict Off
Option Explicit On

Partial Public Class ThermalModel


    Partial Public Class tmmConductorsCollection
        Inherits CollectionBase


#Region "tmmConductorsCollection Public Properties"

        ''' <summary>
        ''' The key is Submodel, a dot, then CondNo as text. For example, Submodel "WALL" with
        ''' CondNo 12 matches CondID "WALL.12".
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal CondID As String) As tmmConductor
            Get
                For i As Integer = 0 To Count - 1
                    ' The scan returns the first match, so if two entries share a key, the later
                    ' one is never reached.
                    If CType(List.Item(i), tmmConductor).Submodel & "." & CStr(CType(List.Item(i), tmmConductor).CondNo) = CondID Then Return CType(List.Item(i), tmmConductor)
                Next
                ' When nothing matches, a message box is shown and Nothing is returned, so callers
                ' must check for Nothing before using the result.
                MsgBox("Conductor " & CondID & " not found..")
                Return Nothing
            End Get
        End Property

#End Region


        Public Class tmmConductor
#Region "tmmConductor Public Properties"
            Public PreceedingComment As String
            Public TrailingComment As String

            Public Submodel As String
            Public CondNo As Integer
            Public CondType As String
            Public CondGenerationType As String
            Public NodeI As Integer
            Public SubmodelI As String
            Public NodeJ As Integer
            Public SubmodelJ As String
            Public CondExpression As String
            Public CondValue As Single
            Public IndexForNodeI As Integer
            Public IndexForNodeJ As Integer

#End Region

#Region "tmmConductor Public Functions"
            'A clone function to create a new object
            Public Function Clone() As tmmConductor
                ' IndexForNodeI and IndexForNodeJ are not assigned here, so the copy keeps their
                ' default of zero.
                Dim newConductor As New tmmConductor
                newConductor.PreceedingComment = PreceedingComment
                newConductor.TrailingComment = TrailingComment
                newConductor.Submodel = Submodel
                newConductor.CondNo = CondNo
                newConductor.CondType = CondType
                newConductor.CondGenerationType = CondGenerationType
                newConductor.NodeI = NodeI
                newConductor.SubmodelI = SubmodelI
                newConductor.NodeJ = NodeJ
                newConductor.SubmodelJ = SubmodelJ
                newConductor.CondExpression = CondExpression
                newConductor.CondValue = CondValue
                Return newConductor
            End Function
#End Region
        End Class

    End Class


    Public Class tmmArray

    End Class
    Public Class tmmVariable

    End Class

End Class
