''' <summary>
''' Kind of the message Explorer hands to the host's status bar through its Informacja event.
''' </summary>
Public Enum BarInfoTypes
    Success
    Fails
    Warning
    Working
    Progress
End Enum
