Option Strict On

''' <summary>
''' String-keyed string map with no members of its own beyond Dictionary's.
''' </summary>
Public Class XMPPUserPropertiesCollection
 Inherits Dictionary(Of String, String)

End Class

Public Class XMPPUserCollection
 Inherits Dictionary(Of String, XMPPUser)

End Class
