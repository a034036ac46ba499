''' <summary>
''' Values must match the Windows TBPFLAG codes, because they are passed unchanged to
''' SetProgressState.
''' </summary>
Public Enum TaskbarState
    '''<summary>No progress is displayed.</summary>
    NoProgress = 0
    '''<summary>The progress is indeterminate (marquee).</summary>
    Indeterminate = 1
    '''<summary>Normal progress is displayed.</summary>
    Normal = 2
    '''<summary>An error occurred (red).</summary>
    [Error] = 4
    '''<summary>The operation is paused (yellow).</summary>
    Paused = 8
End Enum
