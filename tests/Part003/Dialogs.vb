Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

Namespace Part003
    ''' <summary>Runs a job of the file sender on a UI thread and answers the windows it opens.</summary>
    Friend Module Dialogs
        ''' <summary>
        ''' Runs job on an STA thread; every 100 ms each open form that is shown is handed to answer,
        ''' which closes or fills it. Exceptions of the job or of answer fail the caller.
        ''' </summary>
        Public Sub RunWithDialogs(ByVal job As Action, ByVal answer As Action(Of Form))
            Dim failure As Exception = Nothing
            Dim body As ThreadStart =
                Sub()
                    Using timer As New System.Windows.Forms.Timer()
                        timer.Interval = 100
                        AddHandler timer.Tick,
                            Sub()
                                Try
                                    For Each form As Form In OwnForms()
                                        If form.Visible Then answer(form)
                                    Next
                                Catch ex As Exception
                                    failure = ex
                                    For Each form As Form In OwnForms()
                                        If form.Modal Then form.Close()
                                    Next
                                End Try
                            End Sub
                        timer.Start()
                        Try
                            job()
                        Catch ex As Exception
                            If failure Is Nothing Then failure = ex
                        End Try
                    End Using
                End Sub
            Dim worker As New Thread(body)
            worker.SetApartmentState(ApartmentState.STA)
            worker.Start()
            If Not worker.Join(60000) Then Throw New TimeoutException("The job did not end: " & String.Join("|", Application.OpenForms.Cast(Of Form).Select(Function(f) f.GetType().Name & ":" & f.Text & ":" & f.Visible & ":" & f.Enabled & ":" & MessageText(f))))
            If failure IsNot Nothing Then Throw New Exception("The job failed", failure)
        End Sub

        ''' <summary>The open forms of the calling thread.</summary>
        Public Function OwnForms() As List(Of Form)
            Return Application.OpenForms.Cast(Of Form).Where(Function(form) Not form.IsDisposed AndAlso Not form.InvokeRequired).ToList()
        End Function

        ''' <summary>The text of a message box (Mono keeps it in a field of its own), else Nothing.</summary>
        Public Function MessageText(ByVal form As Form) As String
            Dim field As FieldInfo = form.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
            If field Is Nothing Then Return Nothing
            Return CStr(field.GetValue(form))
        End Function

        ''' <summary>Calls a private member of an object of the file sender.</summary>
        Public Function CallPrivate(ByVal target As Object, ByVal name As String, ParamArray args() As Object) As Object
            Return target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, args)
        End Function

        Public Function GetField(ByVal owner As Type, ByVal target As Object, ByVal name As String) As Object
            Return owner.GetField(name, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic).GetValue(target)
        End Function
    End Module
End Namespace
