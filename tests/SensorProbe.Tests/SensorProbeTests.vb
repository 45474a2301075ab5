''' <summary>
''' Tests the sensor pieces through their console output. One test runs the built SensorProbe.exe
''' under mono with no arguments and expects the help on standard output and exit code 0. Another
''' builds an XMLReturn with each kind of value and compares its XML. The last two redirect the
''' process-wide console streams with SetOut, SetError and SetIn, and never restore them. Those
''' streams check the error reply and its masked debug lines, and then arguments piped through
''' standard input.
''' </summary>
Public Class SensorProbeTests
    ''' <summary>
    ''' The XML reply without its byte order mark, as an element to compare.
    ''' </summary>
    Private Shared Function Reply(text As String) As String
        ' Both sides go through XElement, so layout differences drop out. A leading U+FEFF is
        ' trimmed first, since the reply may start with it.
        Return XElement.Parse(text.TrimStart(ChrW(&HFEFF))).ToString()
    End Function

    <Fact>
    Public Sub ShowsTheHelpAndEndsWithoutArguments()
        ' The path is quoted so that spaces in the base directory survive. UseShellExecute must be
        ' False for output to be redirected.
        Dim start As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SensorProbe.exe") & """") With {
            .RedirectStandardOutput = True, .UseShellExecute = False}
        Using probe = Process.Start(start)
            ' Output is read to the end before waiting, so a full pipe cannot stall the child.
            Dim help = probe.StandardOutput.ReadToEnd()
            probe.WaitForExit()

            Assert.Equal(0, probe.ExitCode)
            Dim nl = Environment.NewLine
            Assert.Equal(0, probe.ExitCode)
            ' Expects ShowHelp's layout: the title, a blank line, "Parameters:", then each entry
            ' indented two spaces.
            Assert.StartsWith("[1462943126]" & nl & nl & "Parameters:" & nl & "  [1462942780]" & nl, help)
            Assert.Contains(nl & "Channels:" & nl & "  [1462940186]" & nl, help)
            Assert.EndsWith(nl & "  [1462940087]" & nl, help)
        End Using
    End Sub

    <Fact>
    Public Sub XmlReturnAddsProbeProgramsKindsOfValues()
        Dim values As New XMLReturn(New DebugWriter())
        values.AddValue("Failures", CUInt(3))
        ' The empty arguments skip the optional parameters in order, so "failing.ovl" lands in
        ' valueLookup, the last one.
        values.AddValue("Failing", 2, , XMLReturn.eUnit.State, , , , , , , , , , "failing.ovl")
        values.AddValue("Since", "91", , XMLReturn.eUnit.Seconds)
        values.AddValue("Ratio", 0.5)
        values.SetText("OK")

        Assert.Equal(4, values.ChannelCount)
        Assert.Equal(<prtg>
                         <result><channel>Failures</channel><value>3</value></result>
                         <result><channel>Failing</channel><unit>Custom</unit><valuelookup>failing.ovl</valuelookup><value>2</value></result>
                         <result><channel>Since</channel><unit>TimeSeconds</unit><value>91</value></result>
                         <result><channel>Ratio</channel><value>0.5</value><float>1</float></result>
                         <text>OK</text>
                     </prtg>.ToString(), Reply(values.ToString()))
    End Sub

    <Fact>
    Public Sub HandleErrorPrintsTheErrorReplyAndHidesSecretsInTheDebugLines()
        Dim output As New IO.StringWriter()
        Dim errors As New IO.StringWriter()
        Console.SetOut(output)
        Console.SetError(errors)
        Dim debug As New DebugWriter()
        debug.Init({"-u=admin", "-p=s3cret"}, {"admin", "s3cret"}, True)

        HandleError(New Exception("Access denied"), debug, True)

        Assert.Equal(<prtg><error>1</error><text>Access denied</text></prtg>.ToString(), Reply(output.ToString()))
        ' Init's argument line is the only debug line. It carries a time stamp, so only its end is
        ' compared.
        Assert.EndsWith(" -u=*** -p=***" & Environment.NewLine, errors.ToString())
    End Sub

    <Fact>
    Public Sub CheckPipeTakesPipedArgumentsAndLeavesOthers()
        Dim debug As New DebugWriter()
        Dim piped = Array.AsReadOnly({"-pipe"})
        Console.SetIn(New IO.StringReader("-a=1" & vbLf & "-b=2" & vbLf))
        CheckPipe(piped, debug)
        ' With another argument beside "-pipe", the collection is expected back as the same
        ' reference.
        Dim given = Array.AsReadOnly({"-pipe", "-a=1"})
        Dim same = given
        CheckPipe(same, debug)
        Dim none As ReadOnlyCollection(Of String) = Nothing
        ' Nothing returns at once and stays Nothing.
        CheckPipe(none, debug)

        Assert.Equal({"-a=1", "-b=2"}, piped)
        Assert.Same(given, same)
        Assert.Null(none)
    End Sub
End Class
