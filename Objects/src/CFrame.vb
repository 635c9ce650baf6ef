' Holds an ordered, growable sequence of bytes that makes up a protocol frame, with helpers to
' build it from bytes, characters, strings or hex text, to read and write multi-byte words, and to
' print it as hex, decimal or characters. All members work on the one byte list from
' CollectionBase, while slicing and reversing work on array copies taken through GetByteArray.
' GetByte, GetWord and SetSpecificWord count positions from 1, while GetByteArray, CropFrame and
' RollUpWord take zero-based start offsets. Numeric values come from RollUpWord, which reads the
' chosen bytes as big-endian hexadecimal.
Imports System
Imports Singletons

<Serializable()> Public Class CFrame
    Inherits CollectionBase


#Region " Constructors/Destructor "
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The array is appended as is; a Nothing array makes InnerList.AddRange throw.
    ''' </summary>
    Public Sub New(ByVal BytesToAdd() As Byte)
        MyBase.New()
        Me.InnerList.AddRange(BytesToAdd)
    End Sub

    Public Sub New(ByVal ByteToAdd As Byte)
        MyBase.New()
        Me.List.Add(ByteToAdd)
    End Sub

    Public Sub New(ByVal CharToAdd As Char)
        MyBase.New()
        ' Asc gives the character's code in the current code page, and CByte throws if that code
        ' is above 255.
        Me.List.Add(CByte(Asc(CharToAdd)))
    End Sub

    Public Sub New(ByVal StringToAdd As String)
        MyBase.New()
        For Each MyChar As Char In StringToAdd.ToCharArray
            Me.List.Add(CByte(Asc(MyChar)))
        Next
    End Sub

    Public Sub New(ByVal aFrame As CFrame)
        MyBase.New()
        ' Copies through GetByteArray, so later changes to either frame do not affect the other.
        AddRange(aFrame.GetByteArray)
    End Sub

    Public Sub New(ByVal HexBytes() As String)
        MyBase.New()
        ' Each string is parsed as one hex byte; unlike AddRange(String()), errors from
        ' AddRangeFromHex propagate out of this constructor.
        AddRangeFromHex(HexBytes)
    End Sub
#End Region

#Region " Collection Methods/Properties "
    Default Public Property Item(ByVal index As Integer) As Byte
        Get
            Return CType(Me.List.Item(index), Byte)
        End Get
        Set(ByVal Value As Byte)
            Me.List.Item(index) = Value
        End Set
    End Property

    Public Function Add(ByVal value As Byte) As Integer
        Return (Me.List.Add(value))
    End Function

    Public Function IndexOf(ByVal value As Byte) As Integer
        Return (Me.List.IndexOf(value))
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As Byte)
        Me.List.Insert(index, value)
    End Sub

    Public Sub Remove(ByVal value As Byte)
        Me.List.Remove(value)
    End Sub

    Public Sub RemoveAt(ByVal index As Integer)
        ' An index at or above Count is ignored instead of throwing; a negative index still
        ' reaches List.RemoveAt.
        If index < Me.List.Count Then
            Me.List.RemoveAt(index)
        End If
    End Sub

    Public Function Contains(ByVal value As Byte) As Boolean
        Return (Me.List.Contains(value))
    End Function

    Public Overloads Function Equals(ByVal otherFrame As CFrame) As Boolean
        ' Frames compare equal when their decimal renderings match, which holds exactly when they
        ' have the same bytes in the same order; two empty frames are equal.
        If Me.PrintBytes = otherFrame.PrintBytes Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>Return the value of a frame of bytes combined into one Number</summary>
    ''' <param name="ReverseOrder">Added to facilitate USR protocall values</param>
    Private Function RollUpWord(Optional ByVal pStartPosition As Integer = 0, Optional ByVal pLength As Integer = -1, Optional ByVal ReverseOrder As Boolean = False) As Long
        ' Each selected byte becomes two hex digits and the joined string is parsed as a hex Long,
        ' so the first byte is most significant: bytes 01 A0 give "01A0" = 416, and with
        ' ReverseOrder the slice is reversed first, giving "A001" = 40961. An empty selection
        ' leaves ByteStr Nothing and more than eight bytes overflow Long; either exception is
        ' reported as minor and the function returns 0.
        Try
            Dim ByteStr As String
            Dim SplitBytes() As Byte
            Dim aByte As Integer

            ' -1 means from pStartPosition to the end of the frame.
            If pLength = -1 Then
                pLength = Me.Count - pStartPosition
            End If

            If Not ReverseOrder Then
                SplitBytes = GetByteArray(pStartPosition, pLength)
            Else
                SplitBytes = GetReverseByteArray(pStartPosition, pLength)
            End If

            For aByte = SplitBytes.GetLowerBound(0) To SplitBytes.GetUpperBound(0)
                ByteStr &= Hex(SplitBytes(aByte)).PadLeft(2, "0"c)
            Next

            RollUpWord = Long.Parse(ByteStr, Globalization.NumberStyles.HexNumber)

        Catch ex As Exception
            Singletons.CErrorManager.ReportError(ex, CErrorManager.ErrorLevels.Minor)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Each byte is written as two uppercase hex digits followed by Separator, then trailing
    ''' separator characters are trimmed, so bytes 0A FF give "0A FF" with the default separator; an
    ''' empty frame returns String.Empty.
    ''' </summary>
    Public Function PrintHexBytes(Optional ByVal Separator As String = " ") As String
        Dim tmpHex As String
        Dim i As Integer

        For i = 1 To Me.GetByteLength
            tmpHex &= Hex(Me.GetByte(i)).PadLeft(2, "0"c) & Separator
        Next i
        If tmpHex = String.Empty Then Return String.Empty
        Return tmpHex.TrimEnd(Separator)
    End Function

    Public Function PrintBytes() As String
        Dim tmpX As String
        Dim i As Integer

        ' Bytes are written in decimal joined by ", ", as in "10, 255", with the trailing comma
        ' and space trimmed; Equals compares frames through this format.
        If Me.Count > 0 Then
            For i = 1 To Me.GetByteLength
                tmpX &= CStr(Me.GetByte(i)) & ", "
            Next i
            If tmpX = String.Empty Then Return String.Empty
            Return tmpX.TrimEnd(" "c, ","c)
        Else
            Return String.Empty
        End If
    End Function

    Public Function PrintString() As String
        Dim str As String
        Dim i As Integer

        ' Each byte maps to one character through Chr, in frame order.
        For i = 1 To Me.GetByteLength
            str &= Chr(Me.GetByte(i))
        Next i
        Return str
    End Function

#Region " Methods to assist with USR protocall "
    ''' <summary>
    ''' Position counts words from 1, so the slice starts at (Position - 1) * WordWidth: Position 2
    ''' with WordWidth 2 reads zero-based bytes 2 and 3 as one big-endian value. The default width
    ''' here is 1, while the other word helpers default to 2.
    ''' </summary>
    Public ReadOnly Property GetWord(ByVal Position As Integer, Optional ByVal WordWidth As Byte = 1) As Long
        Get
            Return RollUpWord((Position - 1) * WordWidth, WordWidth)
        End Get
    End Property

    Public ReadOnly Property GetByte(ByVal Position As Integer) As Byte
        Get
            ' Positions count from 1, and any position past the end reads as 0 instead of
            ' throwing; XORChecksum's loop reaches one position past the end and gets 0 here.
            If Position <= Me.List.Count Then
                Return CType(Me.List(Position - 1), Byte)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property GetByteLength() As Integer
        Get
            Return Me.Count
        End Get
    End Property

    Public ReadOnly Property GetWordLength(Optional ByVal WordWidth As Byte = 2) As Integer
        Get
            ' Integer division drops a trailing partial word: 5 bytes at width 2 give 2.
            Return Me.Count \ WordWidth
        End Get
    End Property

    Public Sub PrependByte(ByVal newValue As Byte)
        Me.List.Insert(0, newValue)
    End Sub

    Public Sub AddRange(ByVal newValues() As Byte)
        Try
            ' A Nothing array is ignored; other failures are logged to the error file and
            ' swallowed.
            If Not newValues Is Nothing Then
                Me.InnerList.AddRange(newValues)
            End If
        Catch ex As Exception
            CErrorManager.WriteToFile("AddRange: " & ex.Message & vbNewLine & ex.StackTrace, "C:\ServiceErrors.txt")
        End Try
    End Sub

    Public Sub AddRangeFromHex(ByVal newHexValues() As String)
        Dim aValueStr As Integer
        Dim aValueByte As Object
        Try
            ' Empty entries are skipped; each other entry must be one hex byte such as "1F" (31),
            ' and a value above FF or a non-hex entry throws. Bytes parsed before the bad entry
            ' stay appended, and the exception is logged and rethrown.
            For aValueStr = newHexValues.GetLowerBound(0) To newHexValues.GetUpperBound(0)
                If Not newHexValues(aValueStr) = String.Empty Then
                    aValueByte = Byte.Parse(newHexValues(aValueStr), Globalization.NumberStyles.HexNumber)
                    If TypeOf aValueByte Is Byte Then AppendByte(CByte(aValueByte)) Else Throw New ApplicationException("AddRangeFromHex: A byte with a value of nothing is being added to a CFrame object.")
                End If
            Next
        Catch ex As Exception
            CErrorManager.WriteToFile("AddRange: " & ex.Message & vbNewLine & ex.StackTrace, "C:\ServiceErrors.txt")
            Throw ex
        End Try
    End Sub

    Public Sub AddRange(ByVal newValues() As String)
        Try
            ' Same parsing as AddRangeFromHex, but the failure is logged a second time and
            ' swallowed here, so the caller sees no error.
            AddRangeFromHex(newValues)
        Catch ex As Exception
            CErrorManager.WriteToFile("AddRange: " & ex.Message & vbNewLine & ex.StackTrace, "C:\ServiceErrors.txt")
        End Try
    End Sub

    Public Function AppendByte(ByVal newValue As Byte) As Integer
        Return (Me.List.Add(newValue))
    End Function

    Public Sub AppendWord(ByVal newValue As Long, Optional ByVal WordWidth As Byte = 2)
        Dim aFrame As Byte()

        aFrame = Bytes.WordToBytes(newValue, WordWidth)
        ' The bytes come from Bytes.WordToBytes and are appended in the order that array gives.
        AddRange(aFrame)
    End Sub

    Public Sub PrependWord(ByVal newValue As Long, Optional ByVal WordWidth As Byte = 2)
        Dim i As Long
        Dim aFrame As Byte()

        aFrame = Bytes.WordToBytes(newValue, WordWidth)
        ' Prepending from the last byte back to the first leaves the word's bytes at the front in
        ' their original array order.
        For i = UBound(aFrame) To LBound(aFrame) Step -1
            PrependByte(aFrame(i))
        Next
    End Sub

    ''' <summary>
    ''' Each byte at 1-based position p is XORed into lane p Mod WordWidth, then the lanes are
    ''' combined with lane WordWidth - 1 as the lowest byte and lane 0 as the highest. With
    ''' WordWidth 2 and bytes 12 34, position 1 goes to lane 1 and position 2 to lane 0, giving
    ''' &amp;H12 + &amp;H34 * &amp;H100 = &amp;H3412. The loop covers Length + 1 positions, and
    ''' reads past the end return 0, leaving the lanes unchanged.
    ''' </summary>
    Public Function XORChecksum(Optional ByVal StartPos As Long = 0, Optional ByVal Length As Long = -1, Optional ByVal WordWidth As Byte = 2)
        Try
            Dim SumArray(WordWidth - 1) As Byte
            Dim aValue As Long
            Dim aShift As Long

            If StartPos = 0 Then StartPos = 0
            If Length = -1 Then Length = Me.Count - StartPos
            For aValue = StartPos + 1 To StartPos + 1 + Length
                SumArray(aValue Mod WordWidth) = SumArray(aValue Mod WordWidth) Xor Me.GetByte(aValue)
            Next
            aShift = 1
            XORChecksum = 0
            ' A single lane is returned directly as the checksum.
            If WordWidth = 1 Then
                XORChecksum = SumArray(0)
                Exit Function
            End If
            For aValue = UBound(SumArray) To 0 Step -1 'Because the checksum is in little-endian form, reverse the order of the bytes
                XORChecksum = XORChecksum + SumArray(aValue) * aShift
                ' The multiplier stops growing at &H1000000, so every lane from the fourth on is
                ' multiplied by &H1000000.
                If aShift < &H1000000 Then aShift = aShift * &H100
            Next
        Catch ex As Exception
            CErrorManager.ReportError(ex, CErrorManager.ErrorLevels.Minor)
        End Try
    End Function

    Public ReadOnly Property GetReverseByteArray() As Byte()
        Get
            Dim values() As Byte
            ' The reversed copy leaves the frame's own order unchanged.
            values = CType(GetByteArray.Clone, Byte())
            Array.Reverse(values)
            Return values
        End Get
    End Property

    Public ReadOnly Property GetReverseByteArray(ByVal StartPos As Long, Optional ByVal Length As Long = -1) As Byte()
        Get
            Dim values() As Byte
            If Length = -1 Then Length = Me.Count - StartPos
            ' StartPos is zero-based; the slice is taken in frame order and then reversed.
            values = CType(GetByteArray(StartPos, Length).Clone, Byte())
            Array.Reverse(values)
            Return values
        End Get
    End Property

    Public ReadOnly Property GetByteArray() As Byte()
        Get
            Try
                ' ToArray with the Byte type builds a new typed array from the list.
                Return CType(Me.InnerList.ToArray(GetType(Byte)), Byte())
            Catch ex As Exception
                Throw ex
            End Try
        End Get
    End Property

    Public ReadOnly Property GetByteArray(ByVal StartPos As Long, Optional ByVal Length As Long = -1) As Byte()
        Get
            Dim newarray As Array
            ' A Length of -1, or one that runs past the end, is clamped to the bytes remaining:
            ' Count 5, StartPos 2, Length 10 copies 3 bytes.
            If Length = -1 Or (Length > Me.Count - StartPos) Then
                Length = Me.Count - StartPos
            End If

            newarray = Array.CreateInstance(GetType(Byte), New Long() {Length})
            Array.Copy(Me.GetByteArray, StartPos, newarray, 0, Length)

            Return CType(newarray, Byte())
        End Get
    End Property

    'This function sets the byte at the specified byte position (Counting from the left to the right of the
    'Frame.
    Public Sub SetSpecificByte(ByVal newValue As Byte, ByVal Position As Long)
        ' Position goes straight to Item, which indexes the list from 0, and a position at or past
        ' the byte length is ignored.
        If Position < Me.GetByteLength Then Me.Item(CInt(Position)) = newValue
    End Sub

    Public Sub SetSpecificWord(ByVal newValue As Long, ByVal Position As Long, Optional ByVal WordWidth As Byte = 2)
        Dim i As Long
        Dim newWord As Byte()
        ' Position counts words from 1 and must not exceed the number of whole words; byte i of
        ' the WordToBytes result goes to index (Position - 1) * WordWidth + i, so with 6 bytes and
        ' width 2, Position 3 writes indexes 4 and 5. Larger positions are ignored.
        If Position <= Me.GetWordLength(WordWidth) Then
            newWord = Bytes.WordToBytes(newValue, WordWidth)
            For i = LBound(newWord) To UBound(newWord)
                Me.Item(CInt((Position - 1) * WordWidth + i)) = newWord(CInt(i))
            Next
        End If
    End Sub

    Public WriteOnly Property SetFrame() As Byte()
        Set(ByVal Value As Byte())
            ' Clearing first makes this a replacement rather than an append; a Nothing value
            ' leaves the frame empty.
            Me.Clear()
            AddRange(Value)
        End Set
    End Property

    Public Sub CropFrame(Optional ByVal StartPos As Long = 0, Optional ByVal Length As Long = -1, Optional ByVal WordWidth As Byte = 2)
        ' Keeps only the zero-based slice from StartPos: with 6 bytes, StartPos 2 and the default
        ' length, the frame becomes its last 4 bytes. The slice is copied out before SetFrame
        ' clears the list.
        If Length = -1 Then Length = Me.Count - StartPos
        Me.SetFrame = GetByteArray(StartPos, Length)
    End Sub

    ''' <summary>Return the value of the Frame as a Number ( flip byte order )</summary>
    Public Function ReverseFrameValue()
        ' Reads the whole frame with the last byte most significant.
        Return RollUpWord(, , True)
    End Function

    ''' <summary>Return the value of the Frame as a Number ( maintain byte order )</summary>
    Public Function FrameValue()
        ' Reads the whole frame with the first byte most significant; an empty frame or one over
        ' eight bytes gives 0.
        Return RollUpWord()
    End Function
#End Region

End Class
