''' <summary>
''' Formats a System.Version as text with a chosen number of fields (VersionLength, 1 by default).
''' Every constructor first makes an empty Version and then applies the version and length it is
''' given. VersionString lowers the field count to the fields the version actually defines, and
''' gives "0", or an empty string with BlankIfZero, when there is no version or Major, Minor and
''' Build are all zero.
''' </summary>
Public Class CDisplayVersion

#Region "Declarations"
    Private _Version As System.Version
    Private _VersionLength As Integer = 1
#End Region

#Region "Constructors"
    Public Sub New()
        _Version = New System.Version()
    End Sub
    Public Sub New(ByVal Length As Integer)
        Me.New()
        ' Setting through the property applies the 0 to 4 clamp.
        Me.VersionLength = Length

    End Sub
    Public Sub New(ByVal pVersion As System.Version)
        Me.New()
        _Version = pVersion

    End Sub
    Public Sub New(ByVal pVersion As System.Version, ByVal Length As Integer)
        Me.New()
        _Version = pVersion
        Me.VersionLength = Length
    End Sub
#End Region
#Region "Properties"
    Public Property Version() As System.Version
        Get
            Return _Version
        End Get
        Set(ByVal Value As System.Version)
            _Version = Value
        End Set
    End Property
    Public Property VersionLength() As Integer
        Get
            Return _VersionLength
        End Get
        Set(ByVal Value As Integer)
            _VersionLength = Value
            ' Version.ToString accepts 0 to 4 fields, so the length is clamped into that range.
            ' For example, 7 becomes 4 and -1 becomes 0. A length of 0 yields an empty string.
            If _VersionLength > 4 Then
                _VersionLength = 4
            ElseIf _VersionLength < 0 Then
                _VersionLength = 0
            End If
        End Set
    End Property
    Public ReadOnly Property VersionString(Optional ByVal BlankIfZero As Boolean = False) As String
        Get
            If _Version Is Nothing Then
                Return CStr(IIf(BlankIfZero, "", "0"))
            End If
            ' Version.ToString(n) throws when n exceeds the fields the version defines, and
            ' undefined Build or Revision read as -1, so the count is lowered to fit. For example,
            ' New Version(3, 0) with length 4 has Build -1, gives 2 fields and returns "3.0",
            ' while New Version(1, 2, 5) has Revision -1, gives 3 fields and returns "1.2.5".
            If _Version.Major > 0 Or _Version.Minor > 0 Or _Version.Build > 0 Then
                Dim fieldCount As Integer = _VersionLength
                If _Version.Build < 0 Then
                    fieldCount = Math.Min(fieldCount, 2)
                ElseIf _Version.Revision < 0 Then
                    fieldCount = Math.Min(fieldCount, 3)
                End If
                Return _Version.ToString(fieldCount)
            Else
                'Here lets check what the default version is
                If _Version.ToString(1) = "0" Then
                    Return CStr(IIf(BlankIfZero, "", "0"))
                Else
                    Return _Version.ToString(_VersionLength)
                End If
            End If
        End Get
    End Property
#End Region

End Class
