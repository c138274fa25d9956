' Declares the data layer's shared enumerations and the IDatabase contract, all marked
' ComVisible(False) so they stay out of any COM type library built from the assembly. A caller
' picks a stored statement by a GlobalQueryEnum or GlobalNonQueryEnum member and passes its
' parameters as a ParamArray to RunQuery, RunQuerySequentialAccess or ExecuteNonQuery, getting
' back an IDataReader or an Integer. Server, database, user, password, port and pooling settings
' live on the same interface. Connect, TestConnection and Disconnect manage the link, whose state
' shows through Connected, Connection and LastSystemError.
Option Strict On
Option Explicit On

Imports System
Imports System.Web.UI
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices.Expando
Imports System.Runtime.InteropServices

Imports TelvoTra.Data
Imports System.Data
Imports System.Data.SqlClient

Namespace Data


#Region "Enumerations"
    ''' <summary>
    ''' Each member but ACF_NONE and ACF_FULL is a distinct bit, so rights combine with Or and are
    ''' tested with And, e.g. ACF_READ Or ACF_MODIFY = 5, and (5 And ACF_WRITE) = 0 means no write
    ''' right.
    ''' </summary>
    <ComVisible(False)> _
    Public Enum AccessRightsEnum
        ACF_NONE = 0
        ACF_READ = 1
        ACF_WRITE = 2
        ACF_MODIFY = 4
        ACF_MOVE = 8
        ACF_DELETE = 16
        ''' <summary>
        ''' 255 sets all eight low bits, which covers the five single rights (1+2+4+8+16 = 31) plus
        ''' three bits no member names.
        ''' </summary>
        ACF_FULL = 255
    End Enum

    <ComVisible(False)> _
    Public Enum ConnectResultEnum
        ''' <summary>
        ''' Connected is 0 and the rest count up by one, so InvalidUserNamePassword is 1 and
        ''' AlreadyLoggedIn is 9; any value other than 0 is a failure reason.
        ''' </summary>
        Connected = 0
        InvalidUserNamePassword
        MissingParameter
        SystemError
        AccessDenied
        LicenseInUse
        InvalidLicense
        NoLoginRights
        InvalidWebSession
        AlreadyLoggedIn
    End Enum

    <ComVisible(False)> _
    Public Enum IconSizeEnum
        Icon16x16 = 0
        Icon32x32 = 1
    End Enum

    <ComVisible(False)> _
    Public Enum PDFTypesEnum
        ''' <summary>
        ''' Implicit numbering makes the Unknown member 0, so an unassigned variable of this type
        ''' reads as PDFTypeUnknown.
        ''' </summary>
        PDFTypeUnknown
        PDFTypeImageOnly
        PDFTypeSearchable
        PDFTypeNormal
    End Enum

    <ComVisible(False)> _
    Public Enum ImageTypeEnum
        ImageTypeUnknown
        ImageTypeAuto
        ImageTypePNG
        ImageTypeJPEG
        ImageTypeBitmap
        ImageTypeTIFF
    End Enum

    <ComVisible(False)> _
    Public Enum ExpirationTagsEnum
        ExpiredIgnore
        ExpiredAfter
        ExpiredBefore
        ExpiredAt
    End Enum

  

    <ComVisible(False)> _
    Public Enum RotationAngleEnum
        ''' <summary>
        ''' These are indices 0 to 2, not degrees; converting Rotate270 to Integer gives 2, not 270.
        ''' </summary>
        Rotate90 = 0
        Rotate180 = 1
        Rotate270 = 2
    End Enum

    <ComVisible(False)> _
    Public Enum ExportFormatEnum
        PDFImageOnly
        PDFSearchable
        Graphical
        RTF
        ''' <summary>
        ''' UseDefault comes last and so has the value 4; adding a member before it changes that
        ''' number.
        ''' </summary>
        UseDefault
    End Enum

    <ComVisible(False)> _
    Public Enum ThumbSizeEnum
        Small
        Medium
        Large
    End Enum
#End Region

   

#Region "Global Enums"

    ' This enumeration holds all search queries
    <ComVisible(False)> _
    Public Enum GlobalQueryEnum
        ''' <summary>
        ''' Members take their values by position, so inserting one mid-list renumbers every member
        ''' after it, which would shift anything that stores or maps these queries by integer.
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
        GetDocGroup
        GetInfoFolderGroup
        GetAnnotationGroup
        GetInfoFolder
        GetKeywords
        GetImageSize
        GetImageData
        GetInfoFolderDocs
        GetInfoFolderGroups
        GetImageAnnotationInfo
        GetInfoFolderParent
        GetInfoFolderByName
        GetAGroup
        SelectFileDataByDocId
        SelectFeltetelFromLice
        SelectFromLice
        SelectRunningExamByPublicKey
        ModuleInformationQuery
    End Enum

    ' This enumeration holds all non-search queries for e.g. insert, update, delete
    <ComVisible(False)> _
    Public Enum GlobalNonQueryEnum
        ''' <summary>
        ''' Non-search statements are kept in a separate enumeration so they can only reach
        ''' ExecuteNonQuery, never the reader-returning RunQuery overloads.
        ''' </summary>
        RemoveLock01
        RemoveLock02
        AddLock01
        AddLock02
        SetSessionDetails01
        UpdateUserEmail01
        UpdateWidthHeight
        AddUGGKey02
        AddUGGKey03
        UpdateLocalKey
    End Enum
#End Region

    ''' <summary>
    ''' Connect and TestConnection return a ConnectResultEnum code, with ConnectResultEnum.Connected
    ''' (0) meaning success.
    ''' </summary>
    <ComVisible(False)> Public Interface IDatabase
        Property ServerName() As String
        Property DatabaseName() As String
        Property UserName() As String
        Property Password() As String
        Property Port() As Integer
        ''' <summary>
        ''' Port is an Integer, and nothing in the contract checks it against a range.
        ''' </summary>
        Property UseConnectionPooling() As Boolean
        ReadOnly Property Connection() As IDbConnection
        ReadOnly Property Connected() As Boolean
        ReadOnly Property LastSystemError() As String
        Function TableExists(ByVal sTableName As String) As Boolean
        Function RequestSearchInstance(ByVal archive As Archive) As Object
        ''' <summary>
        ''' This overload takes raw SQL text; the next one resolves a named query and takes its
        ''' arguments as an Object ParamArray, so their count and types are not checked at compile
        ''' time and a call with no arguments is legal.
        ''' </summary>
        Function RunQuery(ByVal sSQL As String) As IDataReader
        Function RunQuery(ByVal query As GlobalQueryEnum, ByVal ParamArray args() As Object) As IDataReader
        Function RunQuerySequentialAccess(ByVal query As GlobalQueryEnum, ByVal ParamArray args() As Object) As IDataReader
        ''' <summary>
        ''' Only GlobalNonQueryEnum members are accepted here, and the result comes back as an
        ''' Integer rather than a reader.
        ''' </summary>
        Function ExecuteNonQuery(ByVal query As GlobalNonQueryEnum, ByVal ParamArray args() As Object) As Integer
        Function TestConnection() As ConnectResultEnum
        Sub Disconnect()
        Function Connect() As ConnectResultEnum
    End Interface

End Namespace
