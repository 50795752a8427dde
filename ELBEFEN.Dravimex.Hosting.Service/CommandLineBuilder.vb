''' <summary>
''' Reads and builds command lines of "/name:value" and "/name" arguments. A name is matched
''' ignoring case and with or without its trailing colon, so "/LogFile:" and "/LogFile" are the same
''' key. Arguments keep their order; setting a key that is already there replaces its value.
''' </summary>
Friend Class CommandLineBuilder

    Private Class Argument
        Public Name As String
        Public Value As String
    End Class

    Private ReadOnly _args As New List(Of Argument)

    Public Sub New()
    End Sub

    Public Sub New(ByVal args As String())
        AddRange(args)
    End Sub

    Public Sub New(ByVal source As CommandLineBuilder)
        For Each arg As Argument In source._args
            _args.Add(New Argument With {.Name = arg.Name, .Value = arg.Value})
        Next
    End Sub

    ''' <summary>
    ''' The value of the named argument: empty for an argument without a value, Nothing when the
    ''' argument is not there.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal name As String) As String
        Get
            Return GetArgumentValue(name)
        End Get
    End Property

    Public Function GetArgumentValue(ByVal name As String) As String
        Dim arg As Argument = Find(name)
        If arg Is Nothing Then Return Nothing
        Return If(arg.Value, String.Empty)
    End Function

    Public Function Contains(ByVal name As String) As Boolean
        Return Find(name) IsNot Nothing
    End Function

    ''' <summary>
    ''' True when the argument is there and is a flag without a value or holds "True"/"False";
    ''' value then holds it.
    ''' </summary>
    Public Function TryGetBool(ByVal name As String, ByRef value As Boolean) As Boolean
        Dim arg As Argument = Find(name)
        If arg Is Nothing Then Return False
        If String.IsNullOrEmpty(arg.Value) Then
            value = True
            Return True
        End If
        Return Boolean.TryParse(arg.Value, value)
    End Function

    ''' <summary>
    ''' Sets a whole argument such as "/dbsync" or "/run:inproc".
    ''' </summary>
    Public Sub SetArgument(ByVal argument As String)
        Dim name As String = Nothing
        Dim value As String = Nothing
        Split(argument, name, value)
        SetArgument(name, value)
    End Sub

    Public Sub SetArgument(ByVal name As String, ByVal value As Object)
        Dim text As String = Nothing
        If value IsNot Nothing Then text = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        Dim arg As Argument = Find(name)
        If arg Is Nothing Then
            arg = New Argument With {.Name = GetKey(name)}
            _args.Add(arg)
        End If
        arg.Value = text
    End Sub

    Public Sub AddRange(ByVal args As String())
        If args Is Nothing Then Return
        For Each arg As String In args
            SetArgument(arg)
        Next
    End Sub

    Public Function ToArray() As String()
        Dim result As New List(Of String)
        For Each arg As Argument In _args
            result.Add(Format(arg))
        Next
        Return result.ToArray
    End Function

    ''' <summary>
    ''' The arguments as one command line for ProcessStartInfo.Arguments. An argument with spaces or
    ''' quotes is put in quotes as the runtime splits command lines.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New Text.StringBuilder
        For Each arg As String In ToArray()
            If sb.Length > 0 Then sb.Append(" "c)
            sb.Append(Quote(arg))
        Next
        Return sb.ToString
    End Function

    Private Function Find(ByVal name As String) As Argument
        Dim key As String = GetKey(name)
        For Each arg As Argument In _args
            If String.Equals(arg.Name, key, StringComparison.OrdinalIgnoreCase) Then Return arg
        Next
        Return Nothing
    End Function

    Private Shared Function GetKey(ByVal name As String) As String
        If name Is Nothing Then Return String.Empty
        Return name.TrimEnd(":"c)
    End Function

    ''' <summary>
    ''' "/name:value" splits at its first colon; anything else is a name without a value.
    ''' </summary>
    Private Shared Sub Split(ByVal argument As String, ByRef name As String, ByRef value As String)
        Dim i As Integer = -1
        If argument IsNot Nothing AndAlso argument.StartsWith("/") Then i = argument.IndexOf(":"c)
        If i < 0 Then
            name = argument
            value = Nothing
        Else
            name = argument.Substring(0, i)
            value = argument.Substring(i + 1)
        End If
    End Sub

    Private Shared Function Format(ByVal arg As Argument) As String
        If arg.Value Is Nothing Then Return arg.Name
        Return arg.Name & ":" & arg.Value
    End Function

    ''' <summary>
    ''' Backslashes count only before a quote: those are doubled, and so are trailing ones before
    ''' the closing quote.
    ''' </summary>
    Private Shared Function Quote(ByVal arg As String) As String
        If arg.Length > 0 AndAlso arg.IndexOfAny(New Char() {" "c, ControlChars.Tab, """"c}) < 0 Then Return arg
        Dim sb As New Text.StringBuilder("""")
        Dim backslashes As Integer = 0
        For Each c As Char In arg
            If c = "\"c Then
                backslashes += 1
                Continue For
            End If
            If c = """"c Then
                sb.Append("\"c, backslashes * 2 + 1)
            Else
                sb.Append("\"c, backslashes)
            End If
            backslashes = 0
            sb.Append(c)
        Next
        sb.Append("\"c, backslashes * 2)
        sb.Append(""""c)
        Return sb.ToString
    End Function

End Class
