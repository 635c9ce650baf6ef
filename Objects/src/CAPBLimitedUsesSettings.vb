Option Explicit On 

''' <summary>
''' Packs the limited-use counter, the free-fall/structured flag and the anti-passback settings into
''' the single controller byte that Value returns.
''' </summary>
Public Class CAPBLimitedUsesSettings

    Private _LUCounter As Integer            '3 bits, 0-7 (1-8 actual)
    Private _FreeFallStructured As Boolean     '1 = Free-Fall, 0 = Structured
    Private _APBInOut As Boolean           '0 = In/Unload, 1 = Do Not
    Private _APBZone As Byte           '3 bits, 0-7

    Private _APBEnabled As Byte       '0 = Disabled = 0, Enabled = FF (255)

    ''' <summary>
    ''' _APBEnabled stays 0 here, so Value leaves out the anti-passback direction and zone.
    ''' </summary>
    Public Sub New()
        _LUCounter = 0
        _FreeFallStructured = False
        _APBInOut = False
        _APBZone = 0
    End Sub
    Public Sub New(ByVal LUCounter As Byte, ByVal FreefallStructured As Char, ByVal APBInOut As Char, ByVal HeadAPBZone As Byte, ByVal APBEnabled As Boolean)
        _LUCounter = LUCounter
        ' A character other than F or S leaves the flag False. Likewise, anything but I, U, D or O
        ' leaves _APBInOut False.
        Select Case Char.ToUpper(FreefallStructured)
            Case "F"c
                _FreeFallStructured = True
            Case "S"c
                _FreeFallStructured = False
        End Select

        Select Case Char.ToUpper(APBInOut)
            Case "I"c, "U"c
                _APBInOut = False
            Case "D"c, "O"c
                _APBInOut = True
        End Select

        ' True converts to 255 in a Byte and False to 0.
        _APBEnabled = APBEnabled
        _APBZone = HeadAPBZone
    End Sub
    Public ReadOnly Property Value() As Byte
        Get
            'TX 8 bits

            Dim RetVal As Byte = Bytes.SetBits(CByte(7), CByte(_LUCounter), 3) '3 bits,000x - XXXx where 501 = 110. In this case use 111 (7)
            'Freefall or Structured access
            RetVal = RetVal Or Bytes.SetBits(4, _FreeFallStructured)

            ' Any nonzero value counts as enabled.
            If _APBEnabled <> 0 Then 'Antipassback enabled. Not time barring, anti passback!
                'APB In/Out
                RetVal = RetVal Or Bytes.SetBits(3, _APBInOut)

                'Zones
                RetVal = RetVal Or Bytes.SetBits(2, _APBZone, 3)
            Else
                'Drop antipassback setting: leave out the zone
                RetVal = RetVal Or Bytes.SetBits(3, CByte(0), 4)
            End If

            Return RetVal
        End Get
    End Property
End Class
