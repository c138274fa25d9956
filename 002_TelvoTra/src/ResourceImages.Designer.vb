Option Strict On
Option Explicit On


'''<summary>
'''  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
 Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
Friend Module ResourceImages
    
    Private resourceMan As Global.System.Resources.ResourceManager
    
    Private resourceCulture As Global.System.Globalization.CultureInfo
    
    '''<summary>
    '''  Gibt die zwischengespeicherte ResourceManager-Instanz zurück, die von dieser Klasse verwendet wird.
    '''</summary>
    Friend Function GetResourceManager() As Global.System.Resources.ResourceManager
        If Object.ReferenceEquals(resourceMan, Nothing) Then
            Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("RalsaVia.Resources", GetType(ResourceImages).Assembly)
            resourceMan = temp
        End If
        Return resourceMan
    End Function
    
    '''<summary>
    '''  Gibt die CurrentUICulture für alle Ressourcenzuordnungen dieser Klasse zurück.
    '''</summary>
    Friend Function GetResourceCulture() As Global.System.Globalization.CultureInfo
        Return resourceCulture
    End Function
    
    '''<summary>
    '''  Überschreibt die CurrentUICulture-Eigenschaft des aktuellen Threads für alle
    '''  Ressourcenzuordnungen, die diese stark typisierte Ressourcenklasse verwenden.
    '''</summary>
    Friend Sub SetResourceCulture(ByVal value As Global.System.Globalization.CultureInfo)
        resourceCulture = value
    End Sub
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Friend Function GetBitmap1() As System.Drawing.Bitmap
        Dim obj As Object = GetResourceManager().GetObject("Btn_Green_A", resourceCulture)
        Return CType(obj,System.Drawing.Bitmap)
    End Function
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Friend Function GetBitmap2() As System.Drawing.Bitmap
        Dim obj As Object = GetResourceManager().GetObject("Btn_Green_B", resourceCulture)
        Return CType(obj,System.Drawing.Bitmap)
    End Function
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Friend Function GetBitmap3() As System.Drawing.Bitmap
        Dim obj As Object = GetResourceManager().GetObject("Btn_Red_A", resourceCulture)
        Return CType(obj,System.Drawing.Bitmap)
    End Function
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Friend Function GetBitmap4() As System.Drawing.Bitmap
        Dim obj As Object = GetResourceManager().GetObject("Btn_Red_B", resourceCulture)
        Return CType(obj,System.Drawing.Bitmap)
    End Function
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Friend Function GetBitmap5() As System.Drawing.Bitmap
        Dim obj As Object = GetResourceManager().GetObject("LogoDordaDor2012", resourceCulture)
        Return CType(obj,System.Drawing.Bitmap)
    End Function
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Friend Function GetBitmap6() As System.Drawing.Bitmap
        Dim obj As Object = GetResourceManager().GetObject("Bitmap6", resourceCulture)
        Return CType(obj,System.Drawing.Bitmap)
    End Function
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Friend Function GetBitmap7() As System.Drawing.Bitmap
        Dim obj As Object = GetResourceManager().GetObject("Bitmap7", resourceCulture)
        Return CType(obj,System.Drawing.Bitmap)
    End Function
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Friend Function GetBitmap8() As System.Drawing.Bitmap
        Dim obj As Object = GetResourceManager().GetObject("Bitmap8", resourceCulture)
        Return CType(obj,System.Drawing.Bitmap)
    End Function
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Friend Function GetBitmap9() As System.Drawing.Bitmap
        Dim obj As Object = GetResourceManager().GetObject("SplashScreen", resourceCulture)
        Return CType(obj,System.Drawing.Bitmap)
    End Function
End Module
