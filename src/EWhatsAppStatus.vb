''' <summary>
''' Connection states of a WhatsApp session as reported by the API.
''' </summary>
Public Enum EWhatsAppStatus
    CLOSED = 0
    CONNECTED = 1
    STARTING = 10
    QRCODE = 11
End Enum
