''' <summary>
''' Runs Module1.main and Module1.DeleteFiles against a fake driver install and checks what they
''' leave behind. CreateDriver lays out a DLL folder, two program folders and registry keys under
''' HKLM in the test's registry folder. Answering clicks dialog buttons on a timer while the code
''' under test runs. KeyExists checks a key by looking for its directory in that folder. Dispose
''' removes only the top folders the test itself created, then the registry folder.
''' </summary>
Public Class Module1Tests
    Inherits RegistryFolder

    ''' <summary>
    ''' Every key main is expected to remove when the user answers Yes.
    ''' </summary>
    Private Shared ReadOnly Keys As String() = {"Drivers\TouchKit", "Drivers\USB\LoadClients\14371_1",
        "Drivers\USB\LoadClients\14371_2", "Drivers\USB\LoadClients\4660_1", "Drivers\USB\LoadClients\3823_1",
        "Drivers\USB\LoadClients\3823_2", "Drivers\Display\VIA", "SOFTWARE\Apps\LANNOTRA USB priviRia"}
    ''' <summary>
    ''' A sibling under LoadClients that is not in Keys, so it must survive the uninstall.
    ''' </summary>
    Private Const OtherKey As String = "Drivers\USB\LoadClients\1234_1"
    Private Shared ReadOnly Tops As String() = {"/CompactFlash", "/Windows"}
    Private Const DriverFolder As String = "/CompactFlash/Drivers/USB TOUCH/priviRia"
    Private Shared ReadOnly ProgramFolders As String() = {"/Windows/Programs/USB TOUCH/priviRia", "/Windows/程式集/USB TOUCH/priviRia"}
    ''' <summary>
    ''' Found when the instance is built, before CreateDriver runs, so folders that already existed
    ''' on the machine are never deleted.
    ''' </summary>
    Private ReadOnly created As String() = Tops.Where(Function(top) Not Directory.Exists(top)).ToArray()

    Public Overrides Sub Dispose()
        For Each top In created
            If Directory.Exists(top) Then Directory.Delete(top, True)
        Next
        MyBase.Dispose()
    End Sub

    Private Sub CreateDriver()
        Directory.CreateDirectory(DriverFolder)
        File.WriteAllText(DriverFolder & "/TouchKit.dll", "")
        For Each programFolder In ProgramFolders
            Directory.CreateDirectory(programFolder)
        Next
        For Each key In Keys
            CReg.CreateKey(CReg.HKLM, key)
        Next
        ' A three-level subkey chain under Keys(1), so removing that key also needs its subkeys
        ' gone.
        CReg.CreateKey(CReg.HKLM, Keys(1) & "\Default\Default\TouchKit")
        CReg.CreateKey(CReg.HKLM, OtherKey)
    End Sub

    Private Function KeyExists(key As String) As Boolean
        ' Each key is stored as a directory, with its backslashes turned into path separators.
        Return Directory.Exists(Path.Combine(Folder, "HKEY_LOCAL_MACHINE", key.Replace("\", "/")))
    End Function

    ''' <summary>
    ''' Runs action while a timer answers each dialog that opens with its button named answer, or
    ''' OK, and returns the captions of the dialogs it answered.
    ''' </summary>
    Private Shared Function Answering(answer As String, action As Action) As List(Of String)
        Dim captions As New List(Of String)
        ' A Windows Forms timer ticks on the message loop, so it still fires while a modal dialog
        ' shown by the action is pumping messages.
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    For Each form As Form In Application.OpenForms
                        For Each button In form.Controls.OfType(Of Button)()
                            If button.Text = answer OrElse button.Text = "OK" Then
                                captions.Add(form.Text)
                                button.PerformClick()
                                ' Only one button is clicked per tick, so OpenForms is not walked
                                ' further after the click closes a form.
                                Return
                            End If
                        Next
                    Next
                End Sub
            timer.Start()
            action()
        End Using
        Return captions
    End Function

    <Fact>
    Public Sub YesRemovesTheDriverFoldersAndKeysOnly()
        CreateDriver()
        ' Answering Yes makes main show two dialogs, both captioned "Uninstall Drivers".
        Assert.Equal({"Uninstall Drivers", "Uninstall Drivers"}, Answering("Yes", AddressOf Module1.main))
        Assert.False(Directory.Exists("/CompactFlash/Drivers"))
        Assert.All(ProgramFolders, Sub(programFolder) Assert.False(Directory.Exists(programFolder)))
        Assert.All(Keys, Sub(key) Assert.False(KeyExists(key)))
        Assert.True(KeyExists(OtherKey))
    End Sub

    <Fact>
    Public Sub NoLeavesEverything()
        CreateDriver()
        ' Answering No gives one dialog and removes nothing.
        Assert.Equal({"Uninstall Drivers"}, Answering("No", AddressOf Module1.main))
        Assert.True(File.Exists(DriverFolder & "/TouchKit.dll"))
        Assert.All(ProgramFolders, Sub(programFolder) Assert.True(Directory.Exists(programFolder)))
        Assert.All(Keys, Sub(key) Assert.True(KeyExists(key)))
    End Sub

    <Fact>
    Public Sub DeleteFilesKeepsOnlyParentsThatHoldOtherFiles()
        CreateDriver()
        File.WriteAllText("/CompactFlash/Drivers/other.dll", "")
        ' DeleteFiles shows no dialog, and because other.dll is still in Drivers, only USB TOUCH
        ' is removed beneath it.
        Assert.Empty(Answering("OK", AddressOf Module1.DeleteFiles))
        Assert.False(Directory.Exists("/CompactFlash/Drivers/USB TOUCH"))
        Assert.True(File.Exists("/CompactFlash/Drivers/other.dll"))
        Assert.All(ProgramFolders, Sub(programFolder) Assert.False(Directory.Exists(programFolder)))

        File.Delete("/CompactFlash/Drivers/other.dll")
        ' CreateDriver can run again over leftovers. Without other.dll, Drivers is now empty and
        ' is removed as well.
        CreateDriver()
        Assert.Empty(Answering("OK", AddressOf Module1.DeleteFiles))
        Assert.False(Directory.Exists("/CompactFlash/Drivers"))
    End Sub
End Class
