''' <summary>
''' One validation key with type, name, two integer source values, a ForHash flag and a settable
''' Object value.
''' </summary>
Public Interface IValidationKey
    ''' <summary>
    ''' Members take implicit values from 0: ktHardware is 0, ktMessage is 10 between ktUserDef4 and
    ''' ktUserDef6, ktNone is 15 and ktDongle is 16.
    ''' </summary>
    Enum EKeyType
        ktHardware
        ktOther
        ktUser
        ktApplication
        ktSoftware
        ktUserDef0
        ktUserDef1
        ktUserDef2
        ktUserDef3
        ktUserDef4
        ktMessage
        ktUserDef6
        ktUserDef7
        ktUserDef8
        ktUserDef9
        ktNone
        ktDongle
    End Enum
    ReadOnly Property ForHash As Boolean
    ReadOnly Property KeyType As EKeyType
    ReadOnly Property Name As String
    ReadOnly Property Source As Integer
    Property Value As Object
    ReadOnly Property KeySource As Integer
End Interface
