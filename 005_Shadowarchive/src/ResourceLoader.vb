Imports System.Resources

Friend NotInheritable Class ResourceLoader
    Dim MessagesFl As String
    Dim rm As System.Resources.ResourceManager = Nothing
    Dim Log As TelvoTra.Utils.Log = Nothing
    Friend Sub New(ByVal m_sMessages As String, ByVal l As TelvoTra.Utils.Log)
        Log = l
        MessagesFl = m_sMessages
        ' Arguments are base name, resource directory, then resource set type. MessagesFl is the
        ' directory searched for the .resources files.
        rm = System.Resources.ResourceManager.CreateFileBasedResourceManager(StringTable.GetString(1423679464), MessagesFl, Nothing)
    End Sub

    Friend Function GetResourceString(ByVal id As String) As String
        Dim msg As String
        Try
            msg = rm.GetString(id)
        Catch ex As Exception
            If (Not Log Is Nothing) Then
                Log.LogMessage(1, StringTable.GetString(1423695946), ex)
            End If
            If (Not Log Is Nothing) Then
                Log.LogMessage(1, StringTable.GetString(1423695917), id, MessagesFl)
            End If
            msg = id
        End Try
        Return msg
    End Function
End Class
