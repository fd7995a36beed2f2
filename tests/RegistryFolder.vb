''' <summary>
''' Points the coredll.dll stand-in at a registry folder of the test's own, removed afterwards.
''' </summary>
Public MustInherit Class RegistryFolder
    Implements IDisposable
    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

    Protected Sub New()
        Environment.SetEnvironmentVariable("COREDLL_REGISTRY", Folder)
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
    End Sub
End Class
