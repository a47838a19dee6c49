' Mirrors the Windows shell thumbnail alpha types as unsigned 32-bit values: 0 unknown, 1 RGB, 2
' ARGB.
Imports System.Runtime.InteropServices

Namespace explorer
<ComVisible(False)> _
Public Enum AlphaType As UInt32
    WTSAT_UNKNOWN
    WTSAT_RGB
    WTSAT_ARGB
End Enum
End Namespace
