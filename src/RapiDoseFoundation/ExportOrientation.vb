''' <summary>
''' Lists the export orientations: horizontal, vertical, or a mix of both.
''' </summary>
Public Enum ExportOrientation
    horizontal
    vertical
    mixed
End Enum
