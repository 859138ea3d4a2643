Partial Public Class ThermalModel

    Public Sub ReadRadkFile(Optional ByVal FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, Optional ByRef Progress As ProgressBar = Nothing)
        Throw New NotImplementedException("ReadRadkFile is written by issue 7")
    End Sub

    Public Sub SortOnNodeIJ(Optional ByVal SortNodeI As Boolean = True, Optional ByVal SortNodeJ As Boolean = True)
        Throw New NotImplementedException("SortOnNodeIJ is written by issue 7")
    End Sub

    Public Function WriteToBinaryFile(ByVal FileName As String, Optional ByVal Location As Long = 1, Optional ByVal NodesToOutput() As String = Nothing, Optional ByVal CondsToOutput() As String = Nothing, Optional ByVal FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, Optional ByRef Progress As ProgressBar = Nothing, Optional ByVal Arg8 As Boolean = False, Optional ByVal Arg9 As Boolean = False) As Long
        Throw New NotImplementedException("WriteToBinaryFile is written by issue 7")
    End Function

    Public Function ReadFromBinaryFile(ByVal FileName As String, Optional ByVal Location As Long = 1, Optional ByVal FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, Optional ByRef Progress As ProgressBar = Nothing) As Long
        Throw New NotImplementedException("ReadFromBinaryFile is written by issue 7")
    End Function
End Class

''' <summary>
''' Holds the conductor types of the heat flow tables. Each value is the first of the five
''' columns that a type takes in their heading arrays ("L", "R" and "Rk", five each).
''' </summary>
Public Class tmmBaseObject
    Public Enum CondTypes As Byte
        Capacitive = 0
        Resistive = 5
        Admittive = 10
    End Enum
End Class
