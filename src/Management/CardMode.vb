' Card display mode stored in a byte: cmFull is 0, cmLite is 1.
Namespace Management
Public Enum CardMode As Byte
  cmFull = 0
  cmLite = 1
End Enum
End Namespace
