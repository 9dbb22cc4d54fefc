' Working replacement for the maker's OrganizicaLib, which can't be had: the command-line reader.

''' <summary>
''' Splits the process's arguments into options ("-Name=Value" or a bare "-Name", names matched
''' without regard to case) and input files (every other argument, in order).
''' </summary>
Public Class CommandLineArgs

    Private ReadOnly Options As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Files As New List(Of String)

    ''' <summary>
    ''' Reads the process's own arguments, or the array handed in.
    ''' </summary>
    Public Sub New(Optional Args() As String = Nothing)
        If Args Is Nothing Then Args = Environment.GetCommandLineArgs().Skip(1).ToArray()
        For Each Arg As String In Args
            If Arg.StartsWith("-") Then
                ' A bare option keeps Nothing as its value.
                Dim Eq As Integer = Arg.IndexOf("="c)
                If Eq < 0 Then
                    Options(Arg.Substring(1)) = Nothing
                Else
                    Options(Arg.Substring(1, Eq - 1)) = Arg.Substring(Eq + 1)
                End If
            Else
                Files.Add(Arg)
            End If
        Next
    End Sub

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return Options.Count = 0 AndAlso Files.Count = 0
        End Get
    End Property

    Public Function Has(Name As String) As Boolean
        Return Options.ContainsKey(Name)
    End Function

    Public Function Value(Name As String, DefaultValue As String) As String
        Dim Text As String = Nothing
        If Options.TryGetValue(Name, Text) AndAlso Text IsNot Nothing Then Return Text
        Return DefaultValue
    End Function

    Public Function IntValue(Name As String, DefaultValue As Integer) As Integer
        Dim Number As Integer
        If Integer.TryParse(Value(Name, Nothing), Number) Then Return Number
        Return DefaultValue
    End Function

    Public Function BoolValue(Name As String, DefaultValue As Boolean) As Boolean
        If Not Has(Name) Then Return DefaultValue
        Dim Text As String = Value(Name, Nothing)
        If Text Is Nothing Then Return True
        Dim Flag As Boolean
        Return If(Boolean.TryParse(Text, Flag), Flag, DefaultValue)
    End Function

    Public ReadOnly Property InputFiles As IEnumerable(Of String)
        Get
            Return Files
        End Get
    End Property

    Public ReadOnly Property InputFileCount As Integer
        Get
            Return Files.Count
        End Get
    End Property

    Public ReadOnly Property InputFile As String
        Get
            Return Files.FirstOrDefault()
        End Get
    End Property

    Public ReadOnly Property OutputFile As String
        Get
            Return Value("Output", Nothing)
        End Get
    End Property

End Class
