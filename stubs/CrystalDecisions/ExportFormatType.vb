' Stand-in for the report engine's export formats (CrystalDecisions.Shared): only the one 005_Online uses.
Namespace CrystalDecisions.Shared
    Public Enum ExportFormatType
        PortableDocFormat
    End Enum
End Namespace
