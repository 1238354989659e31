''' <summary>
''' Hash algorithm choices; SHA2_256 is value zero and thus the default.
''' </summary>
Public Enum HashingAlgorithmType
    SHA2_256
    SHA2_512
    MD5
    MD5_Modified
End Enum
