' AES modes for password-based encryption; AES_CBC is zero, the default value.
Option Strict On
Option Explicit On

Public Enum PasswordBasedEncryptionType
    AES_CBC
    AES_CCM
End Enum
