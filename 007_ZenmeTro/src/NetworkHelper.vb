''' <summary>
''' Bit flags selecting connectivity checks, combinable with Or; Everything is -1, which sets every
''' bit.
''' </summary>
<Flags()>
Public Enum InternetConnectionCheckOptions
    [uint] = 0
    None = 0
    WebGoogle = 1
    WebZenbetra = 2
    WebGoogleUK = 4
    PingGoogleA = 8
    PingGoogleB = 16
    ZenbetraAPI = 32
    Reserved2 = 64
    Everything = -1
End Enum

Public Enum InternetConnectionState
    Connected
    Disconnected
End Enum
