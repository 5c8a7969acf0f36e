' Stand-in for the Windows shell's COM library (Shell32), which is not to be had here: it holds only the members
' that Version.CreateShortCut calls. A link is kept as text, one Name=Value line for each of its fields.
Public Class Shell
    Public Function [NameSpace](ByVal Folder As Object) As FolderItem
        Return New FolderItem(Folder.ToString)
    End Function
End Class

''' <summary>A folder or a file of the shell, known by its path.</summary>
Public Class FolderItem
    Private ReadOnly Path As String

    Public Sub New(ByVal Path As String)
        Me.Path = Path
    End Sub

    Public Function ParseName(ByVal Name As String) As FolderItem
        Return New FolderItem(IO.Path.Combine(Path, Name))
    End Function

    Public ReadOnly Property GetLink As Object
        Get
            Return New ShellLinkObject(Path)
        End Get
    End Property
End Class

Public Class ShellLinkObject
    Private ReadOnly File As String
    Private IconLocation As String
    Private IconIndex As Integer

    Public Property Arguments As String
    Public Property Description As String
    Public Property Path As String
    Public Property WorkingDirectory As String
    Public Property ShowCommand As Integer

    Public Sub New(ByVal File As String)
        Me.File = File
    End Sub

    Public Sub SetIconLocation(ByVal Path As String, ByVal Index As Integer)
        IconLocation = Path
        IconIndex = Index
    End Sub

    Public Sub Save()
        IO.File.WriteAllLines(File, {"Path=" & Path, "Arguments=" & Arguments, "Description=" & Description,
            "WorkingDirectory=" & WorkingDirectory, "ShowCommand=" & ShowCommand,
            "IconLocation=" & IconLocation, "IconIndex=" & IconIndex})
    End Sub
End Class
