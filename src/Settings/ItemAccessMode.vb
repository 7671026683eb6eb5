Namespace Settings

  ''' <summary>
  ''' Режим доступа к блоку интерфейса.
  ''' </summary>
  Public Enum ItemAccessMode
    None = 0
    [ReadOnly] = 1
    ''' <summary>
    ''' Full (3) includes the ReadOnly bit (1); Default (-1) lies outside these bits.
    ''' </summary>
    Full = 3
    [Default] = -1
  End Enum

End Namespace
