' Supplies localized text for the update installer. The language id is read from the registry,
' trying the Expert key and then the Pro key, and is cached in a module field. LookupStr uses it
' to choose German, Dutch or English strings for resource ids 101 and 102. The module also holds
' the shared log that Pub.TryDelete writes to.
Imports Microsoft.Win32

' Helper class for localized resource handling.
'
Friend Module ResHelper

  Const REGBASE_EXPERT = "SOFTWARE\TelvoTra\TelvoTra Archive Expert"
  Const REGBASE_PRO = "SOFTWARE\TelvoTra\TelvoTra Archive Pro"
  Const DEF_LANGUAGE = 1033

  Private m_nLangId As Integer

  ''' <summary>
  ''' Pub.TryDelete reports failed deletions through this shared Log instance.
  ''' </summary>
  Public g_log As Log

#Region "Resource code manager"


  Private Function DetermineLangId() As Integer

    ' Zero means the id is not yet known. A registry value that parses to 0 stays 0, so the
    ' registry is read again on the next call.
    If m_nLangId = 0 Then
      Try
        ' Get language id from registry
        Dim v As Object
        v = Registry.GetValue("HKEY_LOCAL_MACHINE\" & REGBASE_EXPERT, "ProductLanguage", Nothing)
        If v Is Nothing Then
          v = Registry.GetValue("HKEY_LOCAL_MACHINE\" & REGBASE_PRO, "ProductLanguage", Nothing)
        End If
        ' TryParse writes straight into the cache. A missing or non-numeric value falls back to
        ' 1033.
        If v Is Nothing OrElse Not Integer.TryParse(v.ToString(), m_nLangId) Then
          ' Default to English
          m_nLangId = DEF_LANGUAGE
        End If
      Catch ex As Exception
        ' Default to English
        m_nLangId = DEF_LANGUAGE
      End Try
    Else
      ' Do nothing, id valid
    End If
    Return m_nLangId
  End Function

  ''' <summary> For given resource id returns localized string </summary>
  Public Function LookupStr(ByVal nResId As Integer, Optional ByVal sDefault As String = "") As String
    Dim nLangId As Integer = DetermineLangId()
    ' For example, 1031 selects German. Any id other than 1031 or 1043 uses the English branch.
    If nLangId = 1031 Then
      ' German
      Select Case nResId
        Case 101
          Return "TelvoTra Archive - Update wird installiert..."
        Case 102
          Return "Update wird installiert. Dies kann einige Minuten dauern..."
      End Select
    ElseIf nLangId = 1043 Then
      ' Dutch
      Select Case nResId
        Case 101
          Return "TelvoTra Archief - Bezig met installeren update..."
        Case 102
          Return "Bezig met installeren update. Een ogenblik geduld a.u.b...."
      End Select

    Else
      ' Default English
      Select Case nResId
        Case 101
          Return "TelvoTra Archive - Installing update..."
        Case 102
          Return "Installing update. This may take a few minutes..."
      End Select
    End If
    ' A resource id with no match in the chosen language returns sDefault, which is empty unless
    ' the caller passes one.
    Return sDefault
  End Function

#End Region

End Module
