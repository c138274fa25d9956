''' <summary>Represents list of arguments passed to program as command line arguments.</summary>
Public Class CommandLine
  Protected m_args As List(Of String)
  Protected m_parameters As New Generic.Dictionary(Of String, String)
  Private m_sCommandLine As String

  ReadOnly Property Values() As List(Of String)
    Get
      Return m_args
    End Get
  End Property

  ''' <summary>
  ''' A leading dash is added and the comparison is case-sensitive, so "restore" matches only
  ''' "-restore".
  ''' </summary>
  Public Overridable Function HasArgument(ByVal sArgument As String) As Boolean
    If Not sArgument.StartsWith("-") Then sArgument = "-" & sArgument
    For Each arg As String In m_args
      If arg.Equals(sArgument) Then Return True
    Next
    Return False
  End Function

  ''' <summary>Returns parameter passed to the argument. Eg. if command line is "restore -all", parameter for argument "restore" is "all"</summary>
  Public Overridable Function GetParameter(ByVal sArgument As String) As String
    If Not sArgument.StartsWith("-") Then sArgument = "-" & sArgument
    Dim i As Integer
    ' The next token is returned even if it is another flag, e.g. "-a -b" gives "-b" for "a". An
    ' absent or trailing argument gives an empty string.
    For i = 0 To m_args.Count - 1
      If m_args(i).Equals(sArgument) Then
        If i < m_args.Count - 1 Then
          Return m_args(i + 1)
        Else
          Return String.Empty
        End If
      End If
    Next
    Return String.Empty
  End Function

  Public Overloads Overrides Function ToString() As String
    Try
      ' Only the string constructor keeps the original text; otherwise the tokens are joined with
      ' single spaces.
      If Not String.IsNullOrEmpty(m_sCommandLine) Then
        Return m_sCommandLine
      Else
        If m_args.Count > 0 Then
          Return String.Join(" ", m_args.ToArray)
        Else
          Return String.Empty
        End If
      End If
    Catch ex As Exception
    End Try
    Return String.Empty
  End Function

  Private Sub Init(ByVal args As List(Of String))
    ' The list is stored as passed, so later changes by the caller show up in Values.
    m_args = args
  End Sub
#Region "Constructors"
  ''' <summary>Creates new instance of CommandLine. Command line arguments are passed as list of strings</summary>
  Public Sub New(ByVal commandLineArgs As List(Of String))
    m_sCommandLine = ""
    Init(commandLineArgs)
  End Sub

  ''' <summary>Creates new instance of CommandLine. Command line is passed as one string</summary>
  Public Sub New(ByVal sCommandLine As String)
    Dim args As New List(Of String)
    Dim bWithinQuotes As Boolean
    Dim bracket As Char
    Dim c As Char
    Dim param As String = String.Empty
    m_sCommandLine = sCommandLine
    ' Spaces and tabs split tokens only outside quotes, and each separator adds a token, so
    ' repeated separators give empty entries. A quote of either kind is closed only by the same
    ' kind, so the other kind is literal inside.
    For Each c In sCommandLine.ToCharArray
      If (c.Equals("'"c) Or c.Equals(""""c)) And Not bWithinQuotes Then
        bracket = c
        bWithinQuotes = True
      Else
        If bWithinQuotes Then
          If c.Equals(bracket) Then
            ' A closed quote always gives a token, even when empty, and a following separator adds
            ' another, e.g. "a b" c gives "a b", "", "c".
            args.Add(param)
            param = String.Empty
            bWithinQuotes = False
          Else
            param &= c
          End If
        Else
          ' kot smo zunaj citatov
          If c.Equals(" "c) Or c.Equals(vbTab.Chars(0)) Then
            ' konec parametra
            args.Add(param)
            param = String.Empty
          Else
            param &= c
          End If
        End If
      End If
    Next
    If bWithinQuotes Then
      ' With an unclosed quote, the quote character and the rest are split on spaces, e.g. -x "a b
      ' gives -x, "a and b.
      args.AddRange(String.Concat(bracket.ToString(), param).Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries))
    ElseIf param <> String.Empty Then
      args.Add(param)
    End If
    Init(args)
  End Sub
#End Region


End Class
