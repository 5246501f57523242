' Enumerates four trim options; None is zero, the default value.
Imports System.Xml.Serialization

Namespace Services.Filtering
    Public Enum TrimType
        None
        Trim
        TrimStart
        TrimEnd
    End Enum
End Namespace
