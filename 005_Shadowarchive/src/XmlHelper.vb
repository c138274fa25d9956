' Small helpers for reading and building an XmlDocument: inner-text reads that tolerate a missing
' node, find-or-create of nested elements by path, and appending child elements and attributes
' created from the given document.
Imports System.Xml

Public NotInheritable Class XmlHelper

    ''' <summary>
    ''' A Nothing node gives an empty string instead of an exception.
    ''' </summary>
    Friend Shared Function GetInnerText(ByVal node As XmlNode) As String
        Dim text As String = String.Empty
        If node IsNot Nothing Then
            text = node.InnerText
        End If
        Return text
    End Function

    ''' <summary>
    ''' Walks down from the root, using each separator-delimited segment both as a relative XPath
    ''' query and as the name of the element created when the query finds nothing, so segments must
    ''' be plain element names. An empty path returns the root element itself.
    ''' </summary>
    Friend Shared Function SelectOrCreateNode(ByVal doc As XmlDocument, ByVal path As String) As XmlNode
        Dim parts As String() = path.Split(New String() {StringTable.GetString(1423678588)}, StringSplitOptions.RemoveEmptyEntries)
        Dim current As XmlNode = doc.DocumentElement
        For Each part As String In parts
            Dim child As XmlNode = current.SelectSingleNode(part)
            If child Is Nothing Then
                Dim element As XmlElement = doc.CreateElement(part)
                child = current.AppendChild(element)
            End If
            current = child
        Next
        Return current
    End Function

    ''' <summary>
    ''' Null or whitespace-only values leave the new element empty.
    ''' </summary>
    Friend Shared Function AppendElement(ByVal doc As XmlDocument, ByVal parent As XmlNode, ByVal name As String, ByVal value As String) As XmlElement
        Dim element As XmlElement = doc.CreateElement(name)
        parent.AppendChild(element)
        If value IsNot Nothing AndAlso value.Trim().Length > 0 Then
            element.InnerText = value
        End If
        Return element
    End Function

    Friend Shared Sub AppendAttribute(ByVal doc As XmlDocument, ByVal node As XmlNode, ByVal name As String, ByVal value As String)
        Dim attribute As XmlAttribute = doc.CreateAttribute(name)
        attribute.Value = value
        node.Attributes.Append(attribute)
    End Sub

End Class
