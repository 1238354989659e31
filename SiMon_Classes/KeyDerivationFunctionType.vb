''' <summary>
''' Key derivation choices; Scrypt is value zero and thus the default.
''' </summary>
Public Enum KeyDerivationFunctionType
    Scrypt
    PBKDF2
    SCRYPT_DEPRECIATED
End Enum
