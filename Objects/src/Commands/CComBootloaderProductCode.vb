' Holds three bootloader commands: an update of the three-character product code, the device's
' serial-number reply and its product-code reply. Each parses a received frame by copying the
' bytes after frame offset 0 into payload items, then reads its values back from those items by
' index. When built for sending, the update pushes one byte per character, the serial number one
' four-byte item and the product-code reply one three-byte item.
Namespace Commands

    <Serializable()> Public Class CComBootloaderUpdateProductCode
        Inherits CComBootloaderParent

        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            PushPayLoad(FrameBytes.GetByteArray(CommandInformation.ciProductCode, -1)) 'all in one item 3 bytes, LSB->MSB
        End Sub

        Public Sub New(ByVal ProductCode As String)
            MyBase.New()

            ' Reads characters 0 to 2 only, so "ABC" pushes 65, 66 and 67 as three one-byte items.
            ' Any further characters are ignored, and a string shorter than three characters makes
            ' Substring throw.
            For l1 As Integer = 0 To 2
                PushPayLoad(Asc(ProductCode.Substring(l1, 1)), 1) 'its char by char LSB->MSB
            Next
        End Sub

        Public ReadOnly Property ProductCode() As Integer
            Get
                ' On a parsed frame, item 0 is the whole received code.
                Return CType(_Payload(0).FrameValue, Integer)
            End Get
        End Property

#Region " Private members "

        Private Sub New()
            'nonexist
        End Sub

        Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
            Get
                Return CCommandFrame.CommandBytes.cbBootloaderUpdateProductCode
            End Get
        End Property

        Private Enum CommandInformation
            ciProductCode = 1
        End Enum

#End Region

    End Class

    <Serializable()> Public Class CComBootloaderReplySerialNumber
        Inherits CComBootloaderParent

        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            ' The whole serial number from offset 1 is one item, read back as item 0.
            PushPayLoad(FrameBytes.GetByteArray(CommandInformation.ciSerialNumberStart, -1))
        End Sub

        ''' <summary>
        ''' Updates our current serial number
        ''' </summary>
        ''' <param name="SerialNumber"></param>
        ''' <remarks>"Retains, revision number LSB condition"</remarks>
        Public Sub New(ByVal SerialNumber As Long)
            MyBase.New()
            ' Pushed as a single four-byte item.
            PushPayLoad(SerialNumber, 4)
        End Sub

        Public ReadOnly Property SerialNumber() As Long
            Get
                Return CType(_Payload(CommandInformation.ciSerialNumber).FrameValue, Long)
            End Get
        End Property

#Region " Private Members "

        Private Sub New()
            'non existant
        End Sub

        Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
            Get
                Return CCommandFrame.CommandBytes.cbBootloaderReplySerialNumber
            End Get
        End Property

        Private Enum CommandInformation
            ciSerialNumber = 0
            ciSerialNumberStart = 1
        End Enum

#End Region

    End Class

    <Serializable()> Public Class CComBootloaderReplyProductCode
        Inherits CComBootloaderParent

        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            ' Each character of the code is its own item: offsets 1, 2 and 3 become items 0, 1 and
            ' 2.
            PushPayLoad(FrameBytes.GetByteArray(CommandInformation.ciProduct1Start, 1))
            PushPayLoad(FrameBytes.GetByteArray(CommandInformation.ciProduct2Start, 1))
            PushPayLoad(FrameBytes.GetByteArray(CommandInformation.ciProduct3Start, -1))
        End Sub

        Public Sub New(ByVal ProductCode As Integer)
            MyBase.New()
            ' Pushed as one three-byte item rather than as three one-byte items.
            PushPayLoad(CLng(ProductCode), 3)
        End Sub

#Region " Public members "

        ''' <summary>
        ''' Product code built from the three payload characters
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ProductCode() As String
            Get
                ' Each item is turned back into a character and the characters are joined in item
                ' order, so 65, 66 and 67 give "ABC".
                Return Chr(CType(_Payload(CommandInformation.ciProduct1Code).FrameValue, Integer)) & _
                Chr(CType(_Payload(CommandInformation.ciProduct2Code).FrameValue, Integer)) & _
                Chr(CType(_Payload(CommandInformation.ciProduct3Code).FrameValue, Integer))
            End Get
        End Property

#End Region

#Region " Private members "

        Private Sub New()
            'also a nonexist
        End Sub

        Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
            Get
                Return CCommandFrame.CommandBytes.cbBootloaderReplyProductCode
            End Get
        End Property

        ''' <summary>
        ''' The *Code names are payload indices; the *Start names are frame offsets one higher.
        ''' </summary>
        Private Enum CommandInformation
            ciProduct1Code = 0
            ciProduct2Code = 1
            ciProduct3Code = 2
            ciProduct1Start = 1
            ciProduct2Start = 2
            ciProduct3Start = 3
        End Enum

#End Region

    End Class

End Namespace
