' Groups a byte buffer, an Int32 size and two Int32 arrays, with no behaviour.
Namespace TorreRio
Public Structure PWDReply
    Public data() As Byte
    Public dwSize As Int32
    Public Status() As Int32
    Public CheckChecksum() As Int32
End Structure
End Namespace
