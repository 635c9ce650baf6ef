''' <summary>
''' Converts between a port number and its display text: -1 means none, 0 means USB and a positive
''' number is a COM port.
''' </summary>
Public Class CPort

#Region "Class Variables"

    Private _Port As Integer

#End Region

#Region "Constructors"

    Public Sub New(ByVal Port As Integer)
        Me._Port = Port
    End Sub

    Public Sub New(ByVal Name As String)
        Me._Port = TextToPort(Name)
    End Sub

#End Region

#Region "Private Functions"

    Private Function TextToPort(ByVal CurrentlySelectedPort As String) As Integer
        ' TrimStart strips any leading run of the characters C, O, M and space, so "COM 3" and
        ' "COM3" both become "3". "USB" is left as it is because U is not in that set.
        Dim strCommPort As String = CurrentlySelectedPort.TrimStart(("CO" & "M" & " "c).ToCharArray)
        If IsNumeric(strCommPort) Then Return strCommPort
        If strCommPort = "USB" Then Return 0
        ' Any other text maps to -1.
        Return -1
    End Function


    Private Function PortToText(ByVal Port As Integer) As String
        Select Case Port
            Case -1
                Return "None"
            Case 0
                Return "USB"
            ' Values below -1 match no case, so the function returns Nothing for them.
            Case Is > 0
                Return "COM " & Port
        End Select
    End Function

#End Region

#Region "Properties"

    Public ReadOnly Property Name() As String
        Get
            Return PortToText(Me._Port)
        End Get
    End Property

    Public ReadOnly Property Port() As Integer
        Get
            Return Me._Port
        End Get
    End Property

#End Region

End Class
