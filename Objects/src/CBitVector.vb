''' <summary>
''' Stores a bit field as one Boolean per bit, 8 per byte, with 4 bytes (32 bits) by default, and
''' reads it back as a number or as bytes. The indexer sets single bits. Data sums the set bits into
''' a Long, and the byte-array properties hand that Long to a new CFrame.
''' </summary>
Public Class CBitVector
    Private _value() As Boolean
    Private _ByteLength As Integer = 4

    Public Sub New()
        ReDim _value((_ByteLength * 8) - 1)
    End Sub

    Public Sub New(ByVal ByteLength As Integer)
        _ByteLength = ByteLength
        ReDim _value((_ByteLength * 8) - 1)
    End Sub

    Default Public Property Value(ByVal Index As Integer) As Boolean
        Get
            ' An index outside the array is ignored on set and reads as False on get.
            If Index >= _value.GetLowerBound(0) AndAlso Index <= _value.GetUpperBound(0) Then
                'the above check is to prevent confusion as to the correct error number.
                Return _value(Index)
            End If
        End Get
        Set(ByVal NewValue As Boolean)
            If Index >= _value.GetLowerBound(0) AndAlso Index <= _value.GetUpperBound(0) Then
                'the above check is to prevent confusion as to the correct error number.
                _value(Index) = NewValue
            End If
        End Set
    End Property

    Public ReadOnly Property Data() As Long
        Get
            Dim i As Integer
            Dim myHarvest As Long = 0
            For i = _value.GetLowerBound(0) To _value.GetUpperBound(0)
                If _value(i) Then
                    ' Bit i adds 2^i. Example: bits 0 and 3 set give 1 + 8 = 9.
                    myHarvest += CLng(2 ^ i)
                End If
            Next i
            Return myHarvest
        End Get
    End Property

    Public ReadOnly Property Data(ByVal StartBit As Integer, ByVal Length As Integer) As Long
        Get
            Dim i As Integer
            Dim myHarvest As Long = 0
            ' Bits keep their absolute weight. Example: StartBit 2, Length 2, with bits 2 and 3
            ' set, gives 4 + 8 = 12, not 3.
            For i = StartBit To StartBit + Length - 1
                If _value(i) Then
                    myHarvest += 2 ^ i
                End If
            Next i
            Return myHarvest
        End Get
    End Property

    Public ReadOnly Property ByteArray() As Byte()
        Get
            Dim myFrame As New CFrame
            myFrame.AppendWord(Data, CByte(_ByteLength))
            Return myFrame.GetByteArray
        End Get
    End Property

    Public ReadOnly Property ReverseByteArray() As Byte()
        Get
            Dim myFrame As New CFrame
            ' Differs from ByteArray only in the CFrame getter used.
            myFrame.AppendWord(Data, CByte(_ByteLength))
            Return myFrame.GetReverseByteArray
        End Get
    End Property

End Class
