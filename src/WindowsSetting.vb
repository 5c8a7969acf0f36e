''' <summary>
''' Reads and writes Windows registry settings: programs started at logon, Explorer's single- or
''' double-click mode and icon underlining, and the machine's OEM support details. Each member opens
''' its key on every call and releases it through Using. The Explorer and OEM setters and the
''' ShellLink getter swallow exceptions, so a failure returns a default or simply writes nothing.
''' </summary>
Public Class WindowsSetting
    Public Class Startup
        ''' <summary>
        ''' Adds or overwrites the named entry under the current user's Run key, with Value as the
        ''' command line to launch; if the key cannot be opened, nothing is written.
        ''' </summary>
        Public Shared Sub [Set](ByVal Name As String, ByVal Value As String)
            Using RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run", True)
                If Not RegKey Is Nothing Then
                    RegKey.SetValue(Name, Value, Microsoft.Win32.RegistryValueKind.String)
                    RegKey.Close()
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Passing False to DeleteValue means a name that is not present is ignored instead of
        ''' throwing.
        ''' </summary>
        Public Shared Sub Clear(ByVal Name As String)
            Using RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run", True)
                If Not RegKey Is Nothing Then
                    RegKey.DeleteValue(Name, False)
                    RegKey.Close()
                End If
            End Using
        End Sub

    End Class

    ''' <summary>
    ''' OneClick is not a stored value but the mask &amp;HDF, which clears bit &amp;H20 of
    ''' ShellState byte 4; DoubleClick is that bit itself.
    ''' </summary>
    Public Enum ExplorerShellLink As Byte
        OneClick = &HDF
        DoubleClick = &H20
    End Enum

    Public Enum IconUnderlineType As Integer
        OnIcon = &H2
        Always = &H3
    End Enum

    Public Class Explorer

        Public Shared Property ShellLink() As ExplorerShellLink
            Get
                Try
                    Using RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Explorer", False)
                        If Not RegKey Is Nothing Then
                            Dim data As Byte() = RegKey.GetValue("ShellState")
                            ' A clear bit &H20 in byte 4 means single-click. A set bit, or a
                            ' missing ShellState value whose exception is caught below, falls
                            ' through to DoubleClick.
                            If ((data(4) And ExplorerShellLink.DoubleClick) = 0) Then
                                Return ExplorerShellLink.OneClick
                            Else
                                RegKey.Close()
                            End If
                        End If
                    End Using
                Catch ex As Exception

                End Try
                Return ExplorerShellLink.DoubleClick
            End Get
            Set(ByVal value As ExplorerShellLink)
                Try
                    ' The existing ShellState bytes are changed in place, so every bit other than
                    ' &H20 keeps its current state.
                    Using RegKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Explorer")
                        If Not RegKey Is Nothing Then
                            Dim data As Byte() = RegKey.GetValue("ShellState")
                            If value = ExplorerShellLink.OneClick Then
                                ' Clears only bit &H20, so a byte of &H3E becomes &H1E; the Else
                                ' branch sets that bit, turning &H1E back into &H3E.
                                data(4) = (data(4) And ExplorerShellLink.OneClick)
                            Else
                                data(4) = (data(4) Or ExplorerShellLink.DoubleClick)
                            End If
                            RegKey.SetValue("ShellState", data, Microsoft.Win32.RegistryValueKind.Binary)
                            RegKey.Close()
                        End If
                    End Using
                Catch ex As Exception

                End Try
            End Set
        End Property

        Public Shared Property IconUnderline() As IconUnderlineType
            Get
                Using RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Explorer", False)
                    If Not RegKey Is Nothing Then
                        ' An absent IconUnderline value yields OnIcon; a stored number is cast to
                        ' the enum without checking that it is 2 or 3.
                        Return CType(RegKey.GetValue("IconUnderline", IconUnderlineType.OnIcon), IconUnderlineType)
                    End If
                End Using
                Return IconUnderlineType.OnIcon
            End Get
            Set(ByVal value As IconUnderlineType)
                Try
                    Using RegKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Explorer")
                        If Not RegKey Is Nothing Then
                            ' Written as a DWord holding the enum's number, 2 for OnIcon or 3 for
                            ' Always.
                            RegKey.SetValue("IconUnderline", value, Microsoft.Win32.RegistryValueKind.DWord)
                            RegKey.Close()
                        End If
                    End Using
                Catch ex As Exception

                End Try
            End Set
        End Property

    End Class

    Public Class OEMInformation

        ''' <summary>
        ''' Shared accessor for the machine-wide OEMInformation key, used by every public property
        ''' below with its own value name. Reading gives an empty string when the key or the value
        ''' is absent.
        ''' </summary>
        Private Shared Property Item(ByVal Name As String) As String
            Get
                Using RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\OEMInformation", False)
                    If Not RegKey Is Nothing Then
                        Return RegKey.GetValue(Name, String.Empty).ToString
                    End If
                End Using
                Return String.Empty
            End Get
            Set(ByVal value As String)
                ' Writing under LocalMachine generally needs administrator rights; any failure is
                ' swallowed and nothing is reported to the caller.
                Try
                    Using RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\OEMInformation")
                        If Not RegKey Is Nothing Then
                            RegKey.SetValue(Name, value, Microsoft.Win32.RegistryValueKind.String)
                            RegKey.Close()
                        End If
                    End Using
                Catch ex As Exception

                End Try
            End Set
        End Property

        ''' <summary>
        ''' Each property maps to the registry value of the same name through Item, and the text
        ''' passes through unchanged in both directions.
        ''' </summary>
        Public Shared Property Logo() As String
            Get
                Return Item("Logo")
            End Get
            Set(ByVal value As String)
                Item("Logo") = value
            End Set
        End Property

        Public Shared Property Manufacturer() As String
            Get
                Return Item("Manufacturer")
            End Get
            Set(ByVal value As String)
                Item("Manufacturer") = value
            End Set
        End Property

        Public Shared Property Model() As String
            Get
                Return Item("Model")
            End Get
            Set(ByVal value As String)
                Item("Model") = value
            End Set
        End Property

        Public Shared Property SupportHours() As String
            Get
                Return Item("SupportHours")
            End Get
            Set(ByVal value As String)
                Item("SupportHours") = value
            End Set
        End Property

        Public Shared Property SupportPhone() As String
            Get
                Return Item("SupportPhone")
            End Get
            Set(ByVal value As String)
                Item("SupportPhone") = value
            End Set
        End Property

        ''' <summary>
        ''' Like the other entries, the URL is stored as plain text with no format check.
        ''' </summary>
        Public Shared Property SupportURL() As String
            Get
                Return Item("SupportURL")
            End Get
            Set(ByVal value As String)
                Item("SupportURL") = value
            End Set
        End Property

    End Class

End Class
