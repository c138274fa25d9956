Imports System.Xml

''' <summary>
''' Holds a page layout with its items and reads and writes it as XML
''' </summary>
Partial Public NotInheritable Class PageLayout
    Private _Name As String
    Private mItems As List(Of LayoutItem)
    Private _Title As String
    Private _Comment As String
    Private mActive As Boolean
    Private mIndex As Integer
    ''' <summary>
    ''' Creates a new PageLayout structure 
    ''' </summary>
    Sub New(rDescription As String)
        ' A new layout is active and has Index 0. Title and Comment stay Nothing until set.
        mItems = New List(Of LayoutItem)
        _Name = rDescription
        IsActive(True)
    End Sub
    ''' <summary>Allows a PageLayout Structure to be created and not initialized</summary>
    Sub New()
        Me.New(String.Empty)
    End Sub
    Public Function IsActive() As Boolean
        Return mActive
    End Function

    Public Sub IsActive(Active As Boolean)
        mActive = Active
    End Sub

    Public Function Index() As Integer
        Return mIndex
    End Function

    Public Sub Index(value As Integer)
        mIndex = value
    End Sub

    Public Function Title() As String
        Return _Title
    End Function

    Public Sub Title(value As String)
        _Title = value
    End Sub

    Public Function Comment() As String
        Return _Comment
    End Function

    Public Sub Comment(value As String)
        _Comment = value
    End Sub

    Public Function Name() As String
        Return _Name
    End Function

    Public Sub Name(value As String)
        _Name = value
    End Sub

    ''' <summary>
    ''' A List(Of LayoutItem) that allows iterating through the list
    ''' </summary>
    Public Function Items() As List(Of LayoutItem)
        Return mItems
    End Function

    ''' <summary>
    ''' Used to load values from an XML node into a PageLayout structure 
    ''' </summary>
    Friend Shared Function FromXml(itmNode As Xml.XmlNode) As PageLayout
        ' Any missing node or attribute, or a non-numeric number, raises an exception that is
        ' logged and makes this return Nothing, so callers must check for Nothing.
        AppContext.Log.LogMessage(2, "Enter CreateFromXmlNode")
        Try
            Dim mLayout As New PageLayout()
            ' The cid value is not kept, but it must be present and numeric for the layout to
            ' load.
            Dim ctlTemp As Integer = Convert.ToInt32(itmNode.Attributes("cid").Value)
            mLayout.Name(itmNode.SelectSingleNode("Description").InnerText)
            Dim Temp As String = itmNode.SelectSingleNode("Reserved").InnerText
            With mLayout
                Dim idx As Integer = .Index()
                ' TryParse sets idx to 0 when Reserved is not a whole number, so the starting
                ' value passed in has no effect.
                Integer.TryParse(Temp, idx)
                .Index(idx)
            End With
            ' Only the exact text "True" counts; WriteXml writes "True" or "False".
            mLayout.IsActive(itmNode.SelectSingleNode(StringTable.GetString(1423603332)).InnerText.Equals("True"))
            mLayout.Title(itmNode.SelectSingleNode(StringTable.GetString(1423603310)).InnerText)
            mLayout.Comment(itmNode.SelectSingleNode(StringTable.GetString(1423603282)).InnerText)
            Dim FormatsNode As Xml.XmlNode = itmNode.SelectSingleNode("Formats")
            ' Items are added in document order. Their cid attributes must be numeric but do not
            ' affect the order.
            For Each FrmtNode As Xml.XmlNode In FormatsNode.ChildNodes
                Dim cidTemp As Integer = Convert.ToInt32(FrmtNode.Attributes("cid").Value)            ' Read item Id
                ' CType to an enum accepts any integer, so values outside ItemKind or
                ' ItemAlignment load without error.
                mLayout.Items().Add(New LayoutItem( _
                    CType(Convert.ToInt32(FrmtNode.SelectSingleNode("FormatType").InnerText), LayoutItem.ItemKind), _
                    CType(Convert.ToInt32(FrmtNode.SelectSingleNode("FormatId").InnerText), LayoutItem.ItemAlignment), _
                    FrmtNode.SelectSingleNode("Data").InnerText, _
                    FrmtNode.SelectSingleNode("Exportable").InnerText.Equals("True")))
            Next
            AppContext.Log.LogMessage(2, "Format: {0}", mLayout.Name())
            AppContext.Log.LogMessage(2, "Package contains {0} Formats", mLayout.Items().Count)
            Return mLayout
        Catch ex As Exception
            AppContext.Log.LogMessage(1, "CreateFromXmlNode Threw Exception: {0}", ex.ToString)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Used to add values from a PageLayout to an XML document  
    ''' </summary>
    ''' <param name="rsPackageDoc">The XML document that the PageLayout is being appended to </param>
    ''' <param name="rsPackageRoot">The XMLNode that contains the master node for the PageLayout</param>
    ''' <param name="sCntr">The current entry number for the PageLayout being appended(Allows multiple layouts To be appended To a single XML document)</param>
    Public Function WriteXml(rsPackageDoc As Xml.XmlDocument, rsPackageRoot As Xml.XmlNode, sCntr As Integer) As Xml.XmlNode
        Try

            Dim FormatNode As Xml.XmlNode = rsPackageDoc.CreateElement("RSPackage")            ' Create the node object
            ' sCntr becomes the layout's cid, which FromXml checks but does not keep.
            XmlHelper.AppendAttribute(rsPackageDoc, FormatNode, "cid", sCntr.ToString)            ' Add the attribute to the XmlNode
            ' The node is attached here and again below. AppendChild on a node already in the tree
            ' moves it, so it ends as one child at the end of rsPackageRoot. If a later step
            ' throws, the partly filled node stays in the document while Nothing is returned.
            rsPackageRoot.AppendChild(FormatNode)                                               ' Add node to Parent
            XmlHelper.AppendElement(rsPackageDoc, FormatNode, "Description", _Name)        ' Add the description node data
            Dim boolValue As String = "True"               ' Store the active flag
            If Not IsActive() Then boolValue = "False"
            XmlHelper.AppendElement(rsPackageDoc, FormatNode, "Reserved", Index().ToString)
            XmlHelper.AppendElement(rsPackageDoc, FormatNode, StringTable.GetString(1423603332), boolValue)
            Dim InfoNode As Xml.XmlNode = rsPackageDoc.CreateElement(StringTable.GetString(1423603079))
            XmlHelper.AppendElement(rsPackageDoc, InfoNode, StringTable.GetString(1423651418), _Title)
            XmlHelper.AppendElement(rsPackageDoc, InfoNode, StringTable.GetString(1423603062), _Comment)
            FormatNode.AppendChild(InfoNode)
            ' Save the items data
            Dim FiltersNode As Xml.XmlNode = rsPackageDoc.CreateElement("Formats")   ' Create the node
            For nCntr As Integer = 0 To mItems.Count - 1                      ' Iterate through the list
                Dim childNode As Xml.XmlNode = rsPackageDoc.CreateElement("Format")  ' Create child node
                ' The item cid is the list position and is rewritten on every save.
                XmlHelper.AppendAttribute(rsPackageDoc, childNode, "cid", nCntr.ToString)          ' Add the item cid attribute
                Dim ValueBit As String = "False"
                If mItems(nCntr).IsExportable() Then ValueBit = "True"
                XmlHelper.AppendElement(rsPackageDoc, childNode, "FormatType", Convert.ToInt32(mItems(nCntr).GetKind()).ToString)
                XmlHelper.AppendElement(rsPackageDoc, childNode, "FormatId", Convert.ToInt32(mItems(nCntr).GetAlignment()).ToString)
                XmlHelper.AppendElement(rsPackageDoc, childNode, "Exportable", ValueBit)
                XmlHelper.AppendElement(rsPackageDoc, childNode, "Data", mItems(nCntr).GetData())
                FiltersNode.AppendChild(childNode)                              ' add the node to the parent
            Next
            FormatNode.AppendChild(FiltersNode)
            rsPackageRoot.AppendChild(FormatNode)                       ' Add the node to the root node
            Return FormatNode
        Catch ex As Exception
            AppContext.Log.LogMessage(1, "rsPackage.ToXML threwException {0}", ex.ToString)
        End Try
        Return Nothing
    End Function

    Public Overrides Function ToString() As String
        Return _Name
    End Function

    Partial Public NotInheritable Class LayoutItem
        Private byd As ItemAlignment
        Private bye As ItemKind
        Private byf As String
        Private byg As Boolean

        Public Sub New()
            ' The defaults are kind 2, alignment 2, empty data and not exportable.
            Me.New(CType(2, ItemKind), CType(2, ItemAlignment), String.Empty, False)
        End Sub

        Public Sub New(kind As ItemKind, alignment As ItemAlignment, data As String, exportable As Boolean)
            SetAlignment(alignment)
            SetKind(kind)
            SetData(data)
            SetExportable(exportable)
        End Sub
    End Class
End Class
