''' <summary>
''' The attribute's value, or Nothing where the element or the attribute is missing, as VB's .@
''' axis gives it.
''' </summary>
Friend Module AttributeValue
    <Runtime.CompilerServices.Extension()>
    Friend Function AttributeValue(ByVal elements As IEnumerable(Of XElement), ByVal name As XName) As String
        Dim element As XElement = elements.FirstOrDefault()
        Return If(element Is Nothing, Nothing, element.AttributeValue(name))
    End Function

    <Runtime.CompilerServices.Extension()>
    Friend Function AttributeValue(ByVal element As XElement, ByVal name As XName) As String
        Dim attribute As XAttribute = element.Attribute(name)
        Return If(attribute Is Nothing, Nothing, attribute.Value)
    End Function
End Module
