' Three visual button states: Normal 0, Down 1 and Over 2.
Namespace T4
    Public Enum ButtonState
        Normal
        Down
        Over
    End Enum
End Namespace
