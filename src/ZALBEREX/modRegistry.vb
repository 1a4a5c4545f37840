' Reads and writes registry values through Microsoft.Win32: a RegistryHive value is mapped to its
' root key, then a subkey is opened or created and a value is read or set. MakeKeys builds the
' REGBASE path under the current user one level at a time. Failures come back as a return value or
' an error string rather than as an exception.
Imports Microsoft.Win32

Namespace ZALBEREX
Module modRegistry
    Public Const REGBASE As String = "Software\Fentafen Tech\Patronus"

    'Check registry value of a Key

    Public Function RegValue(ByVal Hive As RegistryHive, _
        ByVal Key As String, _
        ByVal ValueName As String, _
        Optional ByRef ErrInfo As String = "") As String

        ' RegValue returns the value as a string, or an empty string when the key or value is
        ' absent. ErrInfo is ByRef, so the caller's variable receives either an exception message
        ' or the not-found text.
        Dim HiveKey As RegistryKey = Nothing
        Dim SubKey As RegistryKey = Nothing
        Dim ReturnString As String = ""

        'Calls local registry
        Select Case Hive
            Case RegistryHive.ClassesRoot
                HiveKey = Registry.ClassesRoot
            Case RegistryHive.CurrentUser
                HiveKey = Registry.CurrentUser
            Case RegistryHive.LocalMachine
                HiveKey = Registry.LocalMachine
            Case RegistryHive.CurrentConfig
                HiveKey = Registry.CurrentConfig
            Case RegistryHive.DynData
                HiveKey = Registry.DynData
            Case RegistryHive.PerformanceData
                HiveKey = Registry.PerformanceData
            Case RegistryHive.Users
                HiveKey = Registry.Users
        End Select

        ' A Hive value that matches no Case leaves HiveKey as Nothing, so OpenSubKey throws and
        ' the exception message ends up in ErrInfo.
        Try
            'open key and return specific value
            SubKey = HiveKey.OpenSubKey(Key)

            If (Not SubKey Is Nothing) Then
                ReturnString = CStr(SubKey.GetValue(ValueName))
                SubKey.Close()
            End If
        Catch ex As Exception
            ErrInfo = ex.Message
        Finally
            ' This runs after both success and failure. A missing value and a stored empty string
            ' both compare equal to "" in VB, so either one sets the not-found text, unless
            ' ErrInfo was already non-empty on entry or was filled by the Catch.
            If ErrInfo = "" And ReturnString = "" Then
                ErrInfo = "No value found for requested registry key"
            End If

        End Try

        Return ReturnString

    End Function

    ''' <summary>
    ''' Creates each level of the REGBASE path under the current user in turn, or opens a level that
    ''' already exists, and closes every handle, so later reads and writes under REGBASE find the
    ''' key.
    ''' </summary>
    Public Sub MakeKeys()
        Dim MainKey As RegistryKey
        Dim BaseKey As RegistryKey

        MainKey = Registry.CurrentUser
        BaseKey = MainKey.CreateSubKey("Software")
        BaseKey.Close()
        BaseKey = MainKey.CreateSubKey("Software\Fentafen Tech")
        BaseKey.Close()
        BaseKey = MainKey.CreateSubKey(REGBASE)
        BaseKey.Close()
    End Sub

    Public Function WriteToRegistry(ByVal ParentKeyHive As RegistryHive, ByVal SubKeyName As String, ByVal ValueName As String, ByVal Value As Object) As Boolean
        Try
            Dim SubKey As RegistryKey = Nothing
            Dim ParentKey As RegistryKey = Nothing

            Select Case ParentKeyHive
                Case RegistryHive.ClassesRoot
                    ParentKey = Registry.ClassesRoot
                Case RegistryHive.CurrentUser
                    ParentKey = Registry.CurrentUser
                Case RegistryHive.LocalMachine
                    ParentKey = Registry.LocalMachine
                Case RegistryHive.CurrentConfig
                    ParentKey = Registry.CurrentConfig
                Case RegistryHive.DynData
                    ParentKey = Registry.DynData
                Case RegistryHive.PerformanceData
                    ParentKey = Registry.PerformanceData
                Case RegistryHive.Users
                    ParentKey = Registry.Users
            End Select

            ' OpenSubKey returns Nothing for a key that does not exist, so the key is created
            ' instead; the key that CreateSubKey returns is writable.
            SubKey = ParentKey.OpenSubKey(SubKeyName, True) ' true to allow writing to the key
            If SubKey Is Nothing Then
                SubKey = ParentKey.CreateSubKey(SubKeyName)
            End If

            ' SetValue picks the registry value kind from the runtime type of Value, so an Integer
            ' is stored as a DWORD and a String as a string value.
            SubKey.SetValue(ValueName, Value)
            SubKey.Close()
            Return True

        Catch ex As Exception
            ' Any exception is reported only as False, for example access being denied, or an
            ' unmatched hive leaving ParentKey as Nothing.
            Return False

        End Try

    End Function

End Module
End Namespace
