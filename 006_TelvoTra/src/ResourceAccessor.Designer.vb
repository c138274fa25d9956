Option Strict On
Option Explicit On

<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
 Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
Friend Module ResourceAccessor

    Private resourceMan As Global.System.Resources.ResourceManager

    Private resourceCulture As Global.System.Globalization.CultureInfo

    Friend Function GetResourceManager() As Global.System.Resources.ResourceManager
        If Object.ReferenceEquals(resourceMan, Nothing) Then
            Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Resources", GetType(ResourceAccessor).Assembly)
            resourceMan = temp
        End If
        Return resourceMan
    End Function

    Friend Function GetResourceCulture() As Global.System.Globalization.CultureInfo
        Return resourceCulture
    End Function

    Friend Sub SetResourceCulture(ByVal value As Global.System.Globalization.CultureInfo)
        resourceCulture = value
    End Sub

End Module
