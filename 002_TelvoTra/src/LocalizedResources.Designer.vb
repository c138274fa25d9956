'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
<Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
 Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
Friend Module LocalizedResources

    Private resourceMan As Global.System.Resources.ResourceManager

    Private resourceCulture As Global.System.Globalization.CultureInfo

    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    Friend Function GetResourceManager() As Global.System.Resources.ResourceManager
        If Object.ReferenceEquals(resourceMan, Nothing) Then
            Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager(StringResources.DecodeString(1342544407), GetType(LocalizedResources).Assembly)
            resourceMan = temp
        End If
        Return resourceMan
    End Function

    Friend Function GetResourceCulture() As Global.System.Globalization.CultureInfo
        Return resourceCulture
    End Function

    '''<summary>
    '''  Overrides the current thread's CurrentUICulture property for all
    '''  resource lookups using this strongly typed resource class.
    '''</summary>
    Friend Sub SetResourceCulture(ByVal value As Global.System.Globalization.CultureInfo)
        resourceCulture = value
    End Sub

    Friend Function GetMessage() As String
        Return GetResourceManager().GetString(StringResources.DecodeString(1342519854), resourceCulture)
    End Function

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
    '''</summary>
    Friend Function GetAppIcon() As System.Drawing.Icon
        Dim obj As Object = GetResourceManager().GetObject(StringResources.DecodeString(1342519813), resourceCulture)
        Return CType(obj, System.Drawing.Icon)
    End Function

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
    '''</summary>
    Friend Function GetAboutIcon() As System.Drawing.Icon
        Dim obj As Object = GetResourceManager().GetObject(StringResources.DecodeString(1342520057), resourceCulture)
        Return CType(obj, System.Drawing.Icon)
    End Function
End Module
