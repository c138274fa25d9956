Imports System.Xml

Namespace Utils
    ''' <summary>
    ''' Xml<br/>
    ''' Several xml related operations
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class Xml

        Friend Shared Function GetInnerText(ByVal node As System.Xml.XmlNode) As String
            Dim res As String = String.Empty
            If node IsNot Nothing Then res = node.InnerText
            Return res
        End Function

        ''' <summary>
        ''' Trying to retrieve:
        '''     xmlDocument.DocumentElement.SelectSingleNode(path);
        ''' or if notfound, add every node found to xmlDocument.DocumentElement while that path exists
        ''' </summary>
        ''' <param name="xmlDocument">The root node to look for children one by one</param>
        ''' <param name="path">Path in the following format sPath1/sPath2/ ...</param>
        ''' <returns>Node found or created</returns>
        ''' <remarks>If nothing found, the path is added</remarks>
        Friend Shared Function GetOrCreateNode(ByVal xmlDocument As System.Xml.XmlDocument, _
                                                       ByVal path As String) As System.Xml.XmlNode
            Dim nodes() As String = path.Split(New String() {StringResources.DecodeString(1342547551)}, StringSplitOptions.RemoveEmptyEntries)
            ' Try to find this node; we will create the first missing node:
            Dim xmlNode As System.Xml.XmlNode = xmlDocument.DocumentElement
            For Each sNode As String In nodes
                Dim xmlNewNode As System.Xml.XmlNode = xmlNode.SelectSingleNode(sNode)
                If xmlNewNode Is Nothing Then
                    Dim xmlElement As System.Xml.XmlElement = xmlDocument.CreateElement(sNode)
                    xmlNewNode = xmlNode.AppendChild(xmlElement)
                End If
                xmlNode = xmlNewNode
            Next
            Return xmlNode
        End Function

        ''' <summary>
        ''' Create child element of xmlParentNode and append it to xmlParentNode
        ''' </summary>
        ''' <param name="xmlParentNode">Parent node to append to</param>
        ''' <returns>Created child node instance</returns>
        Friend Shared Function AppendElement(ByVal xmlDocument As System.Xml.XmlDocument, ByVal xmlParentNode As System.Xml.XmlNode, _
                                                          ByVal sChildName As String, ByVal oValue As String) As System.Xml.XmlElement
            Dim xmlNode As XmlElement = xmlDocument.CreateElement(sChildName)
            xmlParentNode.AppendChild(xmlNode)
            If oValue IsNot Nothing AndAlso oValue.Trim.Length > 0 Then
                xmlNode.InnerText = oValue
            End If
            Return xmlNode
        End Function

        ''' <summary>
        ''' Adds an attribute to an xml node
        ''' </summary>
        ''' <param name="xmlNode">Xml node</param>
        ''' <param name="sAttribute">Attribute name</param>
        ''' <param name="sValue">Attribute value</param>
        Friend Shared Sub AppendAttribute(ByVal xmlDocument As System.Xml.XmlDocument, ByVal xmlNode As System.Xml.XmlNode, _
                                                      ByVal sAttribute As String, ByVal sValue As String)
            Dim xmlAttr As System.Xml.XmlAttribute = xmlDocument.CreateAttribute(sAttribute)
            xmlAttr.Value = sValue
            xmlNode.Attributes.Append(xmlAttr)
        End Sub

    End Class
End Namespace
