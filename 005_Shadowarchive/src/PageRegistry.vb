' Holds an ordered list of PageLayout entries, saves it to and loads it from an XML file, and
' picks the entry that applies to a given file. The lookup methods scan the list from the front
' and return the first entry that qualifies, so list order decides which entry wins when several
' match. LoadFromXml rebuilds the list from scratch, sorts it by each entry's Index and renumbers
' the indexes to 1..n. SaveToXml writes the list back in its current order. CreateTarget combines
' a chosen entry and a file into a Target record.
Imports System.Xml

Partial Public NotInheritable Class PageRegistry
#Region " Members "
    ''' <summary>
    ''' The single backing list for every lookup and for both XML methods; LoadFromXml clears and
    ''' refills this same instance.
    ''' </summary>
    Private LsAssignments As New List(Of PageLayout)
#End Region

#Region " Properties "
    ''' <summary>
    ''' Hands back the backing list itself rather than a copy, so changes the caller makes show up
    ''' in later lookups and in SaveToXml.
    ''' </summary>
    Public Function GetEntries() As List(Of PageLayout)
        Return LsAssignments
    End Function
#End Region

#Region " Methods(Public) "
    ''' <summary>
    ''' Takes the settings and priority from the file and the label from the entry's comment.
    ''' </summary>
    Public Function CreateTarget(ByVal emUnit As PageLayout, _
                                 ByVal emFile As FileDescriptor) As Target
        Dim Record As New Target

        ' basic document settings
        Record.Settings = emFile.GetAnnotation()

        ' add the layout title
        If Not String.IsNullOrEmpty(emUnit.Title()) Then
            Record.Settings.Name = emUnit.Title()
        End If

        Record.Label = emUnit.Comment()
        Record.Priority = emFile.GetPriority()
        Return Record
    End Function

    ''' <summary>
    ''' Reads the file's text and name and passes them to MatchesRules; unlike the Find methods, it
    ''' does not check IsActive.
    ''' </summary>
    Public Function EvaluateEntry(ByVal emUnit As PageLayout, ByVal emFile As FileDescriptor) As Boolean
        Dim fileText As String = emFile.GetText()
        Return MatchesRules(emUnit, emFile.GetFileName(), fileText)
    End Function

    ''' <summary>
    ''' Returns the first active entry in list order whose rules match the given name and text, or
    ''' Nothing after logging at level 2 when none matches.
    ''' </summary>
    Public Function FindMatchingEntry(ByVal fileName As String, ByVal fileText As String) As PageLayout
        For Each emUnit As PageLayout In LsAssignments
            If emUnit.IsActive() AndAlso MatchesRules(emUnit, fileName, fileText) Then
                Return emUnit
            End If
        Next

        AppContext.Log.LogMessage(2, StringTable.GetString(1423602887))
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs the same scan as FindMatchingEntry but takes the name and text from the descriptor
    ''' through EvaluateEntry, and logs the file's full path on a miss.
    ''' </summary>
    Public Function FindEntryForContext(ByVal emFile As FileDescriptor) As PageLayout
        For Each emUnit As PageLayout In LsAssignments
            If emUnit.IsActive() AndAlso EvaluateEntry(emUnit, emFile) Then
                Return emUnit
            End If
        Next

        AppContext.Log.LogMessage(2, StringTable.GetString(1423602849), emFile.GetFullPath())
        Return Nothing
    End Function

    ''' <summary>
    ''' Compares names ordinally and ignores case, so "Invoice" finds "INVOICE"; inactive entries
    ''' are returned too, and the first of any duplicates wins.
    ''' </summary>
    Public Function FindEntryByName(ByVal thisName As String) As PageLayout
        For Each emUnit As PageLayout In LsAssignments
            If emUnit.Name().Equals(thisName, StringComparison.OrdinalIgnoreCase) Then
                Return emUnit
            End If
        Next

        Return Nothing
    End Function

    Public Sub SaveToXml(ByVal filePath As String)
        'initialise the document and write the declaration
        Dim xmlDocObj As New XmlDocument
        Dim xmlDecl As XmlDeclaration
        Dim xmlDeclNode As XmlNode
        xmlDeclNode = xmlDocObj.CreateNode(XmlNodeType.XmlDeclaration, Nothing, Nothing)
        xmlDecl = CType(xmlDeclNode, XmlDeclaration)
        xmlDecl.Encoding = "UTF-8"
        xmlDocObj.AppendChild(xmlDecl)

        ' Zero-based position passed to each entry's WriteXml; it is counted for every entry, even
        ' one that fails to write.
        Dim index As Integer = 0

        'build the XML here
        Dim xmlAssignments As XmlNode = xmlDocObj.CreateElement("Assignments")
        ' LoadFromXml reads entries back only when this attribute equals the same version string,
        ' so the two literals must change together.
        XmlHelper.AppendAttribute(xmlDocObj, xmlAssignments, "Version", "1.15.729")

        For Each Assignment As PageLayout In LsAssignments
            Dim XmlAssignment As XmlNode = Assignment.WriteXml(xmlDocObj, xmlAssignments, index)

            ' A failed entry is only logged; the remaining entries are still written and the file
            ' is saved.
            If XmlAssignment Is Nothing Then
                AppContext.Log.LogMessage(1, "Unable to write a Assignment.")
            End If

            index += 1
        Next
        xmlDocObj.AppendChild(xmlAssignments)

        xmlDocObj.Save(filePath)
    End Sub

    ''' <summary>
    ''' Returns how many entries were parsed, or 0 on a load failure. The list is cleared first, so
    ''' a missing file, unreadable XML or a missing root leaves the registry empty.
    ''' </summary>
    Public Function LoadFromXml(ByVal filePath As String) As Integer
        Dim AssignmentsNumbers As Integer = 0
        Dim Version As String

        AppContext.Log.LogMessage(2, StringTable.GetString(1423602732), filePath)

        LsAssignments.Clear()

        If System.IO.File.Exists(filePath) Then
            Try
                Version = String.Empty
                Dim xmlDocObj As New System.Xml.XmlDocument
                ' With no resolver, external DTDs and entities are not fetched while the file
                ' loads.
                xmlDocObj.XmlResolver = Nothing

                Try
                    xmlDocObj.Load(filePath)
                Catch emException As Exception
                    AppContext.Log.LogMessage(1, "XML loading error: {0}", emException.ToString)
                    Return 0
                End Try

                'get the root node of the xml
                Dim rootNode As XmlNode
                rootNode = xmlDocObj.SelectSingleNode(StringTable.GetString(1423602663))

                If rootNode Is Nothing Then
                    AppContext.Log.LogMessage(1, "XML is invalid. Unable to find a root node <Assignments>")
                    Return 0
                End If
                ' A root without a Version attribute makes this line throw; the outer Catch logs
                ' it, and the list stays empty with a count of 0.
                Version = rootNode.Attributes("Version").Value
                ' Any other version loads nothing. Instead, the file is copied beside itself with
                ' the version appended to its base name, so rules.xml at version 1.0 becomes
                ' rules1.0.xml before GetUniqueFilePath is applied.
                If Version.Equals("1.15.729") Then
                    Dim emExtracted As PageLayout
                    For Each xmlChildNode As XmlNode In rootNode.ChildNodes
                        emExtracted = PageLayout.FromXml(xmlChildNode)
                        If emExtracted IsNot Nothing Then
                            LsAssignments.Add(emExtracted)
                            AssignmentsNumbers += 1
                        End If
                    Next

                    ' make sure the order of the indexes is kept
                    LsAssignments.Sort(New IndexComparer)

                    ' After sorting, each entry's Index is set to its position plus one: loaded
                    ' indexes 2, 5, 7 become 1, 2, 3, with one log line for each changed entry.
                    For ndx As Integer = 0 To LsAssignments.Count - 1
                        If LsAssignments.Item(ndx).Index() <> (ndx + 1) Then
                            AppContext.Log.LogMessage(1, "The index @{0} is not expected: {1}", _
                                                 ndx, LsAssignments.Item(ndx).Index())
                            ' fix the mismatch
                            LsAssignments.Item(ndx).Index(ndx + 1)
                        End If
                    Next

                Else
                    'this is an older serialisation of XML
                    System.IO.File.Copy(filePath, FilePathUtil.GetUniqueFilePath(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(filePath)),
                                                                                                   System.IO.Path.GetFileNameWithoutExtension(filePath) & Version & System.IO.Path.GetExtension(filePath))))
                End If
            Catch ex As Exception
                AppContext.Log.LogMessage(1, "Exception in LoadXML: {0}", ex.ToString)
            End Try
        Else
            AppContext.Log.LogMessage(1, "Assignment path was not found.")
        End If

        Return AssignmentsNumbers
    End Function
#End Region

#Region " Nested Types "
    ''' <summary>
    ''' Plain record returned by CreateTarget; its Friend constructor keeps creation inside this
    ''' assembly.
    ''' </summary>
    Public NotInheritable Class Target
        Public Settings As New Annotation
        Public Label As String = String.Empty
        Public Priority As Integer = 0

        Friend Sub New()
        End Sub
    End Class

    Private NotInheritable Class IndexComparer
        Implements IComparer(Of PageLayout)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Orders entries by ascending Index using subtraction; if reading either Index throws, the
        ''' two entries count as equal.
        ''' </summary>
        Public Function Compare(ByVal x As PageLayout, ByVal y As PageLayout) As Integer Implements IComparer(Of PageLayout).Compare
            Dim result As Integer
            Try
                result = x.Index() - y.Index()
            Catch ex As Exception
                result = 0
            End Try
            Return result
        End Function
    End Class
#End Region
End Class
