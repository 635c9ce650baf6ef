Imports Objects

''' <summary>
''' Events raised for received data; CTestCommPort listens for NewDataAvailable.
''' </summary>
Public Interface IApplicationLayer

    'Events returning stateless data to whoever desires one.
    Event NewDataAvailable(ByVal Command As CCommandFrame)

    Event BusAnalyserData(ByVal RecipientHeadAddress As Byte, ByVal TransmitterHeadAddress As Byte, ByVal PayLoad() As Byte)


End Interface
