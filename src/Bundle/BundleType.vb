' Names the two bundle kinds: JavaScript is 0 and CSS is 1.
Namespace Bundle
  Public Enum BundleType
    JavaScript = 0
    CSS = 1
  End Enum
End Namespace
