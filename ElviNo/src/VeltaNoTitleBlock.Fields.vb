' Declares one private VeltaNoSheet field, _CashedParentSheet, on the title block.
Partial Public Class VeltaNoTitleBlock

    Private _CashedParentSheet As VeltaNoSheet

End Class
