' Added for the build: messages call XMLUtil as Messages.XMLUtil; the class is T4.XMLUtil (045/075).
' This name reaches the same shared members.
Public NotInheritable Class XMLUtil
    Inherits Global.T4.XMLUtil
End Class
