' Wraps Microsoft.Win32 registry access in shared functions that take a HiveConstants root and a
' subkey path, and turn exceptions into plain results. Reads fall back to a caller-supplied
' default, writes return False, and deletions return a ReturnCode. GetRegistryHive maps the root
' to a Registry base key for the read, write and list functions, while KeyExists, DeleteKey and
' DeleteValue repeat that mapping inline. WriteDWord and WriteString call KeyExists first to
' decide whether to create the subkey, then reopen it writable. When the new value equals the
' default, they delete the value instead of storing it.
Imports System.Collections.Generic
Imports Microsoft.Win32
Imports System.Diagnostics.CodeAnalysis
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports System.Security


Friend NotInheritable Class BRRegistry
    ' ReSharper disable InconsistentNaming
    Public Const APP_REG_LEGACY_PS_KEY As String = "SOFTWARE\PrinoVik"
    Public Const APP_REG_BR_KEY As String = "SOFTWARE\GaldeLio"
    ' ReSharper restore InconsistentNaming

#Region "Public Enums And Constants"
    ''' <summary>
    ''' Only the first member has an explicit value; each later member takes the next value in
    ''' declaration order, so reordering or inserting members changes every value after it.
    ''' </summary>
    Enum HiveConstants As Integer
        ''' <summary>
        ''' In VB the literal &amp;H80000000 is an Integer, so it is negative (-2147483648), and
        ''' HKEY_CURRENT_USER is -2147483647 and so on.
        ''' </summary>
        HKEY_CLASSES_ROOT = &H80000000
        HKEY_CURRENT_USER
        HKEY_LOCAL_MACHINE
        HKEY_USERS
        HKEY_PERFORMANCE_DATA
    End Enum

    Enum KeyExistsReturnCode As Integer
        ''' <summary>
        ''' Exists is -1 and DoesNotExist is 0, which lets callers test the result as a Boolean.
        ''' WriteDWord and WriteString compare it with 0, so only DoesNotExist triggers subkey
        ''' creation.
        ''' </summary>
        Exists = -1
        DoesNotExist = 0
        InvalidRootHive = 1
        ArgumentNull = 2
        ArgumentInvalid = 3
        IOError = 4
        SecurityError = 5
        Unauthorised = 6
        OtherError = 7
    End Enum

    Enum ReturnCode As Integer
        OK = 0
        InvalidRootHive = 1
        ArgumentNull = 2
        ArgumentInvalid = 3
        IOError = 4
        SecurityError = 5
        Unauthorised = 6
        OtherError = 7
    End Enum
#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns Nothing for any value outside the five enum members; each caller treats Nothing as
    ''' failure before touching the key.
    ''' </summary>
    Private Shared Function GetRegistryHive(ByVal root As HiveConstants) As RegistryKey

        Dim registryHive As RegistryKey = Nothing

        Select Case root

            Case HiveConstants.HKEY_CLASSES_ROOT
                registryHive = Registry.ClassesRoot

            Case HiveConstants.HKEY_CURRENT_USER
                registryHive = Registry.CurrentUser

            Case HiveConstants.HKEY_LOCAL_MACHINE
                registryHive = Registry.LocalMachine

            Case HiveConstants.HKEY_PERFORMANCE_DATA
                registryHive = Registry.PerformanceData

            Case HiveConstants.HKEY_USERS
                registryHive = Registry.Users

        End Select

        Return registryHive

    End Function

    ''' <summary>
    ''' A missing hive, missing subkey, missing value or any exception all yield [default], so the
    ''' caller cannot tell these cases apart.
    ''' </summary>
    Public Shared Function ReadString(ByVal root As HiveConstants, _
                               ByVal subKey As String, _
                               ByVal valueName As String, _
                               Optional ByVal [default] As String = "") As String
        Try
            Dim registryHive As RegistryKey = GetRegistryHive(root)
            If registryHive Is Nothing Then
                Return [default]
            End If

            Using registryKey As RegistryKey = registryHive.OpenSubKey(subKey)
                If registryKey Is Nothing Then
                    Return [default]
                End If

                ' CStr converts non-string data, so a DWORD holding 5 comes back as "5". Data that
                ' CStr cannot convert throws, and the Catch returns [default].
                Return CStr(registryKey.GetValue(valueName, [default]))
            End Using
        Catch exception As Exception
            Return [default]
        End Try
    End Function

    ''' <summary>
    ''' The default is a Long but the result is an Integer, so [Default] is narrowed on return. CInt
    ''' also parses string data, so a REG_SZ holding "42" reads as 42.
    ''' </summary>
    Public Shared Function ReadDWord(ByVal root As HiveConstants, _
                              ByRef subkey As String, _
                              ByRef valueName As String, _
                              Optional ByVal [Default] As Long = 0) As Integer
        Try

            Dim registryHive As RegistryKey = GetRegistryHive(root)
            If registryHive Is Nothing Then
                Return [Default]
            End If

            Using registryKey As RegistryKey = registryHive.OpenSubKey(subkey)

                If registryKey Is Nothing Then
                    Return [Default]
                End If
                ' GetValue returns [Default] only when the value is absent; a present value of
                ' another type goes through CInt, and a failed conversion is caught below.
                Return CInt(registryKey.GetValue(valueName, [Default]))
            End Using
        Catch exception As Exception
            Return [Default]
        End Try
    End Function

    ''' <summary>
    ''' Returns True only after the value was stored or removed; every failure, including a missing
    ''' hive or an exception, gives False.
    ''' </summary>
    Public Shared Function WriteDWord(ByVal root As HiveConstants, _
                               ByVal subkey As String, _
                               ByVal valueName As String, _
                               ByVal value As Long, _
                               Optional ByVal [default] As Long = 0) As Boolean


        Try
            Dim registryHive As RegistryKey = GetRegistryHive(root)
            If registryHive Is Nothing Then
                Return False
            End If

            ' KeyExists results other than DoesNotExist (such as SecurityError) skip creation, and
            ' the OpenSubKey below then decides the outcome.
            If CInt(KeyExists(root, subkey)) = 0 Then
                ' OpenSubKey returns Nothing for a missing key, so the key is created first. The
                ' created handle is disposed at once, and the key is reopened writable below.
                Using registryKey As RegistryKey = registryHive.CreateSubKey(subkey)
                    If registryKey Is Nothing Then
                        Return False
                    End If
                End Using
            End If

            Using registryKey As RegistryKey = registryHive.OpenSubKey(subkey, True)

                If registryKey Is Nothing Then
                    Return False
                End If

                ' Writing the default removes the value rather than storing it. For example,
                ' WriteDWord(root, key, "Flag", 0) deletes "Flag", and ReadDWord with default 0
                ' still returns 0. DeleteValue is called with False, so it does not throw when the
                ' value is already absent.
                If value.Equals([default]) Then
                    registryKey.DeleteValue(valueName, False)
                Else
                    ' SetValue with DWord needs a 32-bit number; a Long outside that range makes
                    ' SetValue throw, which the Catch reports as False.
                    registryKey.SetValue(valueName, value, RegistryValueKind.DWord)
                End If

                Return True

            End Using
        Catch exception As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Follows the same create, reopen and store-or-delete sequence as WriteDWord, but for REG_SZ
    ''' data.
    ''' </summary>
    Public Shared Function WriteString(ByVal root As HiveConstants, _
                                ByVal subkey As String, _
                                ByVal valueName As String, _
                                ByVal value As String, _
                                Optional ByVal [default] As String = "") As Boolean


        Try
            ' First make sure that the subkey exists!
            Dim registryHive As RegistryKey = GetRegistryHive(root)
            If registryHive Is Nothing Then
                Return False
            End If

            If CInt(KeyExists(root, subkey)) = 0 Then
                Using registryKey As RegistryKey = registryHive.CreateSubKey(subkey)
                    If registryKey Is Nothing Then
                        Return False
                    End If
                End Using
            End If

            'Now we can open it with write access and set the value
            Using registryKey As RegistryKey = registryHive.OpenSubKey(subkey, True)

                If registryKey Is Nothing Then
                    Return False
                End If

                ' A Nothing value makes Equals throw, which is caught and reported as False. An
                ' empty string equals the default "", so it deletes the value.
                If value.Equals([default]) Then
                    registryKey.DeleteValue(valueName, False)
                Else
                    registryKey.SetValue(valueName, value, RegistryValueKind.[String])
                End If

                Return True
            End Using
        Catch exception As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The key is opened read-only only to test for it, and the handle is disposed at once. Only
    ''' Exists, DoesNotExist, IOError, ArgumentNull, SecurityError and OtherError are ever returned
    ''' here.
    ''' </summary>
    Public Shared Function KeyExists(ByVal root As HiveConstants, ByRef subkey As String) As KeyExistsReturnCode

        Try

            Dim registryHive As RegistryKey

            Select Case root

                Case HiveConstants.HKEY_CLASSES_ROOT
                    registryHive = Registry.ClassesRoot
                    Exit Select

                Case HiveConstants.HKEY_CURRENT_USER
                    registryHive = Registry.CurrentUser
                    Exit Select

                Case HiveConstants.HKEY_LOCAL_MACHINE
                    registryHive = Registry.LocalMachine
                    Exit Select

                Case HiveConstants.HKEY_PERFORMANCE_DATA
                    registryHive = Registry.PerformanceData
                    Exit Select

                Case HiveConstants.HKEY_USERS
                    registryHive = Registry.Users
                    Exit Select
                ' An unrecognised root is reported as DoesNotExist rather than InvalidRootHive.
                ' The write functions never reach this case, because GetRegistryHive has already
                ' returned Nothing for such a root.
                Case Else
                    Return KeyExistsReturnCode.DoesNotExist
            End Select

            If registryHive Is Nothing Then
                Return KeyExistsReturnCode.IOError
            End If

            Using registryKey As RegistryKey = registryHive.OpenSubKey(subkey)

                If registryKey Is Nothing Then
                    Return KeyExistsReturnCode.DoesNotExist
                End If

            End Using

        Catch exception As ArgumentNullException
            Return KeyExistsReturnCode.ArgumentNull
        Catch exception1 As SecurityException
            Return KeyExistsReturnCode.SecurityError
        Catch exception3 As Exception
            Return KeyExistsReturnCode.OtherError
        End Try

        ' Reached only when the Try block ran without returning, which means the subkey opened
        ' successfully.
        Return KeyExistsReturnCode.Exists

    End Function

    ''' <summary>
    ''' Removes the subkey and all of its children. Each exception type maps to its own ReturnCode,
    ''' so the caller can tell a missing key from an access failure.
    ''' </summary>
    Public Shared Function DeleteKey(ByRef root As HiveConstants, _
                              ByRef subkey As String) As ReturnCode

        Try

            Select Case root

                Case HiveConstants.HKEY_CLASSES_ROOT
                    Registry.ClassesRoot.DeleteSubKeyTree(subkey)
                    Exit Select

                Case HiveConstants.HKEY_CURRENT_USER
                    Registry.CurrentUser.DeleteSubKeyTree(subkey)
                    Exit Select

                Case HiveConstants.HKEY_LOCAL_MACHINE
                    Registry.LocalMachine.DeleteSubKeyTree(subkey)
                    Exit Select

                Case HiveConstants.HKEY_PERFORMANCE_DATA
                    Registry.PerformanceData.DeleteSubKeyTree(subkey)
                    Exit Select

                Case HiveConstants.HKEY_USERS
                    Registry.Users.DeleteSubKeyTree(subkey)
                    Exit Select

                Case Else
                    Return ReturnCode.InvalidRootHive

            End Select

        Catch exception As ArgumentNullException
            Return ReturnCode.ArgumentNull
        Catch exception1 As ArgumentException
            Return ReturnCode.ArgumentInvalid
        Catch exception2 As IO.IOException
            Return ReturnCode.IOError
        Catch exception3 As SecurityException
            Return ReturnCode.SecurityError
        Catch exception4 As UnauthorizedAccessException
            Return ReturnCode.Unauthorised
        Catch exception5 As Exception
            Return ReturnCode.OtherError
        End Try

        Return ReturnCode.OK

    End Function

    ''' <summary>
    ''' A missing subkey or a missing value both count as OK, so the call reports success whenever
    ''' the value is absent afterwards.
    ''' </summary>
    Public Shared Function DeleteValue(ByRef root As HiveConstants, _
                                ByRef subkey As String, _
                                ByRef Value As String) As ReturnCode

        Dim registryHive As RegistryKey = Nothing
        Dim registryKey As RegistryKey = Nothing
        Using registryKey

            Try

                Select Case root

                    Case HiveConstants.HKEY_CLASSES_ROOT
                        registryHive = Registry.ClassesRoot
                        Exit Select

                    Case HiveConstants.HKEY_CURRENT_USER
                        registryHive = Registry.CurrentUser
                        Exit Select

                    Case HiveConstants.HKEY_LOCAL_MACHINE
                        registryHive = Registry.LocalMachine
                        Exit Select

                    Case HiveConstants.HKEY_PERFORMANCE_DATA
                        registryHive = Registry.PerformanceData
                        Exit Select

                    Case HiveConstants.HKEY_USERS
                        registryHive = Registry.Users
                        Exit Select

                    Case Else
                        Return ReturnCode.InvalidRootHive

                End Select

                If registryHive Is Nothing Then
                    Return ReturnCode.IOError
                End If

                ' The key is opened writable because DeleteValue needs write access; without True
                ' it would throw and the Catch would return Unauthorised.
                registryKey = registryHive.OpenSubKey(subkey, True)

                If registryKey Is Nothing Then
                    Return ReturnCode.OK
                End If

                registryKey.DeleteValue(Value, False)

            Catch exception As ArgumentException
                Return ReturnCode.ArgumentInvalid
            Catch exception2 As IO.IOException
                Return ReturnCode.IOError
            Catch exception1 As SecurityException
                Return ReturnCode.SecurityError
            Catch exception4 As UnauthorizedAccessException
                Return ReturnCode.Unauthorised
            Catch exception6 As Exception
                Return ReturnCode.OtherError
            Finally
                ' Using took registryKey while it was still Nothing, so the opened key is closed here.
                registryKey?.Dispose()
            End Try

        End Using

        Return ReturnCode.OK

    End Function

    ''' <summary>
    ''' Obsolete with True makes any call site fail to compile, so neither rename function can be
    ''' used; the body only returns 0.
    ''' </summary>
    <Obsolete("RenameKey Function not implemented yet", True)> _
    Public Shared Function RenameKey(ByRef root As HiveConstants, _
                              ByRef subkey As String, _
                              ByRef newKeyName As String) As Integer
        Return 0
    End Function

    <Obsolete("RenameValue Function not implemented yet", True)> _
    Public Shared Function RenameValue(ByRef root As HiveConstants, _
                                ByRef subkey As String, _
                                ByRef value As String, _
                                ByRef newName As String) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Has three outcomes: Nothing for an unknown root or any exception, an empty list when the
    ''' parent key is missing, and the child key names otherwise. Callers must check for Nothing
    ''' before iterating.
    ''' </summary>
    Public Shared Function ReadSubKeyNames(ByVal root As HiveConstants, _
                                           ByVal parentKey As String) As List(Of String)
        Try
            Dim registryRoot As RegistryKey = GetRegistryHive(root)
            If registryRoot Is Nothing Then
                Return Nothing
            End If

            Using baseKey As RegistryKey = registryRoot.OpenSubKey(parentKey)
                If baseKey Is Nothing Then
                    Return New List(Of String)()
                End If

                ' GetSubKeyNames lists only the immediate children, not their descendants.
                Dim aValueNames() As String = baseKey.GetSubKeyNames

                Return New List(Of String)(aValueNames)
            End Using
        Catch exception As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Takes the framework's RegistryHive, not HiveConstants, so it also names CurrentConfig, which
    ''' the HiveConstants-based functions cannot open. Any other value gives the fixed text in the
    ''' Else branch.
    ''' </summary>
    Public Shared Function GetHiveDescription(ByVal hive As RegistryHive) As String
        Select Case hive
            Case RegistryHive.ClassesRoot
                Return "HKEY_CLASSES_ROOT"
            Case RegistryHive.CurrentConfig
                Return "HKEY_CURRENT_CONFIG"
            Case RegistryHive.CurrentUser
                Return "HKEY_CURRENT_USER"
            Case RegistryHive.LocalMachine
                Return "HKEY_LOCAL_MACHINE"
            Case RegistryHive.PerformanceData
                Return "HKEY_PERFORMANCE_DATA"
            Case RegistryHive.Users
                Return "HKEY_USERS"
            Case Else
                Return "UNKNOWN_REGISTRY_HIVE"
        End Select
    End Function

#End Region

End Class
