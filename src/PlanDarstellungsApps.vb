''' <summary>
''' Five values, Annotation through SymbolRepresentation, numbered 0 to 4 by default.
''' </summary>
Public Enum PlanDarstellungsApps
    Annotation
    Color
    LayerSettings
    DataHighlight
    SymbolRepresentation
End Enum
