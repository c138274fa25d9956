' Keeps settings records in an XML document tied to one file, with a dirty flag that tells whether
' the in-memory document differs from what was last written. The constructor loads the file or
' starts a fresh document and makes sure a root element exists. The Upsert, Update, Remove and
' Delete methods edit nodes and set the flag, and Save writes the file and then hides it. Entries
' are found by id through FindEntryNode, which throws when the id is missing, so HasEntry is the
' check to use first.
Imports System.Xml

Public NotInheritable Class XmlSettingsFile
    Private m_xmlStore As System.Xml.XmlDocument
    Private m_filename As String
    Private m_needsUpgrade As Boolean = False
    Private m_log As TelvoTra.Utils.Log = Shadowarchive.Main.m_log

    Friend Sub New(ByVal filename As String)
        m_filename = filename
        m_xmlStore = New XmlDocument
        'attempt to load document
        If IO.File.Exists(filename) Then
            'file exists
            Try
                Using tr As New System.Xml.XmlTextReader(New IO.FileStream(filename, IO.FileMode.Open))
                    ' With no resolver, external references in the file are not fetched while
                    ' loading.
                    tr.XmlResolver = Nothing
                    m_xmlStore.Load(tr)
                End Using
                m_needsUpgrade = False
            Catch exc As Exception
                m_log.LogMessage(1, _
                        StringTable.GetString(1423647351), _
                        filename, exc.Message)
                ' An unreadable file is logged and a declaration is appended. The flag is set so
                ' the next Save overwrites the file.
                Dim nroot As XmlNode = m_xmlStore.CreateNode(XmlNodeType.XmlDeclaration, Nothing, Nothing)
                Dim xdec As XmlDeclaration = DirectCast(nroot, XmlDeclaration)
                xdec.Encoding = StringTable.GetString(1423651855)
                m_xmlStore.AppendChild(xdec)
                m_needsUpgrade = True
            End Try
        Else
            'or create a declaration
            Dim nroot As XmlNode = m_xmlStore.CreateNode(XmlNodeType.XmlDeclaration, Nothing, Nothing)
            Dim xdec As XmlDeclaration = DirectCast(nroot, XmlDeclaration)
            xdec.Encoding = StringTable.GetString(1423651855)
            m_xmlStore.AppendChild(xdec)
            m_needsUpgrade = True
        End If
        'check default root node
        Dim defroot As XmlNode = m_xmlStore.SelectSingleNode(StringTable.GetString(1423647302))
        If defroot Is Nothing Then
            defroot = m_xmlStore.CreateElement(StringTable.GetString(1423647281))
            m_xmlStore.AppendChild(defroot)
            m_needsUpgrade = True
        End If
    End Sub

    Public Function IsDirty() As Boolean
        ' True after any edit, or when the file was missing, unreadable or lacked the root. After
        ' construction, only a successful Save clears it.
        Return m_needsUpgrade
    End Function

    'update
    ''' <summary>
    ''' Finally a save
    ''' </summary>
    Friend Sub Save()
        ' Attributes are reset first because the previous Save left the file hidden, which can
        ' block overwriting it.
        If IO.File.Exists(m_filename) Then
            IO.File.SetAttributes(m_filename, IO.FileAttributes.Normal)
        End If
        Try
            m_xmlStore.Save(m_filename)
            m_needsUpgrade = False
        Catch exc As IO.IOException
            ' Only IOException is caught; any other error from Save propagates before the file is
            ' hidden again.
            m_log.LogMessage(1, _
                    StringTable.GetString(1423647267), m_filename)
        End Try
        'hide the file
        Try
            ' Hiding replaces all other attributes and is tried even when the write failed.
            IO.File.SetAttributes(m_filename, IO.FileAttributes.Hidden)
        Catch exc As IO.IOException
            m_log.LogMessage(1, _
              StringTable.GetString(1423647247), m_filename)
        End Try
        ' Cleared only when the write succeeded. A failed write leaves the flag set.
    End Sub

    'accessors
    ''' <summary>
    ''' Add new entry in the collection, delete if already existing
    ''' </summary>
    ''' <param name="aset">entry to be stored</param>
    Friend Sub UpsertEntry(ByVal aset As FileRecord)
        ' The flag is set before any lookup, so it stays set even if a later step throws. Only the
        ' first node with the same id is removed, and the rebuilt element is appended under the
        ' root, so a replaced entry moves to the end.
        m_needsUpgrade = True
        'delete first entry of same id
        Dim defroot As XmlNode = m_xmlStore.SelectSingleNode( _
                StringTable.GetString(1423647195) & aset.Id.ToString & StringTable.GetString(1423647180))
        If Not defroot Is Nothing Then
            defroot.ParentNode.RemoveChild(defroot)
            m_log.LogMessage(1, _
                    StringTable.GetString(1423647173), _
                    aset.Id, aset.Desc)
        End If
        'add new one
        defroot = m_xmlStore.CreateElement(StringTable.GetString(1423647125))
        WriteAttribute(defroot, StringTable.GetString(1423652203), aset.Id.ToString)
        WriteAttribute(defroot, StringTable.GetString(1423651418), aset.Desc)
        WriteAttribute(defroot, StringTable.GetString(1423651409), aset.IdentNo)
        ' The destination child element exists only when UseFsDest is set.
        If aset.UseFsDest Then
            WriteElement(defroot, StringTable.GetString(1423652119), aset.FsDest)
        End If
        m_xmlStore.SelectSingleNode(StringTable.GetString(1423647302)).AppendChild(defroot)
    End Sub

    Friend Sub RemoveChildEntry(ByVal id As Integer, ByVal childId As Integer)
        m_needsUpgrade = True
        ' FindEntryNode throws if the entry is missing, and a missing child throws too; in both
        ' cases the dirty flag is already set.
        Dim defroot As XmlNode = FindEntryNode(id)
        Dim n As XmlNode = defroot.SelectSingleNode( _
                StringTable.GetString(1423647110) & childId.ToString & StringTable.GetString(1423647180))
        If n Is Nothing Then
            Throw New Exception(StringTable.GetString(1423647081) & childId.ToString & StringTable.GetString(1423647060))
        End If
        n.ParentNode.RemoveChild(n)
    End Sub

    Friend Sub UpsertOption(ByVal id As Integer, ByVal opt As ItemRecord)
        m_needsUpgrade = True
        Dim defroot As XmlNode = FindEntryNode(id)
        ' The options container is created on first use. An option with the same id is replaced,
        ' and the new one is appended last, with its id as an attribute and its name and value as
        ' child elements.
        Dim d As XmlNode = defroot.SelectSingleNode(StringTable.GetString(1423647034))
        If d Is Nothing Then
            d = WriteElement(defroot, StringTable.GetString(1423647571), String.Empty)
        End If
        Dim n As XmlNode = d.SelectSingleNode( _
                StringTable.GetString(1423647110) & opt.Id.ToString & StringTable.GetString(1423647180))
        If Not n Is Nothing Then
            n.ParentNode.RemoveChild(n)
            m_log.LogMessage(1, _
                    StringTable.GetString(1423647016), _
                    opt.Id, opt.Name)
        End If
        'add new one
        n = WriteElement(d, StringTable.GetString(1423651835), String.Empty)
        WriteAttribute(n, StringTable.GetString(1423652203), opt.Id.ToString)
        ' WriteElement leaves out whitespace-only values, so a blank name or value becomes an
        ' empty element.
        WriteElement(n, StringTable.GetString(1423652192), opt.Name)
        WriteElement(n, StringTable.GetString(1423652191), opt.Value)
    End Sub

    ''' <summary>Only node modification here</summary>
    Friend Sub UpsertChildEntry(ByVal id As Integer, ByVal watch As FileRecord)
        ' Works like UpsertEntry one level down, inside the entry's child container, which is
        ' created when absent. Child records carry no destination element.
        m_needsUpgrade = True
        Dim defroot As XmlNode = FindEntryNode(id)
        Dim d As XmlNode = defroot.SelectSingleNode(StringTable.GetString(1423646974))
        If d Is Nothing Then
            d = WriteElement(defroot, StringTable.GetString(1423646957), String.Empty)
        End If
        'delete first child entry of same id
        Dim n As XmlNode = d.SelectSingleNode( _
                StringTable.GetString(1423647195) & watch.Id.ToString & StringTable.GetString(1423647180))
        If Not n Is Nothing Then
            n.ParentNode.RemoveChild(n)
            m_log.LogMessage(1, _
                    StringTable.GetString(1423646930), _
                    watch.Id, watch.Desc)
        End If
        'construct new node
        n = WriteElement(d, StringTable.GetString(1423647125), String.Empty)
        WriteAttribute(n, StringTable.GetString(1423652203), watch.Id.ToString)
        WriteAttribute(n, StringTable.GetString(1423651418), watch.Desc)
        WriteAttribute(n, StringTable.GetString(1423651409), watch.IdentNo)
    End Sub

    Friend Function GetEntry(ByVal id As Integer) As FileRecord
        Dim n As XmlNode = FindEntryNode(id)
        Dim a As New FileRecord
        ' The record is returned as filled, whatever fromXmlElement reports.
        a.fromXmlElement(DirectCast(n, XmlElement))
        Return a
    End Function

    ''' <summary>Get a collection</summary>
    Friend Function GetOptions(ByVal id As Integer) As Hashtable
        Dim s As New Hashtable
        Dim defroot As XmlNode = FindEntryNode(id)
        Dim d As XmlNode = defroot.SelectSingleNode(StringTable.GetString(1423647034))
        If Not d Is Nothing Then
            ' Options whose FromXml returns False are skipped. Hashtable.Add throws on a repeated
            ' id, whereas GetChildEntries keeps the first and logs the rest.
            For Each xe As XmlElement In d.ChildNodes
                Dim opt As New ItemRecord
                If opt.FromXml(xe) Then
                    s.Add(opt.Id, opt)
                End If
            Next
        End If
        Return s
    End Function

    Friend Function GetChildEntries(ByVal id As Integer) As Hashtable
        Dim s As New Hashtable
        Dim defroot As XmlNode = FindEntryNode(id)
        Dim d As XmlNode
        d = defroot.SelectSingleNode( _
                    StringTable.GetString(1423646974))
        If Not d Is Nothing Then
            For Each xe As XmlElement In d.ChildNodes
                Dim watch As New FileRecord
                If watch.fromXmlElement(xe) Then
                    ' For duplicate ids the first node in document order wins; later ones are only
                    ' logged.
                    If s.ContainsKey(watch.Id) Then
                        m_log.LogMessage(1, _
                                StringTable.GetString(1423646881), watch.Id)
                    Else
                        s.Add(watch.Id, watch)
                    End If
                End If
            Next
        End If
        Return s
    End Function

    Friend Function HasEntry(ByVal id As Integer) As Boolean
        ' Same lookup as FindEntryNode, but reports absence instead of throwing.
        Dim n As XmlNode = m_xmlStore.SelectSingleNode( _
                StringTable.GetString(1423647195) & id.ToString & StringTable.GetString(1423647180))
        Return Not n Is Nothing
    End Function

    Friend Function FindEntryNode(ByVal id As Integer) As XmlNode
        ' Searches the whole document and returns the first match.
        Dim nres As XmlNode = m_xmlStore.SelectSingleNode( _
                StringTable.GetString(1423647195) & id.ToString & StringTable.GetString(1423647180))
        If nres Is Nothing Then
            Throw New Exception(StringTable.GetString(1423646811) & id.ToString & StringTable.GetString(1423647060))
        End If
        Return nres
    End Function

    Private Sub WriteAttribute(ByVal node As XmlNode, ByVal name As String, ByVal value As String)
        Dim attr As XmlAttribute = m_xmlStore.CreateAttribute(name)
        attr.Value = value
        ' Append replaces an existing attribute of the same name, so writing one name twice leaves
        ' one attribute holding the latest value.
        node.Attributes.Append(attr)
    End Sub

    Private Function WriteElement(ByVal node As XmlNode, ByVal name As String, ByVal value As String) As XmlElement
        Dim el As XmlElement = m_xmlStore.CreateElement(name)
        ' The element is attached before its text is set, and it is returned so callers can nest
        ' further nodes under it.
        node.AppendChild(el)
        If Not value Is Nothing AndAlso value.Trim.Length > 0 Then
            el.InnerText = value
        End If
        Return el
    End Function

    Public Sub UpdateEntry(ByVal aset As FileRecord)
        ' Changes the id and description attributes in place and keeps the node's position; the
        ' ident number is left as stored. The destination element is created, updated or removed
        ' so that it matches UseFsDest.
        m_needsUpgrade = True
        Dim defroot As XmlNode = FindEntryNode(aset.Id)
        defroot.Attributes(StringTable.GetString(1423652203)).Value = aset.Id.ToString
        defroot.Attributes(StringTable.GetString(1423651418)).Value = aset.Desc
        Dim d As XmlNode = defroot.SelectSingleNode(StringTable.GetString(1423646784))
        If aset.UseFsDest Then
            If d Is Nothing Then
                WriteElement(defroot, StringTable.GetString(1423652119), aset.FsDest)
            Else
                d.InnerText = aset.FsDest
            End If
        ElseIf Not d Is Nothing Then
            d.ParentNode.RemoveChild(d)
        End If
    End Sub

    Public Sub DeleteChildEntry(ByVal id As Integer, ByVal childId As Integer)
        m_needsUpgrade = True
        Dim defroot As XmlNode = FindEntryNode(id)
        Dim d As XmlNode = defroot.SelectSingleNode(StringTable.GetString(1423646974))
        ' Expects both the child container and the child with childId to exist.
        Dim n As XmlNode = d.SelectSingleNode( _
                StringTable.GetString(1423647195) & childId.ToString & StringTable.GetString(1423647180))
        n.ParentNode.RemoveChild(n)
    End Sub

End Class
