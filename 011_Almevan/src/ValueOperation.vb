''' <summary>
''' How a licence value combines with the value already held. Stored as one byte in the
''' licence's binary form (LicenseResponse writes it with BinaryWriter.Write and reads it with ReadByte).
''' </summary>
Public Enum ValueOperation As Byte
    [Set]
    Add
    Subtract
End Enum
