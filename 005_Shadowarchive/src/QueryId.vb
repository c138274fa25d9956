''' <summary>
''' Members take implicit values from zero in declaration order; inserting or reordering one
''' renumbers every later query, which matters wherever the numbers are stored or compared.
''' </summary>
Public Enum QueryId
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
End Enum
