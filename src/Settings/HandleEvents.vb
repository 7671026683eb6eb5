' Three-valued event handling setting: False is 0, EditOnly is 1, True is 2.
Namespace Settings
  Public Enum HandleEvents
    [False] = 0
    EditOnly = 1
    [True] = 2
  End Enum
End Namespace
