Partial Public Class VeltaNoTitleBlock

    ''' <summary>
    ''' Numbering of the title block coordinates (cstNumericalNumberingType, cstAlphabeticalNumberingType).
    ''' </summary>
    Public Enum NumberingTypes
        Numerical
        Alphabetical
    End Enum

    ''' <summary>
    ''' How rows and columns are laid out: by a fixed height/width or by a number of rows/columns.
    ''' </summary>
    Public Enum CoordinatesSeparationMethods
        FixedDimension
        ByNumber
    End Enum

    Public Enum CoordinatesNumberingScopes
        ForRows
        ForColumns
    End Enum

    Public Enum RowDisplayOrders
        Ascending
        Descending
    End Enum

    Public Enum ColumnDisplayOrders
        LeftToRight
        RightToLeft
    End Enum

    ''' <summary>
    ''' The sheet corner the title block is placed in ("Title block position" property).
    ''' </summary>
    Public Enum DefaultTitleBlockPositions
        LowerRight
        LowerLeft
        TopRight
        TopLeft
    End Enum

End Class
