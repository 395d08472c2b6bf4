' Reads single values from HKEY_CURRENT_USER below the root given by GlobalVars.MyRegpfad, opening
' keys read-only. Both functions return False when the subkey or value is missing or any exception
' occurs. They set PMwert to "" only when the value is missing and leave it unchanged otherwise.
Imports Microsoft.Win32

Public NotInheritable Class RegistryHelper

    Protected Sub New()
    End Sub

#Region "reg lesen"

    ''' <summary>
    ''' Works like ReadRegKey, with the subkey fixed to "data".
    ''' </summary>
    Public Shared Function ReadRegKeyFromData(PMkey As String, ByRef PMwert As String) As Boolean

        Try
            Dim regKey As RegistryKey = Registry.CurrentUser
            regKey = regKey.OpenSubKey(GlobalVars.MyRegpfad & "data", False)
            ' Using accepts Nothing and then disposes nothing, so a missing subkey falls through
            ' to the Nothing check.
            Using regKey
            If Not regKey Is Nothing Then
                If regKey.GetValue(PMkey) Is Nothing Then
                    PMwert = ""
                    Return False
                Else
                    PMwert = regKey.GetValue(PMkey).ToString
                    Return True
                End If
            Else
                Return False
            End If
            End Using

        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Shared Function ReadRegKey(PMsubPath As String, PMkey As String, ByRef PMwert As String) As Boolean

        Try

            Dim regKey As RegistryKey = Registry.CurrentUser
            regKey = regKey.OpenSubKey(GlobalVars.MyRegpfad & PMsubPath, False)
            Using regKey
            If Not regKey Is Nothing Then
                If regKey.GetValue(PMkey) Is Nothing Then
                    PMwert = ""
                    Return False
                Else
                    PMwert = regKey.GetValue(PMkey).ToString
                    Return True
                End If
            Else
                Return False
            End If
            End Using

        Catch ex As Exception
            Return False
        End Try

    End Function
#End Region

End Class
