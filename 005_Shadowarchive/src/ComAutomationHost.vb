' Drives a COM automation object, created late-bound from a ProgID, through a fixed sequence of
' reflected property sets and method calls that turn one input file into an output file. Connect
' and RunScript both go through initExtractEngine, which creates the object once and keeps it in
' wmpl. RunScript then reads two sub-objects, starts work on one and passes the output path to the
' other. It polls a numeric state until it drops to zero. Dispose waits on the same state, calls a
' final method, releases the COM object and clears wmpl so the next call creates a new one.
Imports System.Threading

Public NotInheritable Class ComAutomationHost
    Inherits ComHostBase

    ''' <summary>
    ''' The late-bound COM object used by every method; Nothing means it is not yet created or was
    ''' already released by Dispose.
    ''' </summary>
    Dim wmpl As Object = Nothing
    Private Shared logger As TelvoTra.Utils.Log

    Friend Overrides Function Connect() As Boolean
        Return initExtractEngine()
    End Function

    Friend Overrides Function ParseBoolean(ByVal value As String) As Boolean
        Dim res As Boolean = False

        ' Upper-casing first makes the match case-insensitive against the five table strings; any
        ' other text gives False, and a Nothing value throws here.
        value = value.ToUpper()
        If value.Equals(StringTable.GetString(1423647691)) OrElse value.Equals(StringTable.GetString(1423647686)) OrElse value.Equals(StringTable.GetString(1423647666)) Or value.Equals(StringTable.GetString(1423647657)) OrElse value.Equals(StringTable.GetString(1423647652)) Then
            res = True
        End If


        Return res
    End Function


    Private Function initExtractEngine() As Boolean
        Dim res As Boolean = True
        ' An existing object is reused as is, so the three properties are set only once per
        ' created instance.
        If wmpl Is Nothing Then
            Dim initArgs(0) As Object
            Dim wmpType As Type = ComActivation.GetTypeFromProgID(StringTable.GetString(1423647635))

            ' An unregistered ProgID gives Nothing rather than an exception, and that case is
            ' logged and reported as False; exceptions from CreateInstance are not caught here.
            If (wmpType Is Nothing) Then
                logger.LogMessage(1, StringTable.GetString(1423651643), StringTable.GetString(1423647635))
                res = False
            Else

                wmpl = Activator.CreateInstance(wmpType)
                initArgs(0) = False
                wmpl.GetType().InvokeMember(StringTable.GetString(1423651613), Reflection.BindingFlags.SetProperty, Nothing, wmpl, initArgs)
                initArgs(0) = False
                wmpl.GetType().InvokeMember(StringTable.GetString(1423647610), Reflection.BindingFlags.SetProperty, Nothing, wmpl, initArgs)

                initArgs(0) = False
                wmpl.GetType().InvokeMember(StringTable.GetString(1423647598), Reflection.BindingFlags.SetProperty, Nothing, wmpl, initArgs)

            End If


        End If
        Return res
    End Function

    Friend Overloads Function RunScript(ByVal fnAudio As String, ByVal outputMp3 As String) As Boolean
        Dim args() As Object = New Object(0) {}
        Dim result As Boolean = True

        ' The result is ignored: if creation failed, wmpl stays Nothing, the next line throws, and
        ' the Catch returns False.
        Me.initExtractEngine()

        Try


            Dim ad As Object = wmpl.GetType().InvokeMember(StringTable.GetString(1423647571), Reflection.BindingFlags.GetProperty, Nothing, wmpl, Nothing)

            Dim adtype As Type = ad.GetType()


            args = New Object(3) {fnAudio, False, True, Nothing}
            Dim st As Object = adtype.InvokeMember(StringTable.GetString(1423651583), Reflection.BindingFlags.InvokeMethod, Nothing, ad, args)
            Dim sttype As Type = st.GetType()

            Dim std As Object = wmpl.GetType().InvokeMember(StringTable.GetString(1423647555), Reflection.BindingFlags.GetProperty, Nothing, wmpl, Nothing)
            Dim stdtype As Type = std.GetType()

            args = New Object(1) {outputMp3, 1}
            Dim result1() As String = {StringTable.GetString(1423647539), StringTable.GetString(1423647533)}

            ' The two table strings are passed as named parameters, so outputMp3 and 1 bind to
            ' parameters by those names rather than by position.
            stdtype.InvokeMember(StringTable.GetString(1423647496), Reflection.BindingFlags.InvokeMethod, Nothing, std, args, Nothing, Nothing, result1)

            args = New Object(0) {True}
            sttype.InvokeMember(StringTable.GetString(1423651562), Reflection.BindingFlags.InvokeMethod, Nothing, st, args)


            Dim openState As Integer = CType(wmpl.GetType().InvokeMember(StringTable.GetString(1423647485), Reflection.BindingFlags.GetProperty, Nothing, wmpl, Nothing), Integer)
            ' Waits as long as the state value stays above zero, checking every 250 ms; only then
            ' is the second call on st made, with False.
            While (openState > 0)
                System.Threading.Thread.Sleep(250)
                openState = CType(wmpl.GetType().InvokeMember(StringTable.GetString(1423647485), Reflection.BindingFlags.GetProperty, Nothing, wmpl, Nothing), Integer)
            End While

            args = New Object(0) {False}
            sttype.InvokeMember(StringTable.GetString(1423651557), Reflection.BindingFlags.InvokeMethod, Nothing, st, args)

        Catch ex As Exception
            logger.LogMessage(1, StringTable.GetString(1423647452), fnAudio, Thread.CurrentThread.ManagedThreadId, ex)

            result = False
            ' Returns at once when wmpl is Nothing, as in the failed-creation case; otherwise it
            ' releases the object so the next RunScript starts from a new one.
            Me.Dispose()

        End Try

        Return result
    End Function

    Friend Overloads Sub Dispose()
        If wmpl Is Nothing Then
            Return
        End If
        Try
            Dim openState As Integer = CType(wmpl.GetType().InvokeMember(StringTable.GetString(1423647485), Reflection.BindingFlags.GetProperty, Nothing, wmpl, Nothing), Integer)
            While (openState > 0)
                System.Threading.Thread.Sleep(250)
                openState = CType(wmpl.GetType().InvokeMember(StringTable.GetString(1423647485), Reflection.BindingFlags.GetProperty, Nothing, wmpl, Nothing), Integer)
            End While

            wmpl.GetType().InvokeMember(StringTable.GetString(1423651465), Reflection.BindingFlags.InvokeMethod, Nothing, wmpl, Nothing)
        Catch ex As Exception
            logger.LogMessage(1, StringTable.GetString(1423647383), ex.ToString())
        End Try


        ' Sits outside the Try, so the release and the clearing of wmpl still happen when the
        ' waiting or the final call above throws.
        Runtime.InteropServices.Marshal.FinalReleaseComObject(wmpl)

        wmpl = Nothing
    End Sub

    Shared Sub New()
        logger = New TelvoTra.Utils.Log(GetType(ComAutomationHost))
    End Sub
End Class
