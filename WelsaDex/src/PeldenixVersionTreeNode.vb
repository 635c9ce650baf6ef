''' <summary>
''' A version's node in a versions tree: it shows the version number and description. A new
''' description (SetDescription) marks it Modified; Save writes it into the version's package.
''' </summary>
Public Class PeldenixVersionTreeNode
    Inherits TriStateTreeViewDLL.TriStateTreeNode

    Private ReadOnly _PeldenixVersion As CPeldenixVersion
    Private ReadOnly _Location As Uri
    Private _Modified As Boolean

    ''' <summary>The version as the versions file at VersionsFile lists it.</summary>
    Public Sub New(ByVal Version As CPeldenixVersion, ByVal VersionsFile As Uri)
        _PeldenixVersion = Version
        _Location = New Uri(VersionsFile, Version.FileName)
        Text = Prefix & Version.ProductDescription
    End Sub

    Private ReadOnly Property Prefix As String
        Get
            Return _PeldenixVersion.FirmwareVersionString & " - "
        End Get
    End Property

    Public ReadOnly Property PeldenixVersion As CPeldenixVersion
        Get
            Return _PeldenixVersion
        End Get
    End Property

    ''' <summary>The package file's location (a file or http URL).</summary>
    Public Function GetLocation() As Uri
        Return _Location
    End Function

    Public ReadOnly Property Modified As Boolean
        Get
            Return _Modified
        End Get
    End Property

    ''' <summary>Takes a label, with or without the version number in front, as the new description.</summary>
    Public Sub SetDescription(ByVal Label As String)
        If Label.StartsWith(Prefix) Then Label = Label.Substring(Prefix.Length)
        If Label = _PeldenixVersion.ProductDescription Then Return
        _PeldenixVersion.ProductDescription = Label
        Text = Prefix & Label
        _Modified = True
    End Sub

    ''' <summary>Writes the description into the package file.</summary>
    Public Sub Save()
        Dim package As New CEncFile
        If package.Load(_Location.LocalPath) Then
            package.Description = _PeldenixVersion.ProductDescription
            package.Save(_Location.LocalPath)
            _Modified = False
        End If
    End Sub

End Class
