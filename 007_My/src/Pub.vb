' Common functions needed for update installation.
Public Class Pub

  ''' <summary>Deletes file from disk. Does nothing if file does not exist or cannot be deleted.</summary>
  Public Shared Function TryDelete(ByVal sFileName As String) As Boolean
    ' Returns True only when an existing file was deleted; a missing file also gives False.
    ' Failures are logged, so g_log must be assigned.
    If IO.File.Exists(sFileName) Then
      Try
        IO.File.Delete(sFileName)
        Return True
      Catch ex As Exception
        g_log.LogMessage(1, "Unable to delete file '{0}'! {1}", sFileName, ex)
      End Try
    End If
    Return False
  End Function

  ''' <summary>
  ''' Nothing, non-integer text and out-of-range values give 0, e.g. "42" gives 42, "4.2" gives 0.
  ''' </summary>
  Public Shared Function EInt(ByVal value As Object) As Integer
    Dim nValue As Integer = 0
    Try
      If value IsNot Nothing AndAlso Integer.TryParse(value.ToString, nValue) Then
        Return nValue
      End If
    Catch ex As Exception
    End Try
    Return 0
  End Function
End Class
