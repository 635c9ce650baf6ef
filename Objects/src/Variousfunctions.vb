Public Class VariousFunctions

    Public Shared Function TimeSpanToString(ByVal myTimeSpan As TimeSpan) As String
        Dim Output As String = myTimeSpan.ToString
        'Remove the Massive precision on the second.
        If Output.LastIndexOf(".") > Output.LastIndexOf(":") Then
            Return Output.Substring(0, Output.LastIndexOf("."))
        Else
            Return Output
        End If
    End Function
    ''' <summary>
    ''' Returns the amount of time left for a task to complete.
    ''' </summary>
    ''' <param name="StartTime">The time the task started</param>
    ''' <param name="PercentComplete">How far through the task you are.   0 &lt;=PercentComplete &lt;= 1</param>
    ''' <returns>A string representation of the time remaining for the task to finish.</returns>
    ''' <remarks>If PercentComplete is not above a tenth, the Function returns an empty String.</remarks>
    Public Shared Function GetTimeRemainingText(ByVal StartTime As Date, ByVal PercentComplete As Double) As String
        Try
            If PercentComplete > 0.1 Then
                Return "Time Remaining: " & TimeSpanToString(TimeSpan.FromSeconds(CLng(Now.Subtract(StartTime).TotalSeconds * ((1 / PercentComplete) - 1))))
            Else
                Return ""
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Converts a number into a binary string of InputByte potentially padded on the left by zeros.
    ''' </summary>
    ''' <param name="InputByte">The number to get the binary string of.</param>
    ''' <param name="NumberOfBits">The number of zeros to pad the string with automatically.</param>
    Public Shared Function Dec2Bin(ByVal InputByte As Integer, Optional ByVal NumberOfBits As Integer = 8) As String

        Dim Remainder As Integer
        Dim BinaryInputByte As String = ""
        Dim DivisibleBy As Integer = 1

        While DivisibleBy < InputByte
            DivisibleBy *= 2
        End While

        While DivisibleBy >= 1
            Remainder = InputByte \ DivisibleBy
            BinaryInputByte &= Remainder
            InputByte -= Remainder * DivisibleBy
            DivisibleBy /= 2
        End While

        If BinaryInputByte.Length < NumberOfBits Then
            Return BinaryInputByte.PadLeft(NumberOfBits, "0"c)
        End If

        Return Microsoft.VisualBasic.Right(BinaryInputByte, NumberOfBits)
    End Function

    Public Shared Function GenerateHashString(ByVal SourceText As String) As String
        'Create an encoding object to ensure the encoding standard for the source text
        Dim Ue As New System.Text.ASCIIEncoding()
        'Retrieve a byte array based on the source text
        Dim ByteSourceText() As Byte = Ue.GetBytes(SourceText)
        'Instantiate an MD5 Provider object
        Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
        'Compute the hash value from the source
        Dim ByteHash() As Byte = md5.ComputeHash(ByteSourceText)
        'Loop through each byte of the hashed data 
        'and format each one as a hexadecimal string
        Dim hash As String
        Dim b As Byte
        For Each b In ByteHash
            hash += Hex(b).ToLower.PadLeft(2, "0"c)
        Next
        'Return the hexadecimal string
        Return hash
    End Function

    Public Shared Function GenerateHashLong(ByVal SourceText As String) As Long
        'Create an encoding object to ensure the encoding standard for the source text
        Dim Ue As New System.Text.ASCIIEncoding()
        'Retrieve a byte array based on the source text
        Dim ByteSourceText() As Byte = Ue.GetBytes(SourceText)
        'Instantiate an MD5 Provider object
        Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
        'Compute the hash value from the source
        Dim ByteHash() As Byte = md5.ComputeHash(ByteSourceText)
        'Loop through each byte of the hashed data 
        'and fold it into the result
        Dim hash As Long
        Dim b
        For i As Integer = ByteHash.GetLowerBound(0) To ByteHash.GetUpperBound(0)
            b = ((256 ^ (i Mod 4)) * ByteHash(i))
            hash = hash Xor b
        Next
        Return hash
    End Function
End Class
