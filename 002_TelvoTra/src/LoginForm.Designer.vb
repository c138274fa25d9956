<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LoginForm
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Friend WithEvents picLogo As PictureBox
    Friend WithEvents lblVersion As Label

    Friend WithEvents loginPanel As Panel
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents txtUserName As TextBox
    Friend WithEvents lblUserName As Label
    Friend WithEvents lblPassword As Label
    Friend WithEvents licenseePanel As Panel
    Friend WithEvents lblLicensee As Label
    Friend WithEvents lblLicensedTo As Label
    Friend WithEvents demoPanel As Panel
    Friend WithEvents btnStart As FlatButton
    Friend WithEvents btnRegister As FlatButton
    Friend WithEvents btnOnline As FlatButton
    Friend WithEvents btnLogin As FlatButton
    Friend WithEvents btnCancelLogin As FlatButton

    Friend WithEvents registrationPanel As Panel
    Friend WithEvents txtRegKey4 As TextBox
    Friend WithEvents txtRegKey3 As TextBox
    Friend WithEvents txtRegKey2 As TextBox
    Friend WithEvents txtRegKey1 As TextBox
    Friend WithEvents btnRegCancel As FlatButton
    Friend WithEvents btnRegOK As FlatButton
    Friend WithEvents lblRegTitle As Label
    Friend WithEvents chkClaimOcr As CheckBox
    Friend WithEvents txtRegKey5 As TextBox
    Friend WithEvents lblRegInfo As Label
    Friend WithEvents txtRegCompany As TextBox
    Friend WithEvents lblRegKey As Label
    Friend WithEvents lblRegCompany As Label
End Class
