' Severity levels are numbered upward from Fatal at 0 to Junk at 6.
Namespace TorviNex
Public Enum Level
  Fatal
  [Error]
  Audit
  Warning
  Messages
  Noise
  Junk
End Enum

End Namespace
