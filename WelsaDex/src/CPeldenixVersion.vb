''' <summary>
''' One firmware version of a product, as a versions file lists it; read from its package
''' (CEncFile). Two versions are equal when their product code and firmware version are.
''' </summary>
Public Class CPeldenixVersion

    Public Property ProductCode As String
    Public Property ProductDescription As String
    Public Property FirmwareVersionString As String
    ''' <summary>The package's file name, relative to the versions file.</summary>
    Public Property FileName As String

    Public Sub New()
    End Sub

    Public Sub New(ByVal Package As CEncFile, ByVal FileName As String)
        ProductCode = Package.ProductCode
        ProductDescription = Package.Description
        FirmwareVersionString = Package.FirmwareVersion
        Me.FileName = FileName
    End Sub

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other As CPeldenixVersion = TryCast(obj, CPeldenixVersion)
        Return other IsNot Nothing AndAlso other.ProductCode = ProductCode AndAlso other.FirmwareVersionString = FirmwareVersionString
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return (ProductCode & "|" & FirmwareVersionString).GetHashCode
    End Function

    ''' <summary>Orders versions by number (1.10 after 1.9); text that is no version number is compared as text.</summary>
    Friend Shared Function Compare(ByVal x As CPeldenixVersion, ByVal y As CPeldenixVersion) As Integer
        Dim vx, vy As Version
        If Version.TryParse(x.FirmwareVersionString, vx) AndAlso Version.TryParse(y.FirmwareVersionString, vy) Then Return vx.CompareTo(vy)
        Return String.Compare(x.FirmwareVersionString, y.FirmwareVersionString, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
