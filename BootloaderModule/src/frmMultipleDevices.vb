''' <summary>
''' Lets the user tick the addresses, from the lowest to the highest given, to send an upgrade file
''' to in turn. A reader on an address lends it its name.
''' </summary>
Public Class frmMultipleDevices

    Private _MinimumAddress As Integer

    ''' <param name="SelectedDevices">Addresses (Integer) ticked to begin with; may be Nothing.</param>
    ''' <param name="Readers">The readers (CReader) whose names are shown; may be Nothing.</param>
    Public Sub New(ByVal MinimumAddress As Integer, ByVal MaximumAddress As Integer, ByVal SelectedDevices As ArrayList, ByVal Readers As ArrayList)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        _MinimumAddress = MinimumAddress
        For Address As Integer = MinimumAddress To MaximumAddress
            Dim Name As String = "Address " & Address
            If Readers IsNot Nothing Then
                For Each Reader As Objects.CReader In Readers
                    If Reader.HeadNumber = Address Then Name &= " - " & Reader.ReaderName
                Next
            End If
            clbDevices.Items.Add(Name, SelectedDevices IsNot Nothing AndAlso SelectedDevices.Contains(Address))
        Next
    End Sub

    ''' <summary>The ticked addresses (Integer), lowest first.</summary>
    Public Function GetCheckedItems() As ArrayList
        Dim Addresses As New ArrayList
        For Each Index As Integer In clbDevices.CheckedIndices
            Addresses.Add(_MinimumAddress + Index)
        Next
        Return Addresses
    End Function

End Class
