''' <summary>
''' Keeps each setting of the program as a named value under one key of the current user's registry.
''' </summary>
Public Class ConfigInfo
    Private Const Key As String = "SOFTWARE\RaldeTro\AlveVio"

    Private Shared Function GetValue(ByVal Name As String) As Object
        Using RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Key, False)
            If Not RegKey Is Nothing Then Return RegKey.GetValue(Name)
        End Using
        Return Nothing
    End Function

    Private Shared Sub SetValue(ByVal Name As String, ByVal Value As Object, ByVal Kind As Microsoft.Win32.RegistryValueKind)
        Using RegKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(Key)
            RegKey.SetValue(Name, Value, Kind)
        End Using
    End Sub

    Public Shared Function IsExist(ByVal Name As String) As Boolean
        Return Not GetValue(Name) Is Nothing
    End Function

    Public Shared Function GetString(ByVal Name As String) As String
        Return If(GetValue(Name), String.Empty).ToString
    End Function

    Public Shared Sub SetString(ByVal Name As String, ByVal Value As String)
        SetValue(Name, Value, Microsoft.Win32.RegistryValueKind.String)
    End Sub

    Public Shared Function GetInteger(ByVal Name As String) As Integer
        Return CInt(If(GetValue(Name), 0))
    End Function

    Public Shared Sub SetInteger(ByVal Name As String, ByVal Value As Integer)
        SetValue(Name, Value, Microsoft.Win32.RegistryValueKind.DWord)
    End Sub

    Public Shared Function GetExpandString(ByVal Name As String) As String
        ' The registry fills in the environment variables of an ExpandString value as it reads it.
        Return GetString(Name)
    End Function

    Public Shared Sub SetExpandString(ByVal Name As String, ByVal Value As String)
        SetValue(Name, Value, Microsoft.Win32.RegistryValueKind.ExpandString)
    End Sub

    Public Shared Sub Delete(ByVal Name As String)
        Using RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Key, True)
            ' Passing False makes deleting an absent value a no-op instead of an error.
            If Not RegKey Is Nothing Then RegKey.DeleteValue(Name, False)
        End Using
    End Sub
End Class
