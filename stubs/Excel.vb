Namespace Global.Microsoft.Office.Interop.Excel
    Public Class Application
    End Class
    Public Class Workbook
    End Class
    Public Class Worksheet
    End Class
    Public Class Range
    End Class
    Public Class Chart
    End Class
    Public Class QueryTable
    End Class
End Namespace
Namespace Global.Microsoft.Office.Core
    Public Enum MsoChartElementType
        x
    End Enum
End Namespace
