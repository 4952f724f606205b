Option Strict On
Option Explicit On

Imports System.IO


''' <summary>
'''   Access to register
''' </summary>
''' <remarks>
''' </remarks>
Public Class clsMtdRegistry

  ''' <summary>
  '''   Possible registry values
  ''' </summary>
  ''' <remarks>
  ''' </remarks>
  Public Enum enmBaseRegistryKey As Short
    ''' <summary>
    ''' The first member has the value 0, so an uninitialised enmBaseRegistryKey selects
    ''' CurrentUser.
    ''' </summary>
    encBaseRegistryKeyCurrentUser
    encBaseRegistryKeyLocalMachine
    encBaseRegistryKeyClassesRoot
    encBaseRegistryKeyUsers
    encBaseRegistryKeyPerformanceData
    encBaseRegistryKeyCurrentConfig
  End Enum


  ''' <summary>
  '''   Get value from registry
  ''' </summary>
  ''' <param name="parBaseRegistryKey">
  '''   Location in registry
  ''' </param>
  ''' <param name="parRegistryPreFolder">
  '''   Can be empty
  ''' </param>
  '''   <param name="parRegistryFolder">
  '''   Location in registry
  '''   </param>
  '''  <param name="parRegistryKey">
  '''   Can be empty
  '''   </param>
  '''   <param name="parDefaultValue">
  '''   Returned value in error case
  '''   </param>
  ''' <returns>
  ''' </returns>
  ''' <remarks>
  ''' </remarks>
    Public Overloads Shared Function mtdRegistryValueGet(ByVal parBaseRegistryKey As enmBaseRegistryKey, ByVal parRegistryPreFolder As String,
                                                         ByVal parRegistryFolder As String, _
                                                         ByVal parRegistryKey As String, ByVal parDefaultValue As String) As String
        Try
            ' If the value is missing and parDefaultValue is Nothing, ToString fails. The Catch
            ' then returns an empty string rather than the default.
            mtdRegistryValueGet = mtdRegistryValueGet(parBaseRegistryKey, parRegistryPreFolder, parRegistryFolder, parRegistryKey, CType(parDefaultValue, Object)).ToString()
        Catch
            mtdRegistryValueGet = ""
        End Try
    End Function


  ''' <summary>
  '''   Get value from registry
  ''' </summary>
  ''' <param name="parBaseRegistryKey">
  '''   Location in registry
  ''' </param>
  ''' <param name="parRegistryPreFolder">
  '''   Can be empty
  ''' </param>
  '''   <param name="parRegistryFolder">
  '''   Location in registry
  '''   </param>
  '''  <param name="parRegistryKey">
  '''   Can be empty
  '''   </param>
  '''   <param name="parDefaultValue">
  '''   Returned value in error case
  '''   </param>
  ''' <returns>
  ''' </returns>
  ''' <remarks>
  ''' </remarks>
    Public Overloads Shared Function mtdRegistryValueGet(ByVal parBaseRegistryKey As enmBaseRegistryKey, ByVal parRegistryPreFolder As String,
                                                         ByVal parRegistryFolder As String, _
                                                         ByVal parRegistryKey As String, ByVal parDefaultValue As Long) As Long
        Try
            ' CLng also accepts a numeric string, so a value written by the String setter as "42"
            ' reads back as 42. Text that does not convert makes CLng throw, and the default is
            ' returned.
            mtdRegistryValueGet = CLng(mtdRegistryValueGet(parBaseRegistryKey, parRegistryPreFolder, parRegistryFolder, parRegistryKey, CType(parDefaultValue, Object)))
        Catch
            mtdRegistryValueGet = parDefaultValue
        End Try
      End Function


  ''' <summary>
  '''   Get value from registry
  ''' </summary>
  ''' <param name="parBaseRegistryKey">
  '''   Location in registry
  ''' </param>
  ''' <param name="parRegistryPreFolder">
  '''   Can be empty
  ''' </param>
  '''   <param name="parRegistryFolder">
  '''   Location in registry
  '''   </param>
  '''  <param name="parRegistryKey">
  '''   Can be empty
  '''   </param>
  '''   <param name="parDefaultValue">
  '''   Returned value in error case
  '''   </param>
  ''' <returns>
  ''' </returns>
  ''' <remarks>
  ''' </remarks>
    Private Overloads Shared Function mtdRegistryValueGet(ByVal parBaseRegistryKey As enmBaseRegistryKey, ByVal parRegistryPreFolder As String,
                                                ByVal parRegistryFolder As String, ByVal parRegistryKey As String,
                                                ByVal parDefaultValue As Object) As Object
        'HKEY_CLASSES_ROOT Root of all other  determines what program to use to  a special file extension  HKEY_CLASSES_ROOT\  
        'HKEY_CURRENT_CONFIG The config. index of the peripheral you're currently using  HKEY_CLASSES_ROOT\Config\0001, ...  
        'HKEY_CURRENT_USOR Info on the currently active user  HKEY_CURRENT_USOR\  
        'HKEY_LOCAL_MACHINE The computer-specific entry. A computer administrator can configure a computer system for all types of users at this location  HKEY_LOCAL_MACHINE\  
        'HKEY_PERFORMANCE_DATA (hidden) Info on current performance statistics of your PC  HKEY_PERFORMANCE_DATA\  
        'HKEY_USERS Info on all the current users of your PC  HKEY_USERS\
        Dim bseWindowsRegistryBaseKey As Microsoft.Win32.RegistryKey = Nothing

    Try
      parRegistryPreFolder = clsMtdStringNet.mtdStringCharEndWith(parRegistryPreFolder, Chr(&H5C)) 'Backslash
      parRegistryFolder = clsMtdStringNet.mtdStringCharEndRemove(parRegistryFolder, Chr(&H5C)) 'Backslash

      Select Case parBaseRegistryKey
        Case enmBaseRegistryKey.encBaseRegistryKeyClassesRoot
          bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.ClassesRoot
        Case enmBaseRegistryKey.encBaseRegistryKeyCurrentConfig
          bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.CurrentConfig
        Case enmBaseRegistryKey.encBaseRegistryKeyCurrentUser
          bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.CurrentUser
        Case enmBaseRegistryKey.encBaseRegistryKeyLocalMachine
          bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.LocalMachine
        Case enmBaseRegistryKey.encBaseRegistryKeyPerformanceData
          bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.PerformanceData
        Case enmBaseRegistryKey.encBaseRegistryKeyUsers
          bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.Users
        Case Else
          ' This exception is caught below like any other failure, so an unknown base key also
          ' yields parDefaultValue.
          Throw New System.ArgumentException("Onbekende waarde", "parBaseRegistryKey")
      End Select

      ' The subkey is opened read-only. The variable is reused so that Finally closes the opened
      ' subkey. If the subkey does not exist, the variable becomes Nothing and the default is
      ' returned.
      bseWindowsRegistryBaseKey = bseWindowsRegistryBaseKey.OpenSubKey(parRegistryPreFolder & parRegistryFolder, False)
      'If the key is open to read
      If bseWindowsRegistryBaseKey Is Nothing Then
        mtdRegistryValueGet = parDefaultValue
      ElseIf parRegistryKey = "" Then
        ' An empty name reads the unnamed default value of the key.
        mtdRegistryValueGet = bseWindowsRegistryBaseKey.GetValue(Nothing, parDefaultValue)
      Else
        mtdRegistryValueGet = bseWindowsRegistryBaseKey.GetValue(parRegistryKey, parDefaultValue)
      End If

    Catch
      ' Every failure ends here, including lack of access rights, so the caller cannot tell a
      ' missing value from an error.
      mtdRegistryValueGet = parDefaultValue
    Finally
      If bseWindowsRegistryBaseKey IsNot Nothing Then bseWindowsRegistryBaseKey.Close()
    End Try

  End Function


  ''' <summary>
  '''   Set value in registry
  ''' </summary>
  ''' <param name="parBaseRegistryKey">
  '''   Location in registry
  ''' </param>
  ''' <param name="parRegistryPreFolder">
  '''   Can be empty
  ''' </param>
  '''  <param name="parRegistryFolder">
  '''   Location in registry
  '''   </param>
  '''  <param name="parRegistryKey">
  '''   Can be empty
  '''   </param>
  '''   <param name="parValue">
  '''   Can be empty
  '''   </param>
  ''' <remarks>
  ''' </remarks>
    Public Overloads Shared Function mtdRegistryValueSet(ByVal parBaseRegistryKey As enmBaseRegistryKey, ByVal parRegistryPreFolder As String,
                                                         ByVal parRegistryFolder As String,
                                                         ByVal parRegistryKey As String, ByVal parValue As String) As Boolean
        Try
            ' Passing the value as a boxed String makes SetValue store it as a registry string,
            ' even for numbers. The Long reader converts it back.
            Return mtdRegistryValueSet(parBaseRegistryKey, parRegistryPreFolder, parRegistryFolder, parRegistryKey, CType(parValue, Object))
        Catch
            Return False
        End Try
    End Function


  ''' <summary>
  '''   Set value in registry
  ''' </summary>
  ''' <param name="parBaseRegistryKey">
  '''   Location in registry
  ''' </param>
  ''' <param name="parRegistryPreFolder">
  '''   Can be empty
  ''' </param>
  '''  <param name="parRegistryFolder">
  '''   Location in registry
  '''   </param>
  '''  <param name="parRegistryKey">
  '''   Can be empty
  '''   </param>
  '''   <param name="parValue">
  '''   Can be empty
  '''   </param>
  ''' <remarks>
  ''' </remarks>
    Private Overloads Shared Function mtdRegistryValueSet(ByVal parBaseRegistryKey As enmBaseRegistryKey, ByVal parRegistryPreFolder As String,
                                                ByVal parRegistryFolder As String,
                                                ByVal parRegistryKey As String, ByVal parValue As Object) As Boolean
        'HKEY_CLASSES_ROOT Root of all other  determines what program to use to  a special file extension  HKEY_CLASSES_ROOT\  
        'HKEY_CURRENT_CONFIG The config. index of the peripheral you're currently using  HKEY_CLASSES_ROOT\Config\0001, ...  
        'HKEY_CURRENT_USOR Info on the currently active user  HKEY_CURRENT_USOR\  
        'HKEY_LOCAL_MACHINE The computer-specific entry. A computer administrator can configure a computer system for all types of users at this location  HKEY_LOCAL_MACHINE\  
        'HKEY_PERFORMANCE_DATA (hidden) Info on current performance statistics of your PC  HKEY_PERFORMANCE_DATA\  
        'HKEY_USERS Info on all the current users of your PC  HKEY_USERS\
        Dim bseWindowsRegistryBaseKey As Microsoft.Win32.RegistryKey = Nothing
        Dim bseRegistrySubKey As Microsoft.Win32.RegistryKey = Nothing
        Dim blnKeyChangeable As Boolean = False
        Dim intErrorNumber As Integer = 0


        Try
            parRegistryPreFolder = clsMtdStringNet.mtdStringCharEndWith(parRegistryPreFolder, Chr(&H5C)) 'Backslash
            parRegistryFolder = clsMtdStringNet.mtdStringCharEndRemove(parRegistryFolder, Chr(&H5C)) 'Backslash

            ' There is no Case Else here. An unknown base key leaves the key Nothing, the call
            ' below throws, and the method returns False.
            Select Case parBaseRegistryKey
                Case enmBaseRegistryKey.encBaseRegistryKeyClassesRoot
                    bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.ClassesRoot
                Case enmBaseRegistryKey.encBaseRegistryKeyCurrentConfig
                    bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.CurrentConfig
                Case enmBaseRegistryKey.encBaseRegistryKeyCurrentUser
                    bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.CurrentUser
                Case enmBaseRegistryKey.encBaseRegistryKeyLocalMachine
                    bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.LocalMachine
                Case enmBaseRegistryKey.encBaseRegistryKeyPerformanceData
                    bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.PerformanceData
                Case enmBaseRegistryKey.encBaseRegistryKeyUsers
                    bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.Users
            End Select

            ' The subkey is opened writable. If it is missing, CreateSubKey creates it together
            ' with any missing parent keys.
            bseRegistrySubKey = bseWindowsRegistryBaseKey.OpenSubKey(parRegistryPreFolder & parRegistryFolder, True)
            'If the key can be open to write
            If bseRegistrySubKey Is Nothing Then
                bseRegistrySubKey = bseWindowsRegistryBaseKey.CreateSubKey(parRegistryPreFolder & parRegistryFolder)
            End If

            If parRegistryKey = "" Then
                ' An empty name writes the unnamed default value of the key.
                bseRegistrySubKey.SetValue(Nothing, parValue)
            Else
                bseRegistrySubKey.SetValue(parRegistryKey, parValue)
            End If
            bseRegistrySubKey.Close()

        Catch
            ' Any failure, for example missing write access to LocalMachine, is reported only as
            ' False.
            If bseRegistrySubKey IsNot Nothing Then bseRegistrySubKey.Close()
            Return False
        End Try

        Return True

    End Function

  ''' <summary>
  '''   Set value in registry
  ''' </summary>
  ''' <param name="parBaseRegistryKey">
  '''   Location in registry
  ''' </param>
  ''' <param name="parRegistryPreFolder">
  '''   Can be empty
  ''' </param>
  '''  <param name="parRegistryFolder">
  '''   Location in registry
  '''   </param>
  '''  <param name="parRegistryBaseKey">
  '''   Prefix of the registry key. The suffix is a number from 1 till the number of entries.
  '''   </param>
  '''  <param name="parValue">
  '''   Can be empty
  '''  </param>
  '''  <param name="parEntriesMax">
  '''   Only routines for multiple entries with max
  '''   </param>
  ''' <remarks>
  ''' </remarks>
      Public Shared Function mtdRegistryRangeValueSet(ByVal parBaseRegistryKey As enmBaseRegistryKey, ByVal parRegistryPreFolder As String,
                                                      ByVal parRegistryFolder As String,
                                                      ByVal parRegistryBaseKey As String, ByVal parValue As String,
                                                      ByVal parEntriesMax As Integer) As Boolean
        'HKEY_CLASSES_ROOT Root of all other  determines what program to use to  a special file extension  HKEY_CLASSES_ROOT\  
        'HKEY_CURRENT_CONFIG The config. index of the peripheral you're currently using  HKEY_CLASSES_ROOT\Config\0001, ...  
        'HKEY_CURRENT_USOR Info on the currently active user  HKEY_CURRENT_USOR\  
        'HKEY_LOCAL_MACHINE The computer-specific entry. A computer administrator can configure a computer system for all types of users at this location  HKEY_LOCAL_MACHINE\  
        'HKEY_PERFORMANCE_DATA (hidden) Info on current performance statistics of your PC  HKEY_PERFORMANCE_DATA\  
        'HKEY_USERS Info on all the current users of your PC  HKEY_USERS\
        Dim bseWindowsRegistryBaseKey As Microsoft.Win32.RegistryKey = Nothing
        Dim bseRegistrySubKey As Microsoft.Win32.RegistryKey
        Dim strRegistryPath, strRegistryKey As String
        Dim intPointer As Integer
        Dim blnValueIsDoubled As Boolean = False

        Try

            ' Both the new value and the stored ones are lowercased before comparing. Duplicates
            ' are therefore found regardless of case, and the list is always written back in
            ' lowercase.
            parValue = LCase(
                parValue)

            Select Case parBaseRegistryKey
                Case enmBaseRegistryKey.encBaseRegistryKeyClassesRoot
                    bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.ClassesRoot
                Case enmBaseRegistryKey.encBaseRegistryKeyCurrentConfig
                    bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.CurrentConfig
                Case enmBaseRegistryKey.encBaseRegistryKeyCurrentUser
                    bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.CurrentUser
                Case enmBaseRegistryKey.encBaseRegistryKeyLocalMachine
                    bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.LocalMachine
                Case enmBaseRegistryKey.encBaseRegistryKeyPerformanceData
                    bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.PerformanceData
                Case enmBaseRegistryKey.encBaseRegistryKeyUsers
                    bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.Users
            End Select

            parRegistryPreFolder = clsMtdStringNet.mtdStringCharEndWith(parRegistryPreFolder, Chr(&H5C)) 'Backslash
            ' Unlike the single-value methods, the folder keeps its trailing separator here,
            ' because the list lives in a further subkey named after parRegistryBaseKey.
            parRegistryFolder = clsMtdStringNet.mtdStringCharEndWith(parRegistryFolder, Chr(&H5C)) 'Backslash
            Dim lstrRegistryBaseKey As String = clsMtdStringNet.mtdStringCharEndRemove(parRegistryBaseKey, Chr(&H5C)) 'Backslash

            strRegistryPath = parRegistryPreFolder & parRegistryFolder & lstrRegistryBaseKey
            ' This handle is read-only. Writes further down go through a key that is created anew.
            bseRegistrySubKey = bseWindowsRegistryBaseKey.OpenSubKey(strRegistryPath, False)
            'If the key is open to read

            If bseRegistrySubKey Is Nothing Then
                ' On first use of the list, the subkey is created and the value becomes entry 1.
                bseRegistrySubKey = bseWindowsRegistryBaseKey.CreateSubKey(strRegistryPath)
                bseRegistrySubKey.SetValue(parRegistryBaseKey & "1", parValue)
                bseRegistrySubKey.Close()
                Return True
            End If

            'Fill the string list with the old values
            Dim lintValueCount As Integer = bseRegistrySubKey.ValueCount
            Dim lstrValues(lintValueCount) As String
            For Each lstrKey As String In bseRegistrySubKey.GetValueNames
                strRegistryKey = lstrKey
                intPointer = clsMtdConv.mtdConvToInteger(clsMtdStringNet.mtdStringWordsDeleteLeading(strRegistryKey, parRegistryBaseKey))
                If intPointer > 0 And intPointer <= lintValueCount Then
                    lstrValues(intPointer) = LCase(bseRegistrySubKey.GetValue(strRegistryKey, "").ToString)
                End If
            Next
            lstrValues = clsMtdArray.mtdArrayEmptyRemove(lstrValues)

            'Storing value in the pointer
            If UBound(lstrValues) > parEntriesMax Then
                ReDim Preserve lstrValues(parEntriesMax)
            End If
            'Check if the value already exists
            For intPointer = 1 To UBound(lstrValues)
                If lstrValues(intPointer) = parValue Then
                    blnValueIsDoubled = True
                    Exit For
                End If
            Next


            ' A value already in the list is only moved to the top. The count stays the same and
            ' nothing drops out.
            If blnValueIsDoubled = True Then
                'Move value to top
                clsMtdArray.mtdArrayMoveItemUp(lstrValues, intPointer)
            Else
                'Add new value to top
                If UBound(lstrValues) < parEntriesMax Then
                    intPointer = UBound(lstrValues) + 1
                    ReDim Preserve lstrValues(intPointer)
                    lstrValues(intPointer) = parValue
                Else
                    intPointer = parEntriesMax
                    lstrValues(intPointer) = parValue
                End If

                'Move value to top
                clsMtdArray.mtdArrayMoveItemUp(lstrValues, intPointer)

            End If

            'Write back registry values
            bseRegistrySubKey.Close()
            bseWindowsRegistryBaseKey.DeleteSubKey(strRegistryPath)
            bseRegistrySubKey = bseWindowsRegistryBaseKey.CreateSubKey(strRegistryPath)
            For intPointer = 1 To UBound(lstrValues)
                ' Entries are written back as the base key plus 1, 2, 3 and so on, without gaps.
                bseRegistrySubKey.SetValue(parRegistryBaseKey & CStr(intPointer), lstrValues(intPointer))
            Next
            bseRegistrySubKey.Close()
            Return True

        Catch
            Return False
        End Try

    End Function


  ''' <summary>
  '''   Gets an array of strings out the registry with the specified baselocation, the basekey and the number of entries
  ''' </summary>
  ''' <param name="parBaseRegistryKey">
  ''' </param>
  '''  <param name="parRegistryPreFolder">
  '''   Can be empty
  '''  </param>
  '''  <param name="parRegistryFolder">
  '''   Location in registry
  '''   </param>
  '''  <param name="parRegistryBaseKey">
  '''   Prefix of the registry key. The suffix is a number from 1 till the number of entries.
  '''   </param>
  '''  <param name="parEntriesMax">
  '''   Only routines for multiple entries with max
  '''  </param>
  ''' <returns>
  ''' </returns>
  ''' <remarks>
  ''' </remarks>
    Public Shared Function mtdRegistryRangeValuesGet(ByVal parBaseRegistryKey As enmBaseRegistryKey, ByVal parRegistryPreFolder As String,
                                                     ByVal parRegistryFolder As String,
                                                     ByVal parRegistryBaseKey As String, ByVal parEntriesMax As Integer) As String()
        'HKEY_CLASSES_ROOT Root of all other  determines what program to use to  a special file extension  HKEY_CLASSES_ROOT\  
        'HKEY_CURRENT_CONFIG The config. index of the peripheral you're currently using  HKEY_CLASSES_ROOT\Config\0001, ...  
        'HKEY_CURRENT_USOR Info on the currently active user  HKEY_CURRENT_USOR\  
        'HKEY_LOCAL_MACHINE The computer-specific entry. A computer administrator can configure a computer system for all types of users at this location  HKEY_LOCAL_MACHINE\  
        'HKEY_PERFORMANCE_DATA (hidden) Info on current performance statistics of your PC  HKEY_PERFORMANCE_DATA\  
        'HKEY_USERS Info on all the current users of your PC  HKEY_USERS\
        Dim bseWindowsRegistryBaseKey As Microsoft.Win32.RegistryKey = Nothing
        Dim bseRegistrySubKey As Microsoft.Win32.RegistryKey
        Dim strRegistryPath, strRegistryKey As String
        Dim intPointer As Integer

        Try

            Select Case parBaseRegistryKey
                Case enmBaseRegistryKey.encBaseRegistryKeyClassesRoot
                    bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.ClassesRoot
                Case enmBaseRegistryKey.encBaseRegistryKeyCurrentConfig
                    bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.CurrentConfig
                Case enmBaseRegistryKey.encBaseRegistryKeyCurrentUser
                    bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.CurrentUser
                Case enmBaseRegistryKey.encBaseRegistryKeyLocalMachine
                    bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.LocalMachine
                Case enmBaseRegistryKey.encBaseRegistryKeyPerformanceData
                    bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.PerformanceData
                Case enmBaseRegistryKey.encBaseRegistryKeyUsers
                    bseWindowsRegistryBaseKey = Microsoft.Win32.Registry.Users
            End Select

            parRegistryPreFolder = clsMtdStringNet.mtdStringCharEndWith(parRegistryPreFolder, Chr(&H5C)) 'Backslash
            parRegistryFolder = clsMtdStringNet.mtdStringCharEndWith(parRegistryFolder, Chr(&H5C)) 'Backslash
            Dim lstrRegistryBaseKey As String = clsMtdStringNet.mtdStringCharEndRemove(parRegistryBaseKey, Chr(&H5C)) 'Backslash

            strRegistryPath = parRegistryPreFolder & parRegistryFolder & lstrRegistryBaseKey
            bseRegistrySubKey = bseWindowsRegistryBaseKey.OpenSubKey(strRegistryPath, False)
            'If the key is open to read
            Dim lstrValues(0) As String
            If bseRegistrySubKey Is Nothing Then
                Return lstrValues
            End If

            For Each lstrKey As String In bseRegistrySubKey.GetValueNames
                strRegistryKey = lstrKey
                intPointer = clsMtdConv.mtdConvToInteger(clsMtdStringNet.mtdStringWordsDeleteLeading(strRegistryKey, parRegistryBaseKey))
                If intPointer > 0 And intPointer <= parEntriesMax Then
                    ' Each value goes to the place its numeric suffix names, since GetValueNames
                    ' need not return them in that order (Mono's registry does not); with
                    ' parEntriesMax 5, a value whose suffix is 6 is left out.
                    If intPointer > UBound(lstrValues) Then ReDim Preserve lstrValues(intPointer)
                    ' Values come back as stored. No lowercasing happens on this side.
                    lstrValues(intPointer) = bseRegistrySubKey.GetValue(strRegistryKey, "").ToString
                End If
            Next
            bseRegistrySubKey.Close()

            Return clsMtdArray.mtdArrayEmptyRemove(lstrValues)

        Catch
            ' Any failure gives the same shape as a missing list: one empty slot.
            Dim lstrValues(0) As String
            Return lstrValues
        End Try

    End Function

End Class
