Imports System.Data.SQLite
Imports System.IO

''' <summary>
''' Builds the connection string of a SQLite database file from its folder and file name.
''' </summary>
Friend NotInheritable Class LocalizedText

    Friend Shared Function BuildConnectionString(ByVal folder As String, ByVal fileName As String) As String
        Return New SQLiteConnectionStringBuilder() With {.DataSource = Path.Combine(folder, fileName)}.ToString
    End Function

End Class

''' <summary>
''' The tray's icon: the system's plain application icon.
''' </summary>
Friend NotInheritable Class AppIcons

    Friend Shared Function GetTrayIcon() As Icon
        Return SystemIcons.Application
    End Function

End Class

''' <summary>
''' Shows the batch question (frmClassifierMessage) at the given bounds over the owner window
''' without blocking: the caller polls IsShowing until it closes, then reads Result.
''' </summary>
Friend NotInheritable Class AlertDialog

    Private m_frmMessage As New TelvoTra.frmClassifierMessage()

    Friend Sub New(ByVal owner As IntPtr, ByVal bounds As Rectangle, ByVal tray As ClassifierTrayApp)
        m_frmMessage.StartPosition = FormStartPosition.Manual
        m_frmMessage.Bounds = bounds
        m_frmMessage.TopMost = True
        m_frmMessage.Show(NativeWindow.FromHandle(owner))
    End Sub

    Friend Function IsShowing() As Boolean
        Return m_frmMessage.Visible
    End Function

    Friend ReadOnly Property Result() As DialogResult
        Get
            Return m_frmMessage.DialogResult
        End Get
    End Property

End Class

Namespace TelvoTra

    ''' <summary>
    ''' Asks whether a large batch of items is to be classified now: OK goes on, Cancel pauses the
    ''' queue.
    ''' </summary>
    Friend Class frmClassifierMessage
        Inherits Form

        Public Sub New()
            Dim lblMessage As New Label() With {.Text = "Many items wait to be classified. Classify them now?", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
            Dim btnOK As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Left}
            Dim btnCancel As New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Right}
            Dim pnlButtons As New Panel() With {.Dock = DockStyle.Bottom, .Height = btnOK.Height}
            pnlButtons.Controls.AddRange(New Control() {btnOK, btnCancel})
            Controls.AddRange(New Control() {lblMessage, pnlButtons})
            AddHandler btnOK.Click, AddressOf Button_Click
            AddHandler btnCancel.Click, AddressOf Button_Click
            AcceptButton = btnOK
            CancelButton = btnCancel
            FormBorderStyle = FormBorderStyle.FixedDialog
            ClientSize = New Size(360, 120)
            Text = Application.ProductName
        End Sub

        ''' <summary>
        ''' A modeless form is not closed by its buttons' DialogResult, so each button closes it.
        ''' </summary>
        Private Sub Button_Click(ByVal sender As Object, ByVal e As EventArgs)
            Close()
        End Sub

    End Class

End Namespace
