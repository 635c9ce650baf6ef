''' <summary>
''' Holds two separate ciphers. The string Encrypt/Decrypt pair runs TripleDES with a 24-byte key
''' spread from the SHA1 hash of the password, and carries the ciphertext as comma-separated decimal
''' bytes. The byte-array Encrypt/Decrypt pair is a bitwise cipher keyed by a 4-byte code, either
''' the shared default or a Long split through CFrame. Each of its rounds applies nibble
''' substitution, a byte rotation and a XOR with the code, then rotates the whole code and data
''' arrays by one bit. The Long overloads pack a value into a 4-byte frame and run the byte-array
''' cipher with the default code.
''' </summary>
Public Class EncryptDecrypt

    ''' <summary>
    ''' Default code used when pCodeByte is negative. Callers clone it first because the carry
    ''' shifts rewrite the array they receive, which would otherwise change this shared value.
    ''' </summary>
    Private Shared ReadOnly ConstCodeByte() As Byte = {0, 0, 0, 0} 'placeholder code key
    ''' <summary>
    ''' Nibble substitution tables indexed 0 to 15. Encrypt uses the forward table, and both
    ''' byte-array Decrypt routines use the reverse one.
    ''' </summary>
    Private Shared ReadOnly ForwardNLTranspose() As Byte = {4, 15, 6, 11, 1, 8, 13, 2, 12, 7, 0, 14, 10, 3, 9, 5}
    Private Shared ReadOnly ReverseNLTranspose() As Byte = {10, 4, 7, 13, 0, 15, 2, 9, 5, 14, 12, 3, 8, 6, 11, 1}

    Public Shared Function NLTranspose(ByVal InputByte As Long, ByVal Inverse As Boolean) As Long
        Dim MSBs, LSBs
        ' Only the low 8 bits count: each nibble is looked up separately and the high result is
        ' moved back up by 16. For &H3C, the high nibble 3 and low nibble &HC become table(3) * 16
        ' Or table(12).
        MSBs = (InputByte And &HF0&) \ &H10&
        LSBs = InputByte And &HF&

        If Not Inverse Then
            MSBs = ForwardNLTranspose(MSBs) * &H10
            LSBs = ForwardNLTranspose(LSBs)
        Else
            MSBs = ReverseNLTranspose(MSBs) * &H10
            LSBs = ReverseNLTranspose(LSBs)
        End If

        NLTranspose = MSBs Or LSBs
    End Function

    Public Shared Function CircularLShift(ByVal Val As Byte, Optional ByVal BitsToShift As Byte = 1) As Byte
        Dim Bit As Integer

        ' Rotates left, feeding the top bit back in as bit 0, so &H81 becomes &H03. A BitsToShift
        ' of 0 returns Val unchanged.
        For Bit = 1 To BitsToShift
            If (Val And &H80) = &H80 Then
                Val = (Val << 1) + 1
            Else
                Val = Val << 1
            End If
        Next Bit
        CircularLShift = Val
    End Function

    Public Shared Function CircularRShift(ByVal Val As Byte, Optional ByVal BitsToShift As Byte = 1) As Byte
        Dim Bit As Integer

        ' Rotates right, feeding bit 0 back in as the top bit, so &H03 becomes &H81. This undoes
        ' CircularLShift one step at a time.
        For Bit = 1 To BitsToShift
            If ((Val Mod 2) = 1) Then
                Val = (Val >> 1) + &H80
            Else
                Val = Val >> 1
            End If
        Next Bit
        CircularRShift = Val
    End Function

    Public Shared Function Encrypt([ClearText] As String, [password] As String) As String
        Const [Key_128bit] As Integer = 24

        Dim DESProvider As System.Security.Cryptography.TripleDESCryptoServiceProvider
        Dim Algorithm As System.Security.Cryptography.ICryptoTransform
        Dim EncryptStreamWrite As System.Security.Cryptography.CryptoStream
        Dim MStream As System.IO.MemoryStream
        Dim SHA1CryptoService As System.Security.Cryptography.SHA1CryptoServiceProvider
        Dim SHA1HashData() As Byte
        Dim i As Integer
        Dim Key() As Byte
        Dim PData() As Byte
        Dim CharacterHandlerService As System.Text.UTF8Encoding
        Dim IVBytes() As Byte = {1, 2, 3, 4, 5, 6, 7, 8}
        Dim EData() As Byte

        ' Size is one more than the larger of the character count and the byte count minus 1, and
        ' unused slots stay zero, so the hash covers a trailing zero. For "abc" the hash input is
        ' 4 bytes: a, b, c, 0.
        Dim SecondKey(Math.Max(password.Length, System.Text.Encoding.UTF8.GetByteCount(password) - 1)) As Byte
        CharacterHandlerService = New System.Text.UTF8Encoding
        CharacterHandlerService.GetBytes(password, 0, password.Length, SecondKey, 0)
        SHA1CryptoService = New System.Security.Cryptography.SHA1CryptoServiceProvider

        SHA1HashData = SHA1CryptoService.ComputeHash(SecondKey)

        ' SHA1 gives 20 bytes, so the index wraps with Mod: key bytes 20 to 23 repeat hash bytes 0
        ' to 3.
        ReDim Key([Key_128bit] - 1)
        For i = 0 To [Key_128bit] - 1
            Key(i) = SHA1HashData(i Mod SHA1HashData.Length)
        Next i

        'Encrypt
        '*******

        DESProvider = New System.Security.Cryptography.TripleDESCryptoServiceProvider
        ' The IV is a fixed constant that must match the one in Decrypt, or decryption yields
        ' different bytes.
        Algorithm = DESProvider.CreateEncryptor(Key, IVBytes)
        MStream = New System.IO.MemoryStream
        EncryptStreamWrite = New System.Security.Cryptography.CryptoStream(MStream, Algorithm, System.Security.Cryptography.CryptoStreamMode.Write)
        PData = CharacterHandlerService.GetBytes([ClearText])
        EncryptStreamWrite.Write(PData, 0, PData.Length)
        EncryptStreamWrite.FlushFinalBlock()
        MStream.Position = 0
        ' ReDim takes an upper bound, so EData holds one trailing zero element beyond the
        ' ciphertext. That element goes into the output string, and Decrypt skips it.
        ReDim EData(CInt(MStream.Length))
        MStream.Read(EData, 0, CInt(MStream.Length))
        EncryptStreamWrite.Close()
        MStream.Close()

        Return ConvertByteArrayToString(eData)
    End Function

    Public Shared Function ConvertByteArrayToString(ByVal byteArrayToConvert() As Byte) As String
        Dim strTemp As String
        Dim tByte As Byte

        ' Writes each byte in decimal followed by a comma, then trims the last comma, so {12, 0,
        ' 255} becomes "12,0,255".
        For Each tByte In byteArrayToConvert
            strTemp += tByte & ","c
        Next tByte
        ConvertByteArrayToString = strTemp.TrimEnd(","c)
    End Function

    Public Shared Function ConvertStringToByteArray(ByVal stringToConvert As String) As Byte()
        Dim myValues() As String = stringToConvert.Split(","c)
        Dim byteArray(myValues.Length - 1) As Byte
        Dim intCounter As Integer

        For intCounter = 0 To myValues.Length - 1
            ' Each comma-separated field must parse as 0 to 255, or CByte throws. An empty string
            ' yields one empty field.
            byteArray(intCounter) = CByte(myValues(intCounter))
        Next
        Return byteArray
    End Function

    Public Shared Function Decrypt(ByVal CypherString As String, ByVal password As String) As String
        Const [Key_128bit] As Integer = 24

        Dim DESProvider As System.Security.Cryptography.TripleDESCryptoServiceProvider
        Dim Algorithm As System.Security.Cryptography.ICryptoTransform
        Dim EData() As Byte = ConvertStringToByteArray(CypherString)
        Dim DecryptStreamWrite As System.Security.Cryptography.CryptoStream
        Dim MStream As System.IO.MemoryStream
        Dim SHA1CryptoService As System.Security.Cryptography.SHA1CryptoServiceProvider
        Dim SHA1HashData() As Byte
        Dim i As Integer
        Dim Key() As Byte
        Dim CharacterHandlerService As System.Text.UTF8Encoding
        Dim IVBytes() As Byte = {1, 2, 3, 4, 5, 6, 7, 8}
        Dim ByteOutputArray() As Byte


        Dim SecondKey(Math.Max(password.Length, System.Text.Encoding.UTF8.GetByteCount(password) - 1)) As Byte
        CharacterHandlerService = New System.Text.UTF8Encoding
        CharacterHandlerService.GetBytes(password, 0, password.Length, SecondKey, 0)
        SHA1CryptoService = New System.Security.Cryptography.SHA1CryptoServiceProvider

        SHA1HashData = SHA1CryptoService.ComputeHash(SecondKey)

        ReDim Key([Key_128bit] - 1)
        For i = 0 To [Key_128bit] - 1
            Key(i) = SHA1HashData(i Mod SHA1HashData.Length)
        Next i

        'Decrypt
        '*******

        DESProvider = New System.Security.Cryptography.TripleDESCryptoServiceProvider
        Algorithm = DESProvider.CreateDecryptor(Key, IVBytes)
        MStream = New System.IO.MemoryStream
        DecryptStreamWrite = New System.Security.Cryptography.CryptoStream(MStream, Algorithm, System.Security.Cryptography.CryptoStreamMode.Write)
        ' Writes EData.Length - 1 bytes, leaving out the extra trailing element that string
        ' Encrypt appends.
        DecryptStreamWrite.Write(EData, 0, EData.Length - 1)
        DecryptStreamWrite.FlushFinalBlock()
        MStream.Position = 0
        ' Unlike Encrypt, this array is sized exactly to the stream length, so no extra byte
        ' reaches GetString.
        ReDim ByteOutputArray(CInt(MStream.Length) - 1)
        MStream.Read(ByteOutputArray, 0, CInt(MStream.Length))
        DecryptStreamWrite.Close()
        MStream.Close()
        Return CharacterHandlerService.GetString(ByteOutputArray)
    End Function

    Public Shared Function Decrypt(ByVal ToDecode As Long) As Long
        Dim aCFrame As New Objects.CFrame

        ' The Long is appended as a 4-byte word, and that frame's bytes go through the byte-array
        ' cipher with code -1, the default. Encrypt below mirrors this.
        aCFrame.AppendWord(ToDecode, 4)
        aCFrame.SetFrame = Decrypt(aCFrame.GetByteArray, -1)
        Return aCFrame.FrameValue()
    End Function

    Public Shared Function Encrypt(ByVal ToEncode As Long) As Long
        Dim aCFrame As New Objects.CFrame

        aCFrame.AppendWord(ToEncode, 4)
        aCFrame.SetFrame = Encrypt(aCFrame.GetByteArray, -1)
        Return aCFrame.FrameValue()
    End Function

    Public Shared Function Decrypt(ByVal ToDecode As Byte(), Optional ByVal pCodeByte As Long = -1) As Byte()
        Dim CodeByte() As Byte
        Dim CodelessByte As Byte()
        Dim BitCount As Integer
        Dim Bit As Integer
        Dim Byte_Renamed As Integer
        Dim aCFrame As Objects.CFrame

        ' A negative pCodeByte selects the default code. Any other value becomes a 4-byte code
        ' through a CFrame word.
        If pCodeByte < 0 Then
            CodeByte = ConstCodeByte.Clone
        Else
            aCFrame = New Objects.CFrame
            aCFrame.AppendWord(pCodeByte, 4)
            CodeByte = aCFrame.GetByteArray.Clone
            aCFrame = Nothing
        End If

        BitCount = 8 * CodeByte.Length
        CodelessByte = ToDecode.Clone
        ' Runs BitCount + 1 rounds, 33 for a 4-byte code. Encrypt rotates its code left once per
        ' round, so its last round uses the code rotated 32 bits, which is the starting code
        ' again. Decrypt begins with that code and rotates right, walking Encrypt's codes in
        ' reverse.
        For Bit = 1 To BitCount + 1
            ' Undoes Encrypt's round in reverse order: first the data rotation, then per byte the
            ' XOR, the byte rotation and the inverse substitution.
            CodelessByte = LShiftThroughCarry(CodelessByte)
            For Byte_Renamed = 0 To ToDecode.Length - 1
                ' Only the first code-length bytes are XORed. Later bytes are just substituted and
                ' rotated, though the whole-array carry shifts move bits between them. An empty
                ' ToDecode makes LShiftThroughCarry throw.
                If Byte_Renamed <= CodeByte.GetUpperBound(0) Then
                    CodelessByte(Byte_Renamed) = CodeByte(Byte_Renamed) Xor CodelessByte(Byte_Renamed)
                End If
                '18/3/2005
                '(Bits have not necessarily rotated 6 times before hitting the non-linear transposition.)
                CodelessByte(Byte_Renamed) = CircularLShift(CodelessByte(Byte_Renamed))
                CodelessByte(Byte_Renamed) = CByte(NLTranspose(CodelessByte(Byte_Renamed), True))
            Next Byte_Renamed
            CodeByte = RShiftThroughCarry(CodeByte)
        Next Bit

        Decrypt = CodelessByte
    End Function

    Public Shared Function Encrypt(ByVal ToEncode As Byte(), Optional ByVal pCodeByte As Long = -1) As Byte()
        Dim CodeByte() As Byte
        Dim Codeless() As Byte
        Dim BitCount As Integer
        Dim Bit As Integer
        Dim Byte_Renamed As Integer
        Dim aCFrame As Objects.CFrame

        If pCodeByte < 0 Then
            CodeByte = ConstCodeByte.Clone
        Else
            aCFrame = New Objects.CFrame
            aCFrame.AppendWord(pCodeByte, 4)
            CodeByte = aCFrame.GetByteArray.Clone
            aCFrame = Nothing
        End If

        BitCount = 8 * CodeByte.Length
        Codeless = ToEncode.Clone
        ' Each round substitutes, rotates right and XORs each byte. It then rotates the code left
        ' and the data right by one bit across their whole arrays.
        For Bit = 1 To BitCount + 1
            For Byte_Renamed = 0 To ToEncode.Length - 1
                Codeless(Byte_Renamed) = CByte(NLTranspose(Codeless(Byte_Renamed), False))

                '18/3/2005
                '(Bits have not necessarily rotated 6 times before hitting the non-linear transposition.)
                Codeless(Byte_Renamed) = CircularRShift(Codeless(Byte_Renamed))

                If Byte_Renamed <= CodeByte.GetUpperBound(0) Then
                    Codeless(Byte_Renamed) = Codeless(Byte_Renamed) Xor CodeByte(Byte_Renamed)
                End If
            Next Byte_Renamed
            CodeByte = LShiftThroughCarry(CodeByte)
            Codeless = RShiftThroughCarry(Codeless)
        Next Bit
        Encrypt = Codeless
    End Function

    Public Shared Function Decrypt2(ByVal ToDecode As Byte(), Optional ByVal pCodeByte As Long = -1) As Byte()
        Dim CodeByte() As Byte
        Dim CodelessByte() As Byte
        Dim BitCount As Integer
        Dim Bit As Integer
        Dim Byte_Renamed As Integer
        Dim aCFrame As Objects.CFrame

        If pCodeByte < 0 Then
            CodeByte = ConstCodeByte.Clone
        Else
            aCFrame = New Objects.CFrame
            aCFrame.AppendWord(pCodeByte, 4)
            CodeByte = aCFrame.GetByteArray.Clone
            aCFrame = Nothing
        End If

        BitCount = 8 * CodeByte.Length
        CodelessByte = ToDecode.Clone
        ' Runs the same BitCount + 1 rounds as Decrypt, but rotates each byte left once before the
        ' XOR and once after it.
        For Bit = 0 To BitCount
            CodelessByte = LShiftThroughCarry(CodelessByte)
            For Byte_Renamed = 0 To ToDecode.Length - 1
                CodelessByte(Byte_Renamed) = CircularLShift(CodelessByte(Byte_Renamed))
                If Byte_Renamed <= CodeByte.GetUpperBound(0) Then
                    CodelessByte(Byte_Renamed) = CodeByte(Byte_Renamed) Xor CodelessByte(Byte_Renamed)
                End If
                CodelessByte(Byte_Renamed) = CircularLShift(CodelessByte(Byte_Renamed))
                CodelessByte(Byte_Renamed) = CByte(NLTranspose(CodelessByte(Byte_Renamed), True))
            Next Byte_Renamed
            CodeByte = RShiftThroughCarry(CodeByte)
        Next Bit

        Decrypt2 = CodelessByte
    End Function

    ''' <summary>
    ''' Rotates the whole array left by one bit, with element 0 as the most significant byte. Each
    ''' byte's top bit carries into the byte before it, and element 0's top bit wraps into the last
    ''' byte. The result is the same array object as pInput, changed in place.
    ''' </summary>
    Public Shared Function LShiftThroughCarry(ByVal pInput As Byte()) As Byte()
        Dim thisCarry As Integer
        Dim lastCarry As Integer
        Dim outArray As Byte() = pInput

        ' Element 0's top bit is read before the loop because element 0 is overwritten last.
        lastCarry = CInt(pInput(0) \ 128)

        For i As Integer = pInput.GetUpperBound(0) To pInput.GetLowerBound(0) Step -1
            thisCarry = CInt(pInput(i) \ 128)
            outArray(i) = CByte((pInput(i) * 2) - (thisCarry * 256) + lastCarry)
            lastCarry = thisCarry
        Next

        Return outArray
    End Function

    Public Shared Function RShiftThroughCarry(ByVal pInput As Byte()) As Byte()
        Dim thisCarry As Integer
        Dim lastCarry As Integer
        Dim outArray As Byte() = pInput

        ' The mirror of LShiftThroughCarry: each byte's low bit carries into the next byte's top
        ' bit, and the last byte's low bit wraps into element 0. pInput is rotated in place.
        lastCarry = pInput(pInput.GetUpperBound(0)) Mod 2

        For i As Integer = pInput.GetLowerBound(0) To pInput.GetUpperBound(0)
            thisCarry = pInput(i) Mod 2
            outArray(i) = CByte((pInput(i) \ 2) + (lastCarry * 128))
            lastCarry = thisCarry
        Next

        Return outArray
    End Function
End Class
