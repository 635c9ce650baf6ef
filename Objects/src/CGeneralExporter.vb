''' <summary>
''' Base of the exporters that write a list to a comma-separated text file: OpenFile asks where to
''' write, and FormatText makes a cell safe to write.
''' </summary>
Public Class CGeneralExporter
    Private _FileName As String = ""

    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal Value As String)
            _FileName = Value
        End Set
    End Property

    ''' <summary>
    ''' Asks for the file to write. False when the user cancels; FileName is then left as it was.
    ''' </summary>
    Protected Function OpenFile() As Boolean
        Using dlg As New SaveFileDialog
            dlg.Filter = "Comma-separated files (*.csv)|*.csv|All files (*.*)|*.*"
            dlg.FileName = _FileName
            If dlg.ShowDialog() <> DialogResult.OK Then Return False
            _FileName = dlg.FileName
            Return True
        End Using
    End Function

    ''' <summary>
    ''' A cell holding a comma, a quote or a line break is put in quotes, its quotes doubled.
    ''' </summary>
    Protected Function FormatText(ByVal Text As String) As String
        If Text Is Nothing Then Return ""
        If Text.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return Text
        Return """" & Text.Replace("""", """""") & """"
    End Function
End Class
