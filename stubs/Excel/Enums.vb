' Stand-in of Excel automation (Microsoft.Office.Interop.Excel): the enum constants the callers name,
' with the values of Excel's object model.

Namespace Microsoft.Office.Interop.Excel

    Public Enum Constants
        xlCenter = -4108
    End Enum

    Public Enum XlRowCol
        xlRows = 1
        xlColumns = 2
    End Enum

    Public Enum XlAxisGroup
        xlPrimary = 1
        xlSecondary = 2
    End Enum

    Public Enum XlAxisType
        xlCategory = 1
        xlValue = 2
    End Enum

    Public Enum XlDataLabelsType
        xlDataLabelsShowValue = 2
    End Enum

    Public Enum XlLegendPosition
        xlLegendPositionBottom = -4107
        xlLegendPositionCorner = 2
        xlLegendPositionLeft = -4131
        xlLegendPositionRight = -4152
        xlLegendPositionTop = -4160
    End Enum

End Namespace
