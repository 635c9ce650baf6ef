' Keeps a list of version-file entries that is saved and loaded as XML. For each entry it builds a
' CPeldenixVersionCollection that can be sorted and read through PeldenixVersions. LoadFromFile
' replaces the entry list and appends a collection for each entry that loads. The summary file's
' directory serves as root unless one is given.
Imports System.Windows.Forms

Public Class CVersionSummaryCollection
    Private _VerFileInfoList As List(Of CVersionFileInfo)
    ''' <summary>
    ''' Filled only by loading and never cleared here, so a second load appends another set of
    ''' collections.
    ''' </summary>
    Private _IncVerCollections As List(Of CPeldenixVersionCollection)

    Public Const DefaultFileName As String = "VersionsSummary.xml"

    Public Sub New()
        _VerFileInfoList = New List(Of CVersionFileInfo)
        _IncVerCollections = New List(Of CPeldenixVersionCollection)
    End Sub

    Public Sub Add(ByVal NewItem As CVersionFileInfo)
        _VerFileInfoList.Add(NewItem)
    End Sub

    Public Sub LoadVersionCollections(ByVal root As String)

        For Each file As CVersionFileInfo In _VerFileInfoList
            Dim versions As New CPeldenixVersionCollection
            ' Leading separators are trimmed because Path.Combine returns a rooted second path
            ' unchanged; root C:\data with \v\a.xml gives C:\data\v\a.xml. Each collection is
            ' added whether or not its load succeeded.
            versions.LoadFromFile(IO.Path.Combine(root, file.WebLocation.TrimStart(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)))
            _IncVerCollections.Add(versions)
        Next
    End Sub

    Public Function LoadFromFile(ByVal fileName As String) As Boolean
        Return LoadFromFile(fileName, New Uri(IO.Path.GetDirectoryName(fileName)))
    End Function

    Public Sub Sort(Optional ByVal order As SortOrder = Windows.Forms.SortOrder.Ascending)
        Dim i As IComparer(Of CPeldenixVersionCollection) = Nothing
        Select Case order
            Case SortOrder.Ascending
                i = New CPeldenixVersionCollection.CPeldenixVersionCollectionComparer
            Case SortOrder.Descending
                i = New CPeldenixVersionCollection.CPeldenixVersionCollectionComparerDescending
            Case SortOrder.None
                i = New CPeldenixVersionCollection.CPeldenixVersionCollectionComparer
        End Select

        If i IsNot Nothing Then
            _IncVerCollections.Sort(i)
        End If
    End Sub

    Public Function LoadFromFile(ByVal fileName As String, ByVal root As Uri) As Boolean

        Try
            Dim x As Object = CXMLSerializer.GetObject(fileName, GetType(CVersionSummaryCollection))

            If x IsNot Nothing Then
                ' Only the entry list is taken from the deserialized object; a collection joins
                ' _IncVerCollections only when its own LoadFromFile returns True.
                Me._VerFileInfoList = DirectCast(x, CVersionSummaryCollection)._VerFileInfoList
                For Each fi As CVersionFileInfo In _VerFileInfoList
                    Dim vc As New CPeldenixVersionCollection(root, fi)
                    If vc.LoadFromFile Then
                        _IncVerCollections.Add(vc)
                    End If
                Next
                Return True
            End If

        Catch ex As Exception
            ' After the message the function ends without a Return, giving False, as it also does
            ' when deserialization yields Nothing.
            MessageBox.Show(ex.Message, "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Function

    Public Sub SaveToFile(ByVal FileName As String)
        Try
            CXMLSerializer.SaveObject(FileName, Me)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Public Property VersionFiles() As List(Of CVersionFileInfo)
        Get
            Return _VerFileInfoList
        End Get
        Set(ByVal value As List(Of CVersionFileInfo))
            _VerFileInfoList = value
        End Set
    End Property


    Public ReadOnly Property PeldenixVersions() As List(Of CPeldenixVersionCollection)
        Get
            Return _IncVerCollections
        End Get
    End Property

End Class

''' <summary>
''' Entry of public fields; WebLocation is combined with a root folder in LoadVersionCollections,
''' and the whole entry is passed to CPeldenixVersionCollection when loading from file.
''' </summary>
Public Class CVersionFileInfo

    Public WebLocation As String
    Public FileLocation As String
    Public ProductCode As String
    Public ProductDescription As String


End Class
