Imports System.IO

''' <summary>
''' The firmware versions of the packages (*.enc) in one folder, kept in that folder's versions
''' file (Versions.xml). The folder is local, or on the web when the collection is read from a
''' summary's web location.
''' </summary>
Public Class CPeldenixVersionCollection

    Public Const DefaultFileName As String = "Versions.xml"

    ' The versions file, as a file or http URL. Not public, so it is not written into the file.
    Private _Location As Uri

    Public Property ProductCode As String
    Public Property ProductDescription As String
    Public Property PeldenixVersions As New List(Of CPeldenixVersion)

    Public Sub New()
    End Sub

    ''' <summary>The versions of the packages in a local folder.</summary>
    Public Sub New(ByVal Folder As String)
        _Location = New Uri(Path.Combine(Path.GetFullPath(Folder), DefaultFileName))
    End Sub

    ''' <summary>The versions file that a summary lists, below the summary's root.</summary>
    Public Sub New(ByVal Root As Uri, ByVal FileInfo As CVersionFileInfo)
        ' Joined as text: a relative Uri resolved against the root would drop the root's last
        ' folder, and a location that starts with a separator its whole path.
        _Location = New Uri(Root.AbsoluteUri.TrimEnd("/"c) & "/" & FileInfo.WebLocation.Replace("\"c, "/"c).TrimStart("/"c))
    End Sub

    Friend ReadOnly Property Location As Uri
        Get
            Return _Location
        End Get
    End Property

    ''' <summary>Reads the versions file named when the collection was made.</summary>
    Public Function LoadFromFile() As Boolean
        Return LoadFromFile(_Location.AbsoluteUri)
    End Function

    ''' <summary>Reads a versions file (a path or a URL); False when it cannot be read.</summary>
    Public Function LoadFromFile(ByVal FileName As String) As Boolean
        Try
            Dim loaded As CPeldenixVersionCollection = CType(CXMLSerializer.GetObject(FileName, GetType(CPeldenixVersionCollection)), CPeldenixVersionCollection)
            ProductCode = loaded.ProductCode
            ProductDescription = loaded.ProductDescription
            PeldenixVersions = loaded.PeldenixVersions
            If Not Uri.TryCreate(FileName, UriKind.Absolute, _Location) Then _Location = New Uri(Path.GetFullPath(FileName))
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds a version for each package (*.enc) in the folder. Where the package is there gzipped
    ''' too (name.enc.gz), the version names that file, so that it is downloaded compressed. The
    ''' product code and description become those of the newest version.
    ''' </summary>
    Public Sub SearchForExistingVersionFiles()
        For Each file As String In Directory.GetFiles(Path.GetDirectoryName(_Location.LocalPath), "*.enc")
            Dim package As New CEncFile
            If package.Load(file) Then
                PeldenixVersions.Add(New CPeldenixVersion(package, Path.GetFileName(file) & If(IO.File.Exists(file & ".gz"), ".gz", "")))
            End If
        Next
        Sort(SortOrder.Descending)
        If PeldenixVersions.Count > 0 Then
            ProductCode = PeldenixVersions(0).ProductCode
            ProductDescription = PeldenixVersions(0).ProductDescription
        End If
    End Sub

    ''' <summary>Writes the versions file into the folder.</summary>
    Public Sub SaveToFile()
        CXMLSerializer.SaveObject(_Location.LocalPath, Me)
    End Sub

    ''' <summary>Orders the versions by version number; Descending puts the newest first.</summary>
    Public Sub Sort(ByVal Order As SortOrder)
        PeldenixVersions.Sort(AddressOf CPeldenixVersion.Compare)
        If Order = SortOrder.Descending Then PeldenixVersions.Reverse()
    End Sub

    ''' <summary>Orders collections by product description, then product code.</summary>
    Public Class CPeldenixVersionCollectionComparer
        Implements IComparer(Of CPeldenixVersionCollection)

        Public Overridable Function Compare(ByVal x As CPeldenixVersionCollection, ByVal y As CPeldenixVersionCollection) As Integer Implements IComparer(Of CPeldenixVersionCollection).Compare
            Dim result As Integer = String.Compare(x.ProductDescription, y.ProductDescription, StringComparison.CurrentCultureIgnoreCase)
            If result = 0 Then result = String.Compare(x.ProductCode, y.ProductCode, StringComparison.CurrentCultureIgnoreCase)
            Return result
        End Function
    End Class

    Public Class CPeldenixVersionCollectionComparerDescending
        Inherits CPeldenixVersionCollectionComparer

        Public Overrides Function Compare(ByVal x As CPeldenixVersionCollection, ByVal y As CPeldenixVersionCollection) As Integer
            Return MyBase.Compare(y, x)
        End Function
    End Class

End Class
