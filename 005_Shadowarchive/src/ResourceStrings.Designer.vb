Option Strict On
Option Explicit On

Imports System

'''<summary>
'''  强类型资源类，用于查找本地化的字符串等。
'''</summary>
<Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
Public Module ResourceStrings
    
    Private resourceMan As Global.System.Resources.ResourceManager
    
    Private resourceCulture As Global.System.Globalization.CultureInfo
    
    '''<summary>
    '''  返回此类使用的缓存的 ResourceManager 实例。
    '''</summary>
    Public Function GetResourceManager() As Global.System.Resources.ResourceManager
        If Object.ReferenceEquals(resourceMan, Nothing) Then
            Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager(StringTable.GetString(1423654707), GetType(ResourceStrings).Assembly)
            resourceMan = temp
        End If
        Return resourceMan
    End Function
    
    '''<summary>
    '''  使用此强类型资源类，为所有资源查找
    '''  重写当前线程的 CurrentUICulture 属性。
    '''</summary>
    Public Function GetCulture() As Global.System.Globalization.CultureInfo
        Return resourceCulture
    End Function
    
    Public Sub SetCulture(ByVal value As Global.System.Globalization.CultureInfo)
        resourceCulture = value
    End Sub
    
    Public Function GetText01() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654685), resourceCulture)
    End Function
    
    Public Function GetText02() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654665), resourceCulture)
    End Function
    
    Public Function GetText03() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654653), resourceCulture)
    End Function
    
    Public Function GetText04() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654622), resourceCulture)
    End Function
    
    Public Function GetText05() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654594), resourceCulture)
    End Function
    
    Public Function GetText06() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654581), resourceCulture)
    End Function
    
    Public Function GetText07() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654566), resourceCulture)
    End Function
    
    Public Function GetText08() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654531), resourceCulture)
    End Function
    
    Public Function GetText09() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654514), resourceCulture)
    End Function
    
    Public Function GetText10() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654493), resourceCulture)
    End Function
    
    Public Function GetText11() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654468), resourceCulture)
    End Function
    
    Public Function GetText12() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654443), resourceCulture)
    End Function
    
    Public Function GetText13() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654427), resourceCulture)
    End Function
    
    Public Function GetText14() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654411), resourceCulture)
    End Function
    
    Public Function GetText15() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654394), resourceCulture)
    End Function
    
    Public Function GetText16() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654385), resourceCulture)
    End Function
    
    Public Function GetText17() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654361), resourceCulture)
    End Function
    
    Public Function GetText18() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654346), resourceCulture)
    End Function
    
    Public Function GetText19() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654331), resourceCulture)
    End Function
    
    Public Function GetText20() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654313), resourceCulture)
    End Function
    
    Public Function GetText21() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654299), resourceCulture)
    End Function
    
    Public Function GetText22() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654294), resourceCulture)
    End Function
    
    Public Function GetText23() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654278), resourceCulture)
    End Function
    
    Public Function GetText24() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654268), resourceCulture)
    End Function
    
    Public Function GetText25() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654255), resourceCulture)
    End Function
    
    Public Function GetText26() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654230), resourceCulture)
    End Function
    
    Public Function GetText27() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654207), resourceCulture)
    End Function
    
    Public Function GetText28() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654168), resourceCulture)
    End Function
    
    Public Function GetText29() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654147), resourceCulture)
    End Function
    
    Public Function GetText30() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654129), resourceCulture)
    End Function
    
    Public Function GetText31() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654104), resourceCulture)
    End Function
    
    Public Function GetText32() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654095), resourceCulture)
    End Function
    
    Public Function GetText33() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654077), resourceCulture)
    End Function
    
    Public Function GetText34() As String
        Return GetResourceManager().GetString(StringTable.GetString(1423654052), resourceCulture)
    End Function
End Module
