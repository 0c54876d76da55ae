Namespace T4
End Namespace
