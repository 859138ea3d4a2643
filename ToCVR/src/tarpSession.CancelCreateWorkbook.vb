' Aborts workbook creation by closing the open workbook without saving and quitting Excel, then
' deleting any output file on disk, clearing the running flag and invoking the callback.
Imports Microsoft.Office.Interop.Excel

Partial Public Class tarpSession
    Inherits Control

    Public Sub CancelCreateWorkbook()
        Dim FSO2 As New Common.FSO2
        Dim ua As Long

        xlSheet = Nothing

        If Not IsNothing(xlBook) Then
            xlBook.Close(False)
            xlBook = Nothing
            ' Excel is quit only inside this branch, so it happens only when a workbook was open.
            If Not IsNothing(xlApp) Then
                xlApp.Quit()
                xlApp = Nothing
            End If
        End If
        If FSO2.FileExists(AdditionalFiles.ExcelOutputFile) Then
            Kill(AdditionalFiles.ExcelOutputFile)
        End If
        ToCVR.IsRunning = False
        _SetToMakeXL.Invoke()
    End Sub

End Class
