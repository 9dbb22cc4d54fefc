''' <summary>
''' Bit-depth options: 8, 16, 24, and 32 bits.
''' </summary>
Public Enum BitDepths As Integer
    ''' <summary>
    ''' Values count list positions from 1, not bits, so Bit8 is 1.
    ''' </summary>
    Bit8 = 1
    Bit16 = 2
    Bit24 = 3
    Bit32 = 4
End Enum
