''' <summary>
''' Kind of value a custom agent monitor reports in SNMPMonitorConfiguration.DataType: a number,
''' a text, or both.
''' </summary>
Public Enum mDatatype
    Val = 0
    Txt = 1
    ValTxt = 2
End Enum
