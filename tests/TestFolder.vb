' Each test runs in a fresh temporary folder that is the current folder, with the console captured.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Console.Out and the current folder are process-wide, so switching them in the constructor and
''' restoring them in Dispose is why parallel tests are turned off.
''' </summary>
Public MustInherit Class TestFolder
    Implements IDisposable

    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Protected ReadOnly Output As New StringWriter
    ''' <summary>
    ''' Field initializers run before the constructor body, so these fields hold the values from
    ''' before the switch.
    ''' </summary>
    Private ReadOnly OldFolder As String = Directory.GetCurrentDirectory()
    Private ReadOnly OldOut As TextWriter = Console.Out

    Protected Sub New()
        Directory.CreateDirectory(Folder)
        Directory.SetCurrentDirectory(Folder)
        Console.SetOut(Output)
    End Sub

    ''' <summary>
    ''' A name may include a subfolder, which must already exist.
    ''' </summary>
    Protected Sub Write(ByVal Name As String, ParamArray Lines() As String)
        File.WriteAllLines(Path.Combine(Folder, Name), Lines)
    End Sub

    Protected Function Read(ByVal Name As String) As String()
        Return File.ReadAllLines(Path.Combine(Folder, Name))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Console.SetOut(OldOut)
        Directory.SetCurrentDirectory(OldFolder)
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub
End Class
