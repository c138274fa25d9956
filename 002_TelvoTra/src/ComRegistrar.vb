' Writes and removes the COM registry entries for a Windows Forms control type under
' HKEY_CLASSES_ROOT\CLSID\{guid}. Both public routines first check that the type is not Nothing
' and derives from Control, then work on the key named by the type's GUID in braces form.
' Registration fills the Control, MiscStatus, ToolboxBitmap32, TypeLib and Version subkeys of an
' existing CLSID key, while unregistration deletes the whole key tree. A failure in either routine
' goes to ReportErrorDuringRegistration, which wraps and logs it instead of passing it to the
' caller.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Reflection


Friend Module ComRegistrar

    Public Sub RegisterType(ByVal controlType As Type)
        Dim routineName As String = "RegisterClass"

        Try
            '' Base registration.
            ValidateNotNull(controlType, routineName)
            ValidateControlType(controlType)

            ' Build the key name.
            Dim clsidKeyName As String = "CLSID\" & controlType.GUID.ToString("B")

            ' The CLSID key is opened writable, not created, so it must already exist; if it is
            ' absent, key is Nothing and the next call throws, which ends in the error report.
            Using key As RegistryKey = Registry.ClassesRoot.OpenSubKey(clsidKeyName, True)
                Using controlKey As RegistryKey = key.OpenSubKey("Control", True)

                    ' An existing Control subkey gets its default value set to deploytk.dll in the
                    ' system directory; CreateSubKey below makes sure the subkey exists either
                    ' way.
                    If Not controlKey Is Nothing Then
                        controlKey.SetValue(Nothing, Environment.SystemDirectory & "\deploytk.dll")
                    End If
                End Using


                ' Create Control subkey.
                Using key.CreateSubKey("Control")
                    ' There's nothing here we need to add ... we just
                    ' need to create the key to make sure it gets saved
                    ' when the code exits.
                End Using


                ' Create MiscStatus subkey.
                Using newKey As RegistryKey = _
                    key.CreateSubKey("MiscStatus")

                    Dim miscStatus As Integer = 131473
                    newKey.SetValue(String.Empty, miscStatus.ToString(), _
                        RegistryValueKind.String)
                End Using

                ' Create the ToolboxBitmap32 subkey.
                Using newKey As RegistryKey = _
                    key.CreateSubKey("ToolboxBitmap32")
                    ' Set the default value.
                    newKey.SetValue(String.Empty, Assembly.GetExecutingAssembly.Location & ",-137", _
                        RegistryValueKind.String)
                End Using


                ' Create the TypeLib subkey.
                Using newKey As RegistryKey = _
                    key.CreateSubKey("TypeLib")
                    ' The TypeLib default value is the type library GUID derived from the
                    ' control's assembly, in braces form.
                    Dim libid As Guid = _
                        Marshal.GetTypeLibGuidForAssembly(controlType.Assembly)

                    newKey.SetValue(String.Empty, libid.ToString("B"), _
                        RegistryValueKind.String)
                End Using


                ' Create the version subkey.
                Using newKey As RegistryKey = _
                    key.CreateSubKey("Version")

                    Dim versionMajor As Integer
                    Dim versionMinor As Integer
                    ' Major and minor come back through ByRef arguments; for 1 and 0 the Version
                    ' value becomes "1.0".
                    Marshal.GetTypeLibVersionForAssembly(controlType.Assembly, _
                        versionMajor, versionMinor)

                    newKey.SetValue(String.Empty, _
                        String.Format("{0}.{1}", versionMajor, _
                        versionMinor))
                End Using
            End Using
        Catch ex As Exception
            ReportErrorDuringRegistration(SR.RegistrationFailed, _
                controlType, ex)
        End Try
    End Sub

    Public Sub UnregisterType(ByVal controlType As Type)
        Dim routineName As String = "UnregisterClass"

        Try
            '' Base unregistration.
            ValidateNotNull(controlType, routineName)
            ValidateControlType(controlType)

            ' Build the key name.
            Dim clsidKeyName As String = "CLSID\" & controlType.GUID.ToString("B")
            ' DeleteSubKeyTree removes the key with all its subkeys and throws when the key does
            ' not exist, which is then reported like any other failure.
            Registry.ClassesRoot.DeleteSubKeyTree(clsidKeyName)

        Catch ex As Exception
            ReportErrorDuringRegistration(SR.UnregistrationFailed, _
                controlType, ex)
        End Try

    End Sub

    Private Sub ValidateNotNull( _
        ByVal value As Type, _
        ByVal routineName As String)
        ' routineName becomes the exception's parameter name, so the report shows which routine
        ' got the null type.
        If value Is Nothing Then
            Throw New ArgumentException( _
                SR.ArgumentNull, routineName)
        End If
    End Sub

    Private Sub ValidateControlType(ByVal controlType As Type)
        ' Make sure the type is a control ....
        If Not GetType(System.Windows.Forms.Control).IsAssignableFrom(controlType) Then
            Throw New ArgumentException( _
                SR.MustInheritFromControl)
        End If
    End Sub

    Private Sub ReportErrorDuringRegistration( _
        ByVal message As String, _
        ByVal controlType As Type, _
        ByVal inner As Exception)
        ' The wrapped ComRegistrationException is thrown and caught inside this routine, so it is
        ' written to the application log and never reaches the caller of RegisterType or
        ' UnregisterType. When the type is known, its full name is added on a new line.
        Try
            ' Try to build a good error message.
            If controlType IsNot Nothing Then
                message = message & Environment.NewLine & _
                    String.Format(SR.TypeBeingRegistered, controlType.FullName)
            End If

            ' Report the exception.
            Throw New ComRegistrationException(message, inner)
        Catch ex As Exception
            My.Application.Log.WriteException(ex)
        End Try
    End Sub
End Module
