''' <summary>
''' Values are fixed and 4 is unused, so they are not a contiguous count.
''' </summary>
Public Enum OptionTabs
    General = 0
    Encodings = 1
    Plugins = 2
    Conversion = 3
    Batch = 5
End Enum
