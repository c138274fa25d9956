' Drives a NativeSession to collect pages from a source file or a file list, size each page,
' optionally add redaction areas, and write the result to a uniquely named file whose path is
' returned. The session is built once in the constructor and reused, so each entry point first
' resets it or opens a file on it. ImportFiles runs ConvertPage, FillDokument, AddRedaction and
' ApplyDokument in turn while feeding a ProgressTracker into the PrintProgressForm;
' ImportWithOptions and ImportFileList skip ConvertPage and AddRedaction. FillDokument reads
' m_conversion and m_ProgressInterface, which only ImportFiles assigns, so ImportFileList relies
' on an earlier ImportFiles call on the same instance.
Imports System.IO

Imports TelvoTra.Utils

Public NotInheritable Class FileBatchImporter

#Region "Member variables"

    '--Member variables
    ' Attributes
    Private m_confAdapt As NativeSession
    ''' <summary>
    ''' Shared, so each new instance's constructor overwrites the one log reference used by all
    ''' instances.
    ''' </summary>
    Private Shared m_log As Log
    Private m_conversion As ProgressTracker
    Private m_ProgressInterface As PrintProgressForm

#End Region 'Member variables

#Region "Constructors/Destructors"

    ''' <summary>
    ''' The log is assigned before CreateConfAdaptALL because that method logs when the expected
    ''' section is missing.
    ''' </summary>
    Friend Sub New()
        m_log = Shadowarchive.Main.m_log
        m_confAdapt = CreateConfAdaptALL()
    End Sub 'New

#End Region 'Constructors/Destructors

#Region "Methods"

    Friend Function ImportFiles(ByVal AFile As String, ByVal AList As ArrayList, ByVal AFormat As ItemRecord, ByVal AProgress As PrintProgressForm) As String
        If m_log.LogLevel > 1 Then
            m_log.LogMessage(2, StringTable.GetString(1423651226), AFile)
            If AList IsNot Nothing Then m_log.LogMessage(2, StringTable.GetString(1423651195), AList.Count)
        End If

        m_ProgressInterface = AProgress

        m_confAdapt.Reset()
        m_confAdapt.SetSourceMode(1)
        m_confAdapt.SetTargetMode(1)

        ' Get number of pages to calculate progress
        Dim lNbrOfPages As Integer = GetNumberOfPages(AFile)

        m_conversion = New ProgressTracker()
        ' The total is twice the page estimate because ConvertPage and FillDokument each add about
        ' one step per page. For example, 3 matching files give a total of 6.
        m_conversion.ResetTotal(lNbrOfPages * 2)

        m_ProgressInterface.UpdatePartProgress(0)

        ConvertPage(AFile)

        FillDokument()

        AddRedaction(AList)

        Return ApplyDokument(AFile, AFormat)

    End Function 'ImportFiles

    Private Function GetNumberOfPages(ByVal aFile As String) As Integer
        Dim s As String = System.IO.Path.GetFileName(aFile) & StringTable.GetString(1423651181)

        Dim iNbrOfPages As Integer = 1
        Try
            ' Counts the files in the same directory whose names start with the file name followed
            ' by the string-table pattern. No matches gives 0. The default of 1 survives only when
            ' the lookup throws, as it does for a root path, whose directory name is Nothing.
            Dim files() As String = Directory.GetFiles(System.IO.Path.GetDirectoryName(aFile), s)
            iNbrOfPages = files.Length
        Catch ex As Exception
            m_log.LogMessage(1, StringTable.GetString(1423651161), ex)
        End Try

        Return iNbrOfPages
    End Function 'GetNumberOfPages

    '--------------------------------------------------------------------------------------------------------------------*/

    Friend Function ImportWithOptions(ByVal AFile As String, ByVal AFormat As ItemRecord) As String
        ' An OpenFile result of 0 sets the flag. Any other result is treated as an error code, and
        ' its info entries 1 to GetInfoCount are logged.
        Dim bFirstPageRotated As Boolean = False

        Dim result As Integer = m_confAdapt.OpenFile(AFile, String.Empty, 1, 0)
        If result = 0 Then
            bFirstPageRotated = True
        Else
            m_log.LogMessage(2, StringTable.GetString(1423651128), AFile)
            Dim i As Integer = m_confAdapt.GetInfoCount(result)
            For j As Integer = 1 To i
                Dim aValue As String = m_confAdapt.GetInfo(result, j)
                m_log.LogMessage(2, StringTable.GetString(1423651088), j, aValue)
            Next j
        End If
        m_confAdapt.CloseFile(AFile, String.Empty)

        ' When the flag is set, Execute(2) runs here and again inside ApplyDokument; in both
        ' places a zero result is only logged.
        If bFirstPageRotated AndAlso m_confAdapt.Execute(2) = 0 Then
            m_log.LogMessage(1, StringTable.GetString(1423651077), New Object(-1) {})
        End If
        Return ApplyDokument(AFile, AFormat)
    End Function 'ImportWithOptions

    '--------------------------------------------------------------------------------------------------------------------*/

    Private Sub FillDokument()
        ' For each session page: report progress, copy the page once past the first, make it
        ' active, and reapply its own rotation. Then set the default size and the clip area to the
        ' computed page size.
        Dim nbr As Integer = m_confAdapt.GetPageCount()
        '--- Loop through Pages	 
        For j As Integer = 1 To nbr
            If m_conversion.HasPercentChanged() Then
                m_ProgressInterface.UpdatePartProgress(m_conversion.GetPercent())
            End If

            '--- Copy current Page
            If j > 1 Then m_confAdapt.CopyPage()

            '--- Set Active Page
            m_confAdapt.SetActivePage(j)

            '--- Get Orientation
            Dim Drehung As Integer = m_confAdapt.GetRotation(j)

            '--- Set Page Orientation
            m_confAdapt.SetRotation(Drehung)

            Dim horizontal As Integer = m_confAdapt.GetHorizontalResolution()
            Dim vertikal As Integer = m_confAdapt.GetVerticalResolution()

            '--- calculate actual size
            Dim width As Integer
            Dim height As Integer
            ' A zero resolution would make the division below give Infinity, which Convert.ToInt32
            ' rejects, so the raw width and height are used instead.
            If horizontal = 0 Or vertikal = 0 Then
                width = m_confAdapt.GetWidth()
                height = m_confAdapt.GetHeight()
            Else
                ' Pixels divided by resolution and multiplied by 2.54 give centimetres when the
                ' resolution is per inch; the result is rounded to whole centimetres and
                ' multiplied by 10. Example at 300: width 2480 gives 20.997, rounded to 21, so
                ' 210; height 3508 gives 29.70, rounded to 30, so 300.
                width = Convert.ToInt32((m_confAdapt.GetWidth() / horizontal) * 2.54) * 10
                height = Convert.ToInt32((m_confAdapt.GetHeight() / vertikal) * 2.54) * 10
            End If

            '--- Set default size - if not specified	 
            m_confAdapt.SetDefaultSize(width, height)

            '--- Set Clip Area
            m_confAdapt.SetClipArea(0, 0, width, height)

            m_conversion.IncrementDone()
        Next j
    End Sub

    '--------------------------------------------------------------------------------------------------------------------*/

    Private Function ApplyDokument(ByVal AFile As String, ByVal AFormat As ItemRecord) As String
        ' The output name is the source directory plus the source name without its extension plus
        ' a string-table suffix, passed through FileArchiver.GetUniqueFilePath.
        Dim sFileName2 As String = FileArchiver.CombineRelativePath(System.IO.Path.GetDirectoryName(AFile), System.IO.Path.GetFileNameWithoutExtension(AFile) & StringTable.GetString(1423653462))
        sFileName2 = FileArchiver.GetUniqueFilePath(sFileName2)
        Dim nbr As Integer

        If m_confAdapt.Execute(2) = 0 Then
            m_log.LogMessage(1, StringTable.GetString(1423651077), New Object(-1) {})
        End If
        m_confAdapt.SetOutputFile(sFileName2)

        '--- Loop through Pages	 
        nbr = m_confAdapt.GetOutputPageCount()
        ' Each pass applies page 1 and checks the handle it returns. A zero GetPageResult logs the
        ' 1-based loop index and the loop goes on, so the path is returned even when pages failed.
        For j As Integer = 1 To nbr
            Dim Seite As Integer = m_confAdapt.ApplyPage(1)

            If m_confAdapt.GetPageResult(Seite) = 0 Then
                m_log.LogMessage(1, StringTable.GetString(1423651030), j)
            End If
        Next j

        Return sFileName2
    End Function 'ApplyDokument

    '--------------------------------------------------------------------------------------------------------------------*/

    Friend Function ImportFileList(ByVal AFile As String, ByVal aFiles As String(), ByVal AFormat As ItemRecord) As String
        m_confAdapt.Reset()

        m_confAdapt.SetSourceMode(1)
        m_confAdapt.SetTargetMode(1)
        Dim aListFile As String
        For Each aListFile In aFiles
            ' A file that AddFile rejects with 0 is logged, and the loop goes on with the next
            ' file.
            If m_confAdapt.AddFile(aListFile, 0, 0) = 0 Then
                m_log.LogMessage(1, StringTable.GetString(1423650976), aListFile)
            End If
        Next aListFile

        FillDokument()
        Return ApplyDokument(AFile, AFormat)
    End Function 'ImportFileList

    Private Function CreateConfAdaptALL() As NativeSession
        Dim aAllSection As New NativeSession(StringTable.GetString(1423650933))

        ' A missing section is only logged; the session is still configured and returned.
        If aAllSection.HasSection(StringTable.GetString(1423650919)) <> 1 Then
            m_log.LogMessage(1, StringTable.GetString(1423650887), New Object(-1) {})
        End If

        ' perform some save settings
        aAllSection.SetOption(5, StringTable.GetString(1423650843))
        aAllSection.SetOption(6, StringTable.GetString(1423650843))

        Return aAllSection
    End Function 'CreateConfAdaptALL

    '--------------------------------------------------------------------------------------------------------------------*/

    Private Sub AddRedaction(ByVal list As ArrayList)
        ' Nothing means no redaction. Otherwise each element must be a PageRecord, or For Each
        ' throws InvalidCastException.
        If list Is Nothing Then
            Return
        End If

        For Each area As PageRecord In list
            ' set page
            m_confAdapt.SetActivePage(area.GetPageNumber())
            ' The active page is set before each area so the area lands on that record's page. The
            ' / operator yields a Double, so a left of 850 is passed as 0.5.
            m_confAdapt.AddRedactionArea(area.GetLeft() / 1700, area.GetTop() / 1023, 0, area.GetTop() / 1023, area.GetTop() / 1023, 100, 100, DatabasePaths.GetText(129, StringTable.GetString(1423652119)), area.GetText(), 122, 0, 122, 1)
        Next area
    End Sub

    ''' <summary>
    ''' Tries AAttach plus the index plus the first suffix, then the second suffix, and for index 0
    ''' only, the bare AAttach. Returns True when LoadAttachment gives 0 or more, and False when no
    ''' candidate file exists.
    ''' </summary>
    Private Function AttachmentExists(ByVal AAttach As String, ByVal AIndex As Integer) As Boolean
        Dim aResult As Integer = -1

        Dim aFile As String = AAttach & AIndex.ToString() & StringTable.GetString(1423653145)
        If File.Exists(aFile) Then
            aResult = m_confAdapt.LoadAttachment(aFile, 0)
        Else
            aFile = AAttach & AIndex.ToString() & StringTable.GetString(1423653125)
            If File.Exists(aFile) Then
                aResult = m_confAdapt.LoadAttachment(aFile, 0)
            Else
                If File.Exists(AAttach) And AIndex = 0 Then
                    aResult = m_confAdapt.LoadAttachment(AAttach, 0)
                End If
            End If
        End If

        Return aResult >= 0
    End Function 'AttachmentExists

    ''' <summary>
    ''' Loads attachment 0, then 1, 2 and so on until one is missing, and returns whether the first
    ''' one loaded. For example, with indices 0 to 2 present, IncrementDone runs four times.
    ''' </summary>
    Private Function ConvertPage(ByVal AAttach As String) As Boolean
        Dim mPageIndex As Integer = 0
        Dim bEsi As Boolean = AttachmentExists(AAttach, mPageIndex)
        m_conversion.IncrementDone()

        If bEsi Then
            Do
                If m_conversion.HasPercentChanged() Then
                    m_ProgressInterface.UpdatePartProgress(m_conversion.GetPercent())
                End If
                mPageIndex += 1
                m_conversion.IncrementDone()
            Loop While AttachmentExists(AAttach, mPageIndex)
        End If

        Return bEsi
    End Function 'ConvertPage

#End Region 'Methods

End Class 'FileBatchImporter
