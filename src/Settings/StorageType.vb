' Storage kinds, with Unknown as the zero default, then SqlCe and Memory.
Namespace Settings

  Public Enum StorageType
    Unknown = 0
    SqlCe = 1
    Memory = 2
  End Enum

End Namespace
