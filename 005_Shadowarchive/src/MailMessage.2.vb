Partial Public NotInheritable Class MailMessage

#Region "strukturen"

    ''' <summary>
    ''' Records one link moved out of the body file: its new short name and where that name starts
    ''' in the body text.
    ''' </summary>
    Public NotInheritable Class LinkedImage
#Region "strukturen"
        Private _name As String ' Neue abgekürzte Datei
        ''' <summary>
        ''' Receives the path the file was moved to.
        ''' </summary>
        Private _pfnm As String 'Alter Pfad
        Private _convert As MailMessage
        Private _positi As Integer 'Textposition
#End Region

#Region "Properties"
        ''' <summary>Name der verlinkten Datei</summary>
        ''' <value>Extrahierter und gekürzter Name</value>
        ''' <returns>Extrahierter und gekürzter Name</returns>
        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        ''' <summary>Position des Namens im Body</summary>
        Public Property Position As Integer
            Get
                Return _positi
            End Get
            Set(value As Integer)
                _positi = value
            End Set
        End Property

#End Region

        Friend Sub New(convert As MailMessage, name As String, pfnm As String, po As Integer)
            Me._convert = convert
            Me._name = name
            Me._pfnm = pfnm
            Me._positi = po
        End Sub
    End Class

    ''' <summary>
    ''' Beinhaltet Pfad und Namen für Geparkte Dateien
    ''' </summary>
    Public NotInheritable Class TempFile
#Region "Properties"
        Private _newname As String
        Private _oldname As String
        Friend Sub New(_l As String, _oln As String)
            Me._newname = _l
            Me._oldname = _oln
        End Sub
        ''' <summary>Aktueller Pfad der Datei</summary>
        Public ReadOnly Property CurrentPath As String
            Get
                Return _newname
            End Get
        End Property
#End Region
    End Class

#End Region

End Class
