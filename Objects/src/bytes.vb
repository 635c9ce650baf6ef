Public Class Bytes


    ''' <summary>
    ''' Sets a bit to 1 in a byte of zeros
    ''' </summary>
    ''' <param name="StartBit">The start bit.</param>
    ''' <param name="Value">if set to <c>true</c> [value].</param>
    Public Shared Function SetBits(ByVal StartBit As Byte, ByVal Value As Boolean) As Byte
        ' Math.Pow returns a Double that is narrowed to Byte. StartBit 3 gives 8, and a StartBit
        ' above 7 gives a value too large for a Byte.
        If Value Then
            Return Math.Pow(2, StartBit)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Sets group of bits
    ''' </summary>
    ''' <param name="StartBit">The start bit.</param>
    ''' <param name="Value">The value.</param>
    ''' <param name="Width">The width.</param>
    Public Shared Function SetBits(ByVal StartBit As Byte, ByVal Value As Byte, ByVal Width As Byte) As Byte
        Dim LoopVar As Integer
        ' StartBit is the highest bit of the field, so the field spans bits StartBit-Width+1 to
        ' StartBit. A Value too wide for Width returns 0 rather than a cut-down value. StartBit 5,
        ' Width 3, Value 5 shifts by 3 and gives 40.
        If Value < Math.Pow(2, Width) Then
            LoopVar = StartBit + 1 - Width
            Return Value * Math.Pow(2, LoopVar)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Converts a word into a set of a declared number of bytes
    ''' </summary>
    ''' <param name="myWord">My word.</param>
    ''' <param name="WordLength">Length of the word.</param>
    Public Shared Function WordToBytes(ByVal myWord As Long, Optional ByVal WordLength As Byte = 2) As Byte()
        ' GetBytes yields 8 bytes in machine order. Copying the first WordLength and reversing
        ' gives the low-order bytes high byte first, so &H1234 with WordLength 2 gives {&H12,
        ' &H34} on little-endian. A WordLength above 8 makes the copy throw.
        Dim myArr As Byte() = BitConverter.GetBytes(myWord)
        Dim myBytes As Array = Array.CreateInstance(GetType(Byte), WordLength)

        Array.Copy(myArr, myBytes, WordLength)
        Array.Reverse(myBytes)
        Return DirectCast(myBytes, Byte())
    End Function
End Class
