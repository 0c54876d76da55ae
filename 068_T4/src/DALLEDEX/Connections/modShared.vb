' Creates the shared ConnectionThread instance that other code reaches through goThread.
Namespace T4.Connections
Module modShared
    Public goThread As New ConnectionThread
End Module
End Namespace
