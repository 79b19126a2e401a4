''' <summary>
''' The check that clControlValidator.ValidateValue applies to a control's value.
''' </summary>
Public Enum clControlValidatorType
    enNone = 0
    enNotEmpty
    enEMail
    enIBAN
    enGIIN
    enPhoneNumber
    enLEI
    enISIN
    enWKN
    enFSAK
    enBBK
    enRegExp
    enCustomScript
End Enum
