''' <summary>
''' The features that service discovery lists, by var.
''' </summary>
Public Class XMPPFeatureList
    Inherits List(Of String)

    ''' <summary>
    ''' Adds sVar once; sName, sXEP and bOptional only describe it.
    ''' </summary>
    Public Function AddFeature(ByVal sVar As String, ByVal sName As String, ByVal sXEP As String, ByVal bOptional As Boolean) As Boolean
        If Contains(sVar) Then
            Return False
        End If
        Add(sVar)
        Return True
    End Function

    ''' <summary>
    ''' The feature elements of a disco#info answer.
    ''' </summary>
    Public Function ToXML() As String
        Return String.Concat(Me.Select(Function(sVar) "<feature" & XMPPStream.WriteXMLAttribute("var", sVar) & "/>"))
    End Function
End Class
