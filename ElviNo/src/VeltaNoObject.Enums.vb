Partial Public Class VeltaNoObject

    ''' <summary>
    ''' Whether an object accepts another as a child. Allowed is another name of Allow.
    ''' </summary>
    Public Enum AllowAsChildStatuses
        Allow
        Disallow
        Undefined
        Allowed = Allow
    End Enum

    ''' <summary>
    ''' The check box or radio button a grid row shows in front of its object. Each member other
    ''' than NoCheckBox has its own icon in the grid row header; the kernel's colour names are other
    ''' names of those.
    ''' </summary>
    Public Enum CheckBoxValues
        NoCheckBox = 0
        CheckedClicked
        CheckBox
        DirectCheckBoxValue_SkyBlue
        DirectCheckBoxValue_SunSet
        DirectCheckBoxValue_Exclude
        IndirectCheckBoxValue_Exclude
        RadioButtonUnchecked
        RadioButtonChecked_Green
        RadioButtonChecked_SunSet
        RadioButtonChecked_Blue
        DirectRadioButtonValue_Exclude
        DirectRadioButtonValue_Exclude_Blue
        None = NoCheckBox
        CheckBoxCheckedGreen = CheckedClicked
        CheckBoxUnchecked = CheckBox
        CheckBoxCheckedBlue = DirectCheckBoxValue_SkyBlue
        CheckBoxCheckedOrange = DirectCheckBoxValue_SunSet
        CheckBoxExcludeRed = DirectCheckBoxValue_Exclude
        CheckBoxExcludeBlue = IndirectCheckBoxValue_Exclude
        RadioButtonCheckedGreen = RadioButtonChecked_Green
        RadioButtonCheckedOrange = RadioButtonChecked_SunSet
        RadioButtonCheckedBlue = RadioButtonChecked_Blue
        RadioButtonExcludeRed = DirectRadioButtonValue_Exclude
        RadioButtonExcludeBlue = DirectRadioButtonValue_Exclude_Blue
    End Enum

End Class
