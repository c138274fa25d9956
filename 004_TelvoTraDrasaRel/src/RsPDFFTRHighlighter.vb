Imports System.ComponentModel
Imports System.Runtime.Serialization

Partial Friend NotInheritable Class PdfOcrWorker

#Region "Fields"

    Private m_delProgressChanged As ProgressChangedHandler
    Private m_delPageHighlight As PageHighlightHandler
    'Callback thread
    Private operationCompleted As System.Threading.SendOrPostCallback = AddressOf OnOperationCompleted
    Private progressChanged As System.Threading.SendOrPostCallback = AddressOf OnProgressChanged
    Private m_delCancelableProgress As CancelableProgressHandler
    Private m_objLicenseVerifier As LicenseVerifier
    Private m_objPageLayout As PageLayout = New PageLayout()
    Private m_objRsLogger As Logger2
    Private m_objProgressTracker As ProgressTracker = New ProgressTracker()
    Private m_blnStopThreads As Boolean = False
    Private m_intAbort As Integer = 0
    Private m_blnSendAnEmail As Boolean = False
    Private m_strSuccessfulHighlightedFTR As String = String.Empty
    Private m_blnStartDateSet As Boolean = False
    Private m_strStartDate As String = String.Empty
    Private m_strEndDate As String = String.Empty
    Private m_intStartYear As Integer = -1
    Private m_intEndYear As Integer = -1
    Private m_objAnalysisContext As AnalysisContext
    Private m_objPDFContent As PDFContent

    'This is used by the background worker component to marshal calls back on to the UI thread
    Private asyncOp As AsyncOperation

    ''' <summary>
    ''' Shared, so one lock object serves every PdfOcrWorker instance.
    ''' </summary>
    Private Shared Lock As Object = New Object()

#End Region

#Region "Methods"

    ''' <summary>
    ''' Declare without a charset modifier marshals strings as ANSI.
    ''' </summary>
    Private Declare Function ExtractPDFCoords Lib "welbeno.dll" Alias "ExtractPDFCoords" (ByVal Filename As String, ByVal StartPage As ExtractCoordsCallback) As Integer
    Private Declare Function FTRHighlightPDF Lib "welbeno.dll" Alias "FTRHighlightPDF" (ByVal pdffilename As String, ByVal PageRanges As Object, ByVal r As Integer, ByVal g As Integer) As Integer
    Private Declare Sub LogFile Lib "welbeno.dll" Alias "LogFile" (ByVal Text As String)

    Public Sub New(ByVal objLogger As Logger2)
        Try
            m_objRsLogger = objLogger
            m_objAnalysisContext = New AnalysisContext()
            Dim strLicense As String = StringResources.GetString(264847607)
            m_objLicenseVerifier = New LicenseVerifier(strLicense)
            ' Any result other than 1 logs the licence string and returns early; the object still
            ' exists, and the success entry below is written only on a result of 1.
            If m_objLicenseVerifier.CheckLicense(StringResources.GetString(264847365)) <> 1 Then
                m_objRsLogger.LogMessage(1, StringResources.GetString(264847397) & strLicense, New Object() {})
                Return
            End If
            m_objRsLogger.LogMessage(1, StringResources.GetString(264847427), New Object() {})
        Catch ex As Exception
            ' Setup exceptions are logged here instead of being rethrown.
            Dim strMessage As String = String.Format(StringResources.GetString(264847461), ex)
            m_objRsLogger.LogMessage(1, strMessage, New Object() {})
        End Try
    End Sub

    Public Delegate Sub ProgressChangedHandler(ByVal intCurrent As Integer, ByVal intTotal As Integer)
    ''' <summary>
    ''' ByRef lets the handler set blnCancel and the caller see the change.
    ''' </summary>
    Public Delegate Sub PageHighlightHandler(ByVal intPage As Integer, ByVal intTotal As Integer, ByRef blnCancel As Boolean)
    Public Delegate Sub CancelableProgressHandler(ByVal intProgress As Integer, ByRef blnCancel As Boolean)

    Private Enum PdfType As Integer
        PDFTYPE_UNKNOWN = 0
        PDFTYPE_IMAGE_ONLY = 1
        PDFTYPE_IMAGE_SEARCHABLE = 2
        PDFTYPE_NORMAL = 3
    End Enum

    ''' <summary>
    ''' Native code calls back through this delegate, so it must stay referenced while that call can
    ''' still use it, or the garbage collector may reclaim it.
    ''' </summary>
    Private Delegate Function ExtractCoordsCallback(ByVal strFileName As String, ByVal intStartingPage As Integer, ByVal intSearchRecord As Integer) As Integer

#End Region

End Class

Friend NotInheritable Class PdfContentBinder
    Inherits SerializationBinder
    Public Overloads Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
        Dim returnType As Type = Nothing
        Dim curAsmName As String = System.Reflection.Assembly.GetExecutingAssembly().FullName
        Dim thisAsmName As String = GetType(PDFContent).FullName

        If assemblyName = curAsmName And typeName = thisAsmName Then
        End If

        ' Type.GetType returns Nothing when this assembly-qualified name cannot be resolved.
        returnType = Type.[GetType](String.Format("{0}, {1}", typeName, assemblyName))
        Return returnType
    End Function
End Class
