' Wraps the registry functions exported by coredll.dll so callers can create, read, write and
' delete keys and values under a predefined root, and can load a driver from a registry path. Each
' value helper opens the key below the root handle, makes one native call or a size query followed
' by a read, and closes the handle in a Finally block, so every return path releases it. Every
' helper returns the native status code, where ERROR_SUCCESS (0) means success. Results come back
' through ByRef arguments. The shared root handles are built once from intPtrkeyName when the
' class is first used.
Imports System.Runtime.InteropServices
Imports System.Text

Public Class CReg
    ''' <summary>
    ''' Handle value that intPtrkeyName uses for "HKLM"; the other roots are written inline there.
    ''' </summary>
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Public Const ERROR_SUCCESS As Integer = 0
    ''' <summary>
    ''' Shared roots are filled from intPtrkeyName in declaration order; HKLM can use
    ''' HKEY_LOCAL_MACHINE because a Const needs no initialization.
    ''' </summary>
    Public Shared HKCR As IntPtr = intPtrkeyName("HKCR")
    Public Shared HKCU As IntPtr = intPtrkeyName("HKCU")
    Public Shared HKLM As IntPtr = intPtrkeyName("HKLM")
    Public Shared HKU As IntPtr = intPtrkeyName("HKU")
    ''' <summary>
    ''' Byte length of EnumKey's name buffer, written after each name is read: 401, because ReDim
    ''' takes the upper bound 400.
    ''' </summary>
    Public Shared intStep As Integer


    ''' <summary>
    ''' Value type codes passed to and returned by the native calls; this class writes only types 1
    ''' and 4, and NoKey is the placeholder before a query fills in the type.
    ''' </summary>
    Public Enum KeyType As Integer
        NoKey = 0
        StringKey = 1
        DwordKey = 4
    End Enum

    ''' <summary>
    ''' Access flags for the open and create calls; every call in this class passes None.
    ''' </summary>
    Public Enum KeyAccess As Integer
        None = 0
        QueryValue = 1
        SetValue = 2
        CreateSubKey = 4
        EnumerateSubKeys = 8
        Notify = 16
        CreateLink = 32
    End Enum

    ''' <summary>
    ''' Native entry points, each returning a status code; handles from RegCreateKeyEx or
    ''' RegOpenKeyEx are released with RegCloseKey.
    ''' </summary>
    Private Declare Function RegCreateKeyEx Lib "coredll.dll" Alias "RegCreateKeyEx" (ByVal hkey As IntPtr, ByVal lpSubKey As String, ByVal Reserved As Integer, ByVal lpClass As StringBuilder, ByVal dwOptions As Integer, ByVal samDesired As KeyAccess, ByVal lpSecurityAttributes As IntPtr, ByRef phkResult As IntPtr, ByRef lpdwDisposition As Integer) As Integer
    Private Declare Function RegSetValueEx Lib "coredll.dll" Alias "RegSetValueEx" (ByVal hkey As IntPtr, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As KeyType, ByVal lpData As Byte(), ByVal cbData As Integer) As Integer
    Private Declare Function RegOpenKeyEx Lib "coredll.dll" Alias "RegOpenKeyEx" (ByVal hkey As IntPtr, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As KeyAccess, ByRef phkResult As IntPtr) As Integer
    Private Declare Function RegQueryValueEx Lib "coredll.dll" Alias "RegQueryValueEx" (ByVal hkey As IntPtr, ByVal lpValueName As String, ByVal lpReserved As IntPtr, ByRef lpType As KeyType, ByVal lpData As Byte(), ByRef lpcbData As Integer) As Integer
    Private Declare Function RegDeleteKey Lib "coredll.dll" Alias "RegDeleteKey" (ByVal hkey As IntPtr, ByVal subkeyName As String) As Integer
    Private Declare Function RegDeleteValue Lib "coredll.dll" Alias "RegDeleteValue" (ByVal hkey As IntPtr, ByVal valueName As String) As Integer
    Private Declare Function RegCloseKey Lib "coredll.dll" Alias "RegCloseKey" (ByVal hkey As IntPtr) As Integer
    ''' <summary>
    ''' The name buffer is declared as bytes, so EnumKey decodes the UTF-16 name itself.
    ''' </summary>
    Private Declare Function RegEnumKeyEx Lib "coredll.dll" Alias "RegEnumKeyEx" (ByVal hkey As IntPtr, ByVal dwIndex As Integer, ByVal lpName As Byte(), ByRef lpcbName As Integer, ByVal lpReserved As Integer, ByVal lpClass As String, ByRef lpcbClass As Integer, ByVal lpftLastWriteTime As Integer) As Integer
    Private Declare Function RegEnumKey Lib "coredll.dll" Alias "RegEnumKey" (ByVal hKey As IntPtr, ByVal dwIndex As Integer, ByVal lpName As String, ByVal cbName As Integer) As Integer

    ''' <summary>
    ''' Maps HKCR, HKCU, HKLM or HKU to its predefined root handle; any other string falls through
    ''' the Select, so the function returns IntPtr.Zero.
    ''' </summary>
    Public Shared Function intPtrkeyName(ByVal strhkeyName As String) As IntPtr
        Dim keyName As IntPtr
        Select Case strhkeyName
            Case "HKCR"
                keyName = New System.IntPtr(&H80000000)

                Return keyName
            Case "HKCU"
                keyName = New System.IntPtr(&H80000001)

                Return keyName
            Case "HKLM"
                keyName = New System.IntPtr(HKEY_LOCAL_MACHINE)

                Return keyName
            Case "HKU"
                keyName = New System.IntPtr(&H80000003)

                Return keyName
        End Select
    End Function

    ''' <summary>
    ''' Creates the key, or opens it if it already exists, and returns only the status; the handle
    ''' is closed at once, so the value helpers reopen the key by path.
    ''' </summary>
    Public Shared Function CreateKey(ByVal RootKey As IntPtr, ByVal keyName As String) As Integer

        ' Create a key in a registry
        Dim hkey As IntPtr = System.IntPtr.Zero
        Dim disposition As Integer = 0
        Try
            ' This call will create or open (if already exists) the key
            Return RegCreateKeyEx(RootKey, keyName, 0, Nothing, 0, _
                KeyAccess.None, System.IntPtr.Zero, hkey, disposition)
        Finally
            ' hkey starts as Zero, so if no handle was set, the close is skipped.
            If hkey <> System.IntPtr.Zero Then
                RegCloseKey(hkey)
            End If
        End Try
    End Function

    ''' <summary>
    ''' The key is only opened, not created, so it must already exist (see CreateKey); if the open
    ''' fails, its status is returned and nothing is written.
    ''' </summary>
    Public Shared Function CreateValueString(ByVal RootKey As IntPtr, ByVal keyName As String, ByVal valueName As String, ByVal stringData As String) As Integer

        ' Create a string value and set its value
        Dim hkey As IntPtr = System.IntPtr.Zero
        Try
            Dim result As Integer = RegOpenKeyEx(RootKey, keyName, 0, _
                KeyAccess.None, hkey)
            If (ERROR_SUCCESS <> result) Then
                Return result
            End If

            ' Written as UTF-16 plus a terminating null, which the stored size includes: "abc"
            ' becomes 8 bytes (4 characters × 2).
            Dim buf As Byte() = System.Text.Encoding.Unicode.GetBytes(stringData & Chr(0))
            Return RegSetValueEx(hkey, valueName, 0, KeyType.StringKey, buf, buf.Length)
        Finally
            If hkey <> System.IntPtr.Zero Then
                RegCloseKey(hkey)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same open-then-set pattern as CreateValueString; the value is stored as the 4 BitConverter
    ''' bytes in the machine's byte order.
    ''' </summary>
    Public Shared Function CreateValueDWORD(ByVal RootKey As IntPtr, ByVal keyName As String, ByVal valueName As String, ByVal dwordData As Integer) As Integer
        ' Create a DWORD value and set its value
        Dim hkey As IntPtr = System.IntPtr.Zero
        Try
            Dim result As Integer = RegOpenKeyEx(RootKey, keyName, 0, _
                KeyAccess.None, hkey)
            If (ERROR_SUCCESS <> result) Then
                Return result
            End If
            Dim buf As Byte() = System.BitConverter.GetBytes(dwordData)
            Return RegSetValueEx(hkey, valueName, 0, KeyType.DwordKey, buf, buf.Length)
        Finally
            If hkey <> System.IntPtr.Zero Then
                RegCloseKey(hkey)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the value with two queries: the first passes no buffer so that the call reports the
    ''' byte count, and the second fills a buffer of that size. stringResult is set only on success;
    ''' any failing step returns its status and leaves stringResult unchanged.
    ''' </summary>
    Public Shared Function GetStringValue(ByVal RootKey As IntPtr, ByVal keyName As String, ByVal valueName As String, ByRef stringResult As String) As Integer
        ' Retrieve an string value
        Dim buf As Byte() = Nothing
        ' The first query overwrites this with the stored size in bytes.
        Dim dataLength As Integer = 255
        Dim type As KeyType = KeyType.NoKey
        Dim hkey As IntPtr = System.IntPtr.Zero
        Try
            ' Open the key to query value
            Dim result As Integer = RegOpenKeyEx(RootKey, keyName, 0, _
                KeyAccess.None, hkey)
            If (ERROR_SUCCESS <> result) Then
                Return result
            End If

            ' Determine the size of the value
            result = RegQueryValueEx(hkey, valueName, System.IntPtr.Zero, _
                type, Nothing, dataLength)
            If (ERROR_SUCCESS <> result) Then
                Return result
            End If

            ' Allocate buffer of appropriate size and retreive the value
            buf = New Byte(dataLength) {}
            result = RegQueryValueEx(hkey, valueName, System.IntPtr.Zero, _
                type, buf, dataLength)
            If (ERROR_SUCCESS <> result) Then
                Return result
            End If

            'The last character is Chr(0)
            stringResult = System.Text.Encoding.Unicode.GetString(buf, 0, dataLength - 2)
            Return ERROR_SUCCESS
        Finally
            If hkey <> System.IntPtr.Zero Then
                RegCloseKey(hkey)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Opens the key and fills dwordResult from a fixed-size read; dwordResult is set only when the
    ''' second query succeeds.
    ''' </summary>
    Public Shared Function GetDWORDValue(ByVal RootKey As IntPtr, ByVal keyName As String, ByVal valueName As String, ByRef dwordResult As Integer) As Integer

        ' Retrieve a DWORD value
        Dim hkey As IntPtr = System.IntPtr.Zero
        Try
            Dim result As Integer = RegOpenKeyEx(RootKey, keyName, 0, _
                KeyAccess.None, hkey)
            If (ERROR_SUCCESS <> result) Then
                Return result
            End If

            ' Unlike sting, DWORD size is known
            Dim buf As Byte() = Nothing
            Dim dataLength As Integer = 0
            Dim type As KeyType = KeyType.NoKey
            ' The status and length from this size query are not used; dataLength is reset from
            ' the fixed buffer below.
            result = RegQueryValueEx(hkey, valueName, System.IntPtr.Zero, type, Nothing, dataLength)

            ' Marshal.SizeOf(Integer) is 4, and as an upper bound it gives a 5-byte buffer, which
            ' dataLength then reports to the call.
            buf = New Byte(Marshal.SizeOf(GetType(Integer))) {}
            dataLength = buf.Length
            type = KeyType.NoKey
            result = RegQueryValueEx(hkey, valueName, System.IntPtr.Zero, type, buf, dataLength)

            If (ERROR_SUCCESS <> result) Then
                Return result
            End If
            ' Reads the first 4 bytes in the machine's byte order, mirroring CreateValueDWORD.
            dwordResult = System.BitConverter.ToInt32(buf, 0)
            Return ERROR_SUCCESS
        Finally
            If hkey <> System.IntPtr.Zero Then
                RegCloseKey(hkey)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the status of the delete, or the status of the open if the key cannot be opened.
    ''' </summary>
    Public Shared Function DeleteValue(ByVal RootKey As IntPtr, ByVal keyName As String, ByVal valueName As String) As Integer

        ' Delete a value
        Dim hkey As IntPtr = System.IntPtr.Zero
        Try
            Dim result As Integer = RegOpenKeyEx(RootKey, keyName, 0, _
                KeyAccess.None, hkey)
            If (ERROR_SUCCESS <> result) Then
                Return result
            End If
            Return RegDeleteValue(hkey, valueName)
        Finally
            If hkey <> System.IntPtr.Zero Then
                RegCloseKey(hkey)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Passes the root handle straight to the native call, so keyName is the full path below the
    ''' root and there is no handle to close.
    ''' </summary>
    Public Shared Function DeleteKey(ByVal RootKey As IntPtr, ByVal keyName As String) As Integer

        ' Delete a key
        Return RegDeleteKey(RootKey, keyName)
    End Function

    ''' <summary>
    ''' strName must already have room for at least 50 entries, because it is filled by index and
    ''' never resized. At most 50 subkeys are read, and the count of names filled in is returned.
    ''' </summary>
    Public Shared Function EnumKey(ByVal RootKey As IntPtr, ByVal keyName As String, ByRef strName() As String) As Integer
        Dim hkey As IntPtr = System.IntPtr.Zero
        Dim icount As Integer = 0
        Dim result As Integer
        Dim lpcbNameMAX As Integer
        Dim lpName As Byte()
        Try
            result = RegOpenKeyEx(RootKey, keyName, 0, _
                          KeyAccess.None, hkey)
            ' If the open fails, the native status is returned instead of a count.
            If (ERROR_SUCCESS <> result) Then
                Return result
            End If

            ' This serves as both the capacity given to the call and, after a successful call, the
            ' returned name length.
            lpcbNameMAX = 200
            ' lpcbNameMAX counts UTF-16 characters, so the buffer gets two bytes for each.
            ReDim lpName(lpcbNameMAX * 2)

            ' Stops at the first non-zero status, including the one returned once the index passes
            ' the last subkey, or after 50 names.
            While icount < 50
                result = RegEnumKeyEx(hkey, icount, lpName, lpcbNameMAX, 0, 0, 0, 0)
                If (result = 0) Then
                    ' Only lpcbNameMAX characters are decoded: a 5-character name takes 10 bytes,
                    ' so leftover bytes from a longer earlier name are left out.
                    strName(icount) = System.Text.Encoding.Unicode.GetString(lpName, 0, lpcbNameMAX * 2)
                    icount = icount + 1
                    intStep = lpName.Length
                    ' RegEnumKeyEx overwrites the size argument with the name length in characters,
                    ' which the name is decoded by; it is reset to 200 before the next index.
                    lpcbNameMAX = 200
                Else
                    Return icount
                End If
            End While
            Return icount
        Finally
            If hkey <> System.IntPtr.Zero Then
                RegCloseKey(hkey)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Asks the system to load the driver described by the registry key path and returns the device
    ''' handle as an Integer; ActivateDevice gives zero on failure.
    ''' </summary>
    Public Shared Function LoadDriver(ByVal strKeyPath As String) As Integer
        Dim ret As IntPtr
        ret = CReg.ActivateDevice(strKeyPath, 0)
        Return ret.ToInt32()
    End Function
    Public Declare Function ActivateDevice Lib "coredll.dll" Alias "ActivateDevice" (ByVal lpszDevKey As String, ByVal dwClientInfo As Integer) As IntPtr
    ''' <summary>
    ''' Public so that code outside the class can commit registry changes, as removeReg does after
    ''' its deletions.
    ''' </summary>
    Public Declare Function RegFlushKey Lib "coredll.dll" Alias "RegFlushKey" (ByVal hkey As IntPtr) As Integer

End Class
