Namespace IXLAREN.Messaging
''' <summary>
''' The SMS services SMS can send through: officeCore by the SOAP service smsCenter, cardBoardFish
''' by the HTTP gateway.
''' </summary>
Public Enum provider
    officeCore
    cardBoardFish
End Enum
End Namespace
