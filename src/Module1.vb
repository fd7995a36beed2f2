''' <summary>
''' Runs a driver uninstall. After the user confirms with Yes, it deletes the driver's storage and
''' program folders, then removes its keys under HKLM through CReg and asks for a reboot. Files are
''' removed before registry keys. Each of those two steps catches its own exceptions and shows the
''' message, so a failure in one does not block the other or the closing message.
''' </summary>
Module Module1

    ''' <summary>
    ''' Any answer other than Yes ends the program with nothing changed; the ElseIf only spells out
    ''' the No case.
    ''' </summary>
    Sub main()
        Dim ret As DialogResult
        ret = MessageBox.Show("Are you uninstalling this drivers?", "Uninstall Drivers", MessageBoxButtons.YesNo, _
        MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
        If (ret = DialogResult.Yes) Then
            DeleteFiles()
            removeReg()
            MessageBox.Show("The Driver is uninstalled , plase reboot the system", "Uninstall Drivers")
        ElseIf (ret = DialogResult.No) Then
            Return
        End If
    End Sub

    ''' <summary>
    ''' Deletes the innermost folder and its contents first, then removes the parent folders only
    ''' when they are empty, so each emptiness check sees the earlier deletes.
    ''' </summary>
    Public Sub DeleteFiles()
        Dim path As String = "\CompactFlash\Drivers"
        Dim path1 As String = "\CompactFlash\Drivers\USB TOUCH"
        Dim path2 As String = "\CompactFlash\Drivers\USB TOUCH\priviRia"
        Dim path3 As String = "\Windows\Programs\USB TOUCH\priviRia"
        Dim path4 As String = "\Windows\程式集\USB TOUCH\priviRia"
        Dim path5 As String = "\Windows\程序\USB TOUCH\priviRia"
        Try
            If System.IO.Directory.Exists(path2) Then
                System.IO.Directory.Delete(path2, True)
            End If

            If System.IO.Directory.Exists(path1) Then
                ' Files and subfolders are both counted, so a folder that still holds another
                ' driver's files is kept.
                If System.IO.Directory.GetFileSystemEntries(path1).Length = 0 Then
                    System.IO.Directory.Delete(path1)
                End If
            End If

            ' Checked after path1, so removing an empty path1 can leave this folder empty as well.
            If System.IO.Directory.Exists(path) Then
                If System.IO.Directory.GetFileSystemEntries(path).Length = 0 Then
                    System.IO.Directory.Delete(path)
                End If
            End If

            ' These folders are deleted with everything in them, whatever else they hold.
            If System.IO.Directory.Exists(path3) Then
                System.IO.Directory.Delete(path3, True)
            End If

            If System.IO.Directory.Exists(path4) Then
                System.IO.Directory.Delete(path4, True)
            End If

            If System.IO.Directory.Exists(path5) Then
                System.IO.Directory.Delete(path5, True)
            End If
        Catch ex As Exception
            ' An exception skips every later step in this method; main still goes on to removeReg.
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each DeleteKey status lands in ret and is overwritten by the next call, so a missing key
    ''' neither stops the sequence nor gets reported; only exceptions reach the message box.
    ''' </summary>
    Public Sub removeReg()
        Try
            Dim ret As Integer
            Dim keyName As String
            keyName = "Drivers\TouchKit"
            ret = CReg.DeleteKey(CReg.HKLM, keyName)
            keyName = "Drivers\USB\LoadClients\14371_1"
            ret = CReg.DeleteKey(CReg.HKLM, keyName)
            keyName = "Drivers\USB\LoadClients\14371_2"
            ret = CReg.DeleteKey(CReg.HKLM, keyName)
            keyName = "Drivers\USB\LoadClients\4660_1"
            ret = CReg.DeleteKey(CReg.HKLM, keyName)
            keyName = "Drivers\USB\LoadClients\3823_1"
            ret = CReg.DeleteKey(CReg.HKLM, keyName)
            keyName = "Drivers\USB\LoadClients\3823_2"
            ret = CReg.DeleteKey(CReg.HKLM, keyName)
            keyName = "Drivers\Display\VIA"
            ret = CReg.DeleteKey(CReg.HKLM, keyName)
            keyName = "SOFTWARE\Apps\LANNOTRA USB priviRia"
            ret = CReg.DeleteKey(CReg.HKLM, keyName)
            ' Run after all the deletions so they are written to storage before the requested
            ' reboot.
            CReg.RegFlushKey(CReg.HKLM)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
End Module
