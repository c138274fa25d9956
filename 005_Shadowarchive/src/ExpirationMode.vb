''' <summary>
''' Chooses how an expiration date is compared, or whether it is ignored.
''' </summary>
Public Enum ExpirationMode
    ExpiredIgnore
    ExpiredAfter
    ExpiredBefore
    ExpiredAt
End Enum
