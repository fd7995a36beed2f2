<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CRegTests
    Inherits RegistryFolder

    <Fact>
    Public Sub IntPtrkeyNameMapsTheFourRootsAndNothingElse()
        ' Each of the four short root names maps to its own handle value, and the abbreviation
        ' must match exactly.
        Assert.Equal(New IntPtr(&H80000000), CReg.intPtrkeyName("HKCR"))
        Assert.Equal(New IntPtr(&H80000001), CReg.intPtrkeyName("HKCU"))
        Assert.Equal(New IntPtr(&H80000002), CReg.intPtrkeyName("HKLM"))
        Assert.Equal(New IntPtr(&H80000003), CReg.intPtrkeyName("HKU"))
        ' Lower case and the full root name both give IntPtr.Zero, so the lookup is case-sensitive
        ' and accepts only the abbreviations.
        Assert.Equal(IntPtr.Zero, CReg.intPtrkeyName("hklm"))
        Assert.Equal(IntPtr.Zero, CReg.intPtrkeyName("HKEY_LOCAL_MACHINE"))
    End Sub

    <Fact>
    Public Sub ValuesReadBackWhatWasWrittenUntilDeleted()
        Dim text As String = Nothing
        Dim number As Integer
        ' Every call returns 0 on success, and writing a value needs its key to exist first.
        Assert.Equal(0, CReg.CreateKey(CReg.HKLM, "Drivers\TouchKit"))
        Assert.Equal(0, CReg.CreateValueString(CReg.HKLM, "Drivers\TouchKit", "Dll", "touchkit.dll"))
        Assert.Equal(0, CReg.CreateValueDWORD(CReg.HKLM, "Drivers\TouchKit", "Order", 305419896))
        Assert.Equal(0, CReg.GetStringValue(CReg.HKLM, "Drivers\TouchKit", "Dll", text))
        Assert.Equal("touchkit.dll", text)
        Assert.Equal(0, CReg.GetDWORDValue(CReg.HKLM, "Drivers\TouchKit", "Order", number))
        Assert.Equal(305419896, number)

        Assert.Equal(0, CReg.DeleteValue(CReg.HKLM, "Drivers\TouchKit", "Dll"))
        ' Once the value is deleted, the read returns 2 and leaves text unchanged, so it still
        ' holds the earlier result.
        Assert.Equal(2, CReg.GetStringValue(CReg.HKLM, "Drivers\TouchKit", "Dll", text))
        Assert.Equal("touchkit.dll", text)
    End Sub

    <Fact>
    Public Sub DeleteKeyRemovesSubkeysAndValuesOnce()
        Dim names(49) As String
        CReg.CreateKey(CReg.HKLM, "Drivers\USB\LoadClients\14371_1\Default\Default\TouchKit")
        CReg.CreateValueString(CReg.HKLM, "Drivers\USB\LoadClients\14371_1", "Dll", "touchkit.dll")
        ' A single delete removes the key, its three-level subkey chain and its value.
        Assert.Equal(0, CReg.DeleteKey(CReg.HKLM, "Drivers\USB\LoadClients\14371_1"))
        ' LoadClients itself survives with no subkeys left, so the count is 0.
        Assert.Equal(0, CReg.EnumKey(CReg.HKLM, "Drivers\USB\LoadClients", names))
        ' A second delete of the same key fails, so the result is nonzero.
        Assert.NotEqual(0, CReg.DeleteKey(CReg.HKLM, "Drivers\USB\LoadClients\14371_1"))
    End Sub

    <Fact>
    Public Sub LoadDriverNeedsAKeyWithADllValue()
        CReg.CreateKey(CReg.HKLM, "Drivers\TouchKit")
        CReg.CreateValueString(CReg.HKLM, "Drivers\TouchKit", "Dll", "touchkit.dll")
        ' On success LoadDriver returns a nonzero result; a key that does not exist gives 0.
        Assert.NotEqual(0, CReg.LoadDriver("Drivers\TouchKit"))
        Assert.Equal(0, CReg.LoadDriver("Drivers\Missing"))
    End Sub

    <Fact>
    Public Sub EnumKeyGivesExactNamesAndAtMostFifty()
        Dim names(49) As String
        Dim longName As New String("K"c, 150)
        ' The 150-character name checks that long names come back whole.
        For Each name In {"Default", "Calibration", "Dll", longName}
            CReg.CreateKey(CReg.HKLM, "Drivers\TouchKit\" & name)
        Next
        Assert.Equal(4, CReg.EnumKey(CReg.HKLM, "Drivers\TouchKit", names))
        ' Names come back sorted, not in creation order: Calibration, Default, Dll, then the long
        ' name.
        Assert.Equal({"Calibration", "Default", "Dll", longName}, names.Take(4))

        names = New String(49) {}
        ' Creates 55 keys, "00" to "54", with two digits so sorted order is numeric order.
        For i = 0 To 54
            CReg.CreateKey(CReg.HKLM, "Drivers\USB\LoadClients\" & i.ToString("00"))
        Next
        ' EnumKey stops at the 50 slots of names, so "50" to "54" are left out and the last slot
        ' holds "49".
        Assert.Equal(50, CReg.EnumKey(CReg.HKLM, "Drivers\USB\LoadClients", names))
        Assert.Equal("49", names(49))
    End Sub
End Class
