Namespace Global.CustomSensors
    ''' <summary>
    ''' What the custom sensors share: the error reply, piped arguments and the help.
    ''' </summary>
    Public Module Globals
        ''' <summary>
        ''' Prints the PRTG error reply with the exception's message. With writeDebug the debug
        ''' lines follow on standard error.
        ''' </summary>
        Public Sub HandleError(ex As Exception, debug As DebugWriter, writeDebug As Boolean)
            Console.Write(New Lordalix.Xml.Prtg(ex.Message, True).ToString())
            If writeDebug Then Console.Error.WriteLine(debug.ToString())
        End Sub

        ''' <summary>
        ''' A lone "-pipe" argument is replaced by the lines read from standard input, as
        ''' Lordalix.Config does. Nothing is left as it is.
        ''' </summary>
        Public Sub CheckPipe(ByRef args As ReadOnlyCollection(Of String), debug As DebugWriter)
            If args Is Nothing Then Return
            Dim given = args.ToArray()
            Dim piped = Lordalix.Config.Config.Instance.prepareArguments(given)
            If piped IsNot given Then
                args = Array.AsReadOnly(piped)
                debug.AppendLine(String.Format("{0} arguments read from standard input", piped.Length), True)
            End If
        End Sub

        ''' <summary>
        ''' A parameter value as the sensor uses it: Nothing becomes empty, surrounding blanks go.
        ''' </summary>
        Public Function FormatString(text As String) As String
            Return If(text, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' Prints the title, the parameters and the channels. With writeDebug the debug lines
        ''' follow on standard error; with exitProgram the program ends here.
        ''' </summary>
        Public Sub ShowHelp(title As String, explanations As List(Of String), debug As DebugWriter, channels As List(Of String), writeDebug As Boolean, exitProgram As Boolean)
            Console.WriteLine(title)
            Console.WriteLine()
            Console.WriteLine("Parameters:")
            For Each explanation In explanations
                Console.WriteLine("  " & explanation)
            Next
            Console.WriteLine()
            Console.WriteLine("Channels:")
            For Each channel In channels
                Console.WriteLine("  " & channel)
            Next
            If writeDebug Then Console.Error.WriteLine(debug.ToString())
            If exitProgram Then Environment.Exit(0)
        End Sub
    End Module
End Namespace
