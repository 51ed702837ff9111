''' <summary>
''' Reads the process command line once, at construction, and keeps only /key=value arguments in a
''' case-insensitive map that callers can query by key or read whole.
''' </summary>
Public Class CommandLineParser
    Private ReadOnly arguments As Dictionary(Of String, String)

    Public Sub New()
        arguments = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Skip(1) drops the first element, the executable path.
        ParseArguments(Environment.GetCommandLineArgs().Skip(1))
    End Sub

    Private Sub ParseArguments(args As IEnumerable(Of String))
        For Each arg In args
            If arg.StartsWith("/") Then
                ' Find first '=' for correct splitting
                Dim index = arg.IndexOf("=")

                ' An index above 1 requires a non-empty key, so "/=x" and a bare "/flag" are
                ' ignored; a repeated key keeps its last value.
                If index > 1 Then
                    Dim key = arg.Substring(1, index - 1).Trim()
                    ' /name="x y" yields x y.
                    Dim value = arg.Substring(index + 1).Trim().Trim(""""c)

                    arguments(key) = value
                End If
            End If
        Next
    End Sub

    Public Function GetValue(key As String) As String
        If arguments.ContainsKey(key) Then
            Return arguments(key)
        End If
        ' An absent key returns Nothing instead of throwing.
        Return Nothing
    End Function

    Public Function Contains(key As String) As Boolean
        Return arguments.ContainsKey(key)
    End Function

    Public ReadOnly Property AllArguments As IReadOnlyDictionary(Of String, String)
        Get
            Return arguments
        End Get
    End Property
End Class
