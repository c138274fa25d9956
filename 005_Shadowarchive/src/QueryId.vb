''' <summary>
''' Members take implicit values from zero in declaration order; inserting or reordering one
''' renumbers every later query, which matters wherever the numbers are stored or compared.
''' </summary>
Public Enum QueryId
    ''' <summary>
    ''' As the first member this is zero, so an unassigned QueryId variable holds GetFoldersQuery01.
    ''' </summary>
    GetFoldersQuery01
    GetFoldersQuery02
    GetDocumentsQuery01
    GetDocumentsQuery02
    GetFolderQuery01
    GetFolderQuery02
    GetDocumentQuery01
    GetDocumentQuery02
    GetPageCount
    GetPageIdQuery
    GetPageIdsQuery
    GetPageNrQuery
    GetDocumentIdQuery
    GetPageContentQuery01
    GetPageContentQuery02
    GetPageContentQuery03
    GetPageMetaData
    GetVirtualPathQuery
    VirtualPathIdQuery
    GetImageInfoQuery
    UsersQuery01
    UsersQuery02
    LicenseInformationQuery01
    LicenseInformationQuery02
    LicenseInformationQuery03
    LicenseInformationQuery04
    LicenseInformationQuery05
    LicenseInformationQuery06
    LicenseInformationQuery07
    LicenseInformationQuery08
    AccessRightsQuery01
    HasLoginRightsQuery
    GetChildIdsQuery01
    GetChildIdsQuery02
    GetChildIdsQuery03
    DocumentQuery01
    ItemTypeQuery
    ThumbsQuery01
    ThumbsQuery02
    LayoutQuery01
    WebSessionQuery01
    GetUsersQuery01
    GetUserGroups01
    GetUserGroups02
    GetUserGroups03
    GetInfoPageCount
    GetInfoDocumentCount
    GetInfoFolderCount
    FolderSubFolderParentIdGet
    GetShadowDocument
    ImagesGetByParent
    ImagesGetThumbnail
    LicenseLockQuery
    MenuChildGet
    MenuMutableGet
    MenuParentGet
    ModuleInformationQuery
    PageImageAllSizes
    PageImageSingleSize
    PageImageThumbsDB
    RetrieveLicenseFromString
    SearchTemplateGet
    SearchTemplateNameGetFolderParent
    SearchTemplateNameGetPath
    SearchTemplateParentIdGet
    SearchTemplatesGet
    SearchTemplatesGetSubFolders
    ''' <summary>
    ''' The last implicitly numbered member, at 67, since GetFoldersQuery01 at 0 starts the count; a
    ''' new member without an explicit value placed just above the aliases takes 68 and shifts
    ''' nothing earlier.
    ''' </summary>
    SystemExpirationQuery
    ' The callers' names of queries that the gateways run under another name.
    DocumentCount = GetInfoDocumentCount
    ''' <summary>
    ''' An alias has the same number as its target, so DocumentGet = GetImageInfoQuery is True, and
    ''' turning such a value back into a name, as ToString does, may give either name.
    ''' </summary>
    DocumentGet = GetImageInfoQuery
    DocumentNodeGet = DocumentQuery01
    GetUsersQuery20 = UsersQuery01
    ImagesGetByParents = GetFoldersQuery01
    ImagesGetByProperties = GetFoldersQuery02
    ImagesGetParents = GetFolderQuery01
    ImagesGetParentsByProperties = GetFolderQuery02
    SearchTemplateCount = GetInfoPageCount
    SearchTemplateGetByParents = GetDocumentQuery01
    SearchTemplateGetByProperties = GetDocumentQuery02
    SearchTemplateNameGet = ItemTypeQuery
    SearchTemplatesGetByParents = GetDocumentsQuery01
    SearchTemplatesGetByProperties = GetDocumentsQuery02
    ''' <summary>
    ''' An unvalued member added after this line would continue from GetChildIdsQuery01 (32) and so
    ''' take 33, the same number as GetChildIdsQuery02.
    ''' </summary>
    SearchTemplatesGetSubFiles = GetChildIdsQuery01
End Enum
