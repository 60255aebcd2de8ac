''' <summary>
''' What the handout's header or footer shows: nothing, a text, or the template.
''' </summary>
Public Enum HandoutOptionType
    None = 0
    Text
    Template
End Enum

''' <summary>
''' Which articles of the source module the handout takes: all, or those of the selected categories.
''' </summary>
Public Enum HandoutFilterType
    All
    Specific
End Enum
