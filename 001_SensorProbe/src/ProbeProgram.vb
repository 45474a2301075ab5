' Reads command-line switches into module fields, runs WMI queries against the namespace built
' from DefaultContext, and reports the first returned object as XML channels through XMLReturn.
' ParseCommands must run first, because every later step reads the fields it fills. Main then
' takes one of two paths: test mode prints a de-duplicated, joined list of one property, and the
' normal path calls ProcessData. Both paths get their data from GetWmiObjects, which returns
' Nothing when the query fails. Every exception ends in HandleError, which receives the shared
' DebugOut.
Imports System.Management
Imports CustomSensors
Imports CustomSensors.Globals

Friend Module ProbeProgram
    ''' <summary>
    ''' DebugOut is shared by the XML writer, the debug trace and the error handler, so it must
    ''' exist before XmlOut is built from it.
    ''' </summary>
    Private ReadOnly DebugOut As New CustomSensors.DebugWriter
    Private ReadOnly XmlOut As New CustomSensors.XMLReturn(DebugOut)
    '_____________________________________________________________________________________________
    ' Contains commandline parameters
    Private Username As String = String.Empty
    Private Password As String = String.Empty
    ''' <summary>
    ''' Required: ParseCommands calls ShowHelp when it is empty, and GetWmiObjects puts it into
    ''' every scope path.
    ''' </summary>
    Private DefaultContext As String = String.Empty
    ''' <summary>
    ''' When not empty, ProcessData uses a second query format that carries this value in upper
    ''' case.
    ''' </summary>
    Private DCName As String = String.Empty
    ''' <summary>
    ''' Read only when FilterID is 4, and then only if a value was given.
    ''' </summary>
    Private ExcludeChildren As String = String.Empty
    Private TestMode As Boolean = False
    ''' <summary>
    ''' Only the length of this array is used, as the upper bound for FilterID, so adding entries
    ''' widens the allowed range.
    ''' </summary>
    Private ReadOnly Filter As String() = {g.bp(1462940797), g.bp(1462940769), g.bp(1462940764), g.bp(1462940739), g.bp(1462940734)}
    ''' <summary>
    ''' Defaults to 4 and is clamped to the range 1 to Filter.Length after parsing.
    ''' </summary>
    Private FilterID As Integer = 4
    '_____________________________________________________________________________________________
    <STAThread>
    Public Sub Main()
        ' Any exception from parsing, test output or processing is passed to HandleError with the
        ' shared DebugOut.
        Try
            ParseCommands()
            'Test mode mode outputs
            If TestMode Then
                ' Test mode prints the joined list and skips ProcessData, so no XML is written.
                OutPut()
                Exit Sub
            End If

            ProcessData()
        Catch ex As Exception
            HandleError(ex, DebugOut, False)
        End Try
    End Sub
    '_____________________________________________________________________________________________
    Private Sub ParseCommands()
        Dim Commandline = My.Application.CommandLineArgs
        CheckPipe(Commandline, DebugOut)
        ' No input parameter, exit
        If Commandline Is Nothing Then
            ShowHelp()
        End If
        ' Each argument is checked three separate ways: as an exact test-mode switch, by a
        ' four-character prefix and by a three-character prefix; a later duplicate switch
        ' overwrites an earlier value.
        For Each argument In Commandline
            If argument = g.bp(1462940709) Then
                TestMode = True
            End If

            ' The length must exceed the prefix so that a value follows it. When TryParse fails it
            ' sets FilterID to 0, and the clamp below then raises that to 1.
            If argument.Length > 4 Then
                Select Case argument.Substring(0, 4)
                    Case g.bp(1462940700), g.bp(1462940681)
                        Integer.TryParse(argument.Substring(4), FilterID)
                End Select
            End If

            ' The value is everything after the three-character prefix, kept exactly as typed.
            If argument.Length > 3 Then
                Select Case argument.Substring(0, 3)
                    Case g.bp(1462940674), g.bp(1462940924)
                        ExcludeChildren = argument.Substring(3)
                    Case g.bp(1462940918), g.bp(1462940896)
                        Username = argument.Substring(3)
                    Case g.bp(1462940890), g.bp(1462940884)
                        Password = argument.Substring(3)
                    Case g.bp(1462940878), g.bp(1462940856)
                        DefaultContext = argument.Substring(3)
                    Case g.bp(1462940850), g.bp(1462940844)
                        DCName = argument.Substring(3)
                End Select
            End If
        Next
        'Init Output class and check authentication usage
        DebugOut.Init(Commandline, New String() {Username, Password}, True)

        'Locals
        If DefaultContext = String.Empty Then
            ' DebugOut.Init has already run at this point, and it received the password before
            ' FormatString changed it.
            ShowHelp()
        End If

        'Set default filter
        If FilterID < 1 Then FilterID = 1
        ' Example: a switch value of 0 becomes 1, and 9 becomes 5 with five filter entries.
        If FilterID > Filter.Length Then FilterID = Filter.Length

        'Format the password
        Password = FormatString(Password)
    End Sub
    '_____________________________________________________________________________________________
    Private Sub OutPut()
        'Declarations 
        Dim DCList As New List(Of String)

        ' Test-mode path. A Nothing result means the query failed inside GetWmiObjects, and it is
        ' reported as the same error ProcessData raises.
        Dim objs As ManagementObjectCollection = GetWmiObjects(g.bp(1462940838), g.bp(1462941053))
        If objs Is Nothing Then Throw New Exception(String.Format(g.bp(1462940008), DefaultContext))

        'Parse Data from Management Object
        'Loop through all DCs and extract results from them
        For Each MOItem As ManagementObject In objs
            ' Keeps the first-seen order and drops repeated values before the list is joined.
            If Not DCList.Contains(CStr(MOItem.Item(g.bp(1462941005)))) Then DCList.Add(CStr(MOItem.Item(g.bp(1462941005))))
        Next
        ' Format list to comma separated list
        Console.WriteLine(String.Join(g.bp(1462940991), DCList.ToArray))
    End Sub

    ''' <summary>
    ''' The scope path is a fixed prefix plus DefaultContext plus TargetClass. Credentials are
    ''' applied only when a username was given. A failed query is logged and returns Nothing, but a
    ''' timeout is rethrown.
    ''' </summary>
    Private Function GetWmiObjects(ByVal TargetClass As String, ByVal Query As String) As ManagementObjectCollection
        'Connects to the DC, retrieves and returns the output.

        DebugOut.AppendLine(String.Format(g.bp(1462940983), Query), True)
        'Management objects collection to be filled as query output
        Dim moc As ManagementObjectCollection
        'Set WMI connection options
        Dim connOptions As New ConnectionOptions
        'If credentials are needed, use them
        'Otherwise perform impersonation
        If Username.Length > 0 Then
            connOptions.Username = Username
            connOptions.Password = Password
            ' Impersonation is set only together with explicit credentials; without a username,
            ' the default ConnectionOptions are used.
            connOptions.Impersonation = ImpersonationLevel.Impersonate
        End If
        'WMI Timeout must be set on connection options too (otherwise does not take effect)
        connOptions.Timeout = New TimeSpan(0, 0, 10)

        'Build a scope that is connected to the given DC
        Dim mScope As New ManagementScope(g.bp(1462940948) + DefaultContext + TargetClass, connOptions)
        'Try to connect to the target DC/namespace
        Try
            mScope.Connect()
        Catch ex As ManagementException
            ' The fallback scope has no options, so it drops both the credentials and the
            ' 10-second timeout. If this second Connect fails, the exception reaches Main's
            ' handler.
            mScope = New ManagementScope(g.bp(1462940948) + DefaultContext + TargetClass)
            mScope.Connect()
        Catch ex As TimeoutException
            ' A connect timeout is rethrown as a plain Exception carrying the query. Other
            ' exception types from Connect propagate unchanged.
            Throw New Exception(String.Format(g.bp(1462940943), Query))
        End Try

        'Build query for data retrieval
        Dim oEnumOptions As New EnumerationOptions With {.ReturnImmediately = False}
        'Build search to be executed from the scope (dc+query) enumeration options and query
        Dim mgmtSearch As New ManagementObjectSearcher(mScope, New ObjectQuery(Query), oEnumOptions)
        'WMI Timeout must be set again (otherwise it does not take effect)
        mgmtSearch.Options.Timeout = New TimeSpan(0, 0, 10) ' 10 second timeout

        ' With ReturnImmediately off, Get blocks until the results are complete, so query errors
        ' show up here and not later during enumeration.
        Try
            DebugOut.AppendLine(String.Format(g.bp(1462941166), Query), True)
            ' Ignore potential warning
            moc = mgmtSearch.Get
        Catch ex As TimeoutException
            Throw New Exception(String.Format(g.bp(1462940943), Query))
        Catch ex As Exception
            DebugOut.AppendLine(ex.Message, True)
            ' Callers must check for Nothing; ProcessData does this through the Count call in a
            ' Try block.
            moc = Nothing
        End Try

        Return moc
    End Function
    '_____________________________________________________________________________________________
    Private Sub ProcessData()
        ' dtSample starts as the local clock and is replaced by the first time object returned, if
        ' there is one.
        DebugOut.AppendLine(g.bp(1462941135), True)
        'kick off error processing
        Dim dtSample As DateTime = Date.Now

        Try
            Dim TimeObjs As ManagementObjectCollection = GetWmiObjects(g.bp(1462941081), g.bp(1462941067))
            If TimeObjs IsNot Nothing Then
                DebugOut.AppendLine(g.bp(1462941292), True)
                For Each TimeItem As ManagementObject In TimeObjs
                    DebugOut.AppendLine(TimeItem.Item(g.bp(1462941262)).ToString & g.bp(1462941243) & TimeItem.Item(g.bp(1462941235)).ToString & g.bp(1462941243) & TimeItem.Item(g.bp(1462941231)).ToString & g.bp(1462941243) & TimeItem.Item(g.bp(1462941209)).ToString & g.bp(1462941243) & TimeItem.Item(g.bp(1462941202)).ToString & g.bp(1462941243) & TimeItem.Item(g.bp(1462941185)).ToString & g.bp(1462941243), True)
                    ' The six properties are read as UTC parts and converted to local time; Exit
                    ' For means only the first object counts. A bad value throws, is caught below,
                    ' and leaves dtSample at Date.Now.
                    dtSample = New DateTime(CInt(TimeItem.Item(g.bp(1462941262))), CInt(TimeItem.Item(g.bp(1462941235))), CInt(TimeItem.Item(g.bp(1462941231))), CInt(TimeItem.Item(g.bp(1462941209))), CInt(TimeItem.Item(g.bp(1462941202))), CInt(TimeItem.Item(g.bp(1462941185))))
                    dtSample = TimeZoneInfo.ConvertTimeFromUtc(dtSample, TimeZoneInfo.Local)
                    Exit For
                Next
            Else
                DebugOut.AppendLine(g.bp(1462941436), True)
            End If
        Catch ex As Exception
            DebugOut.AppendLine(g.bp(1462941414), True)
            DebugOut.AppendLine(ex.Message, True)
        End Try
        DebugOut.AppendLine(g.bp(1462941372), True)

        'Default value for failureTime
        Dim keyProp As String = g.bp(1462941337)
        ' The DCName format replaces the base query and does not add to it.
        Dim Query As String = String.Format(g.bp(1462941645), keyProp)
        'If a specific DC is querried for then alter the query
        If DCName <> String.Empty Then Query = String.Format(g.bp(1462941605), keyProp, DCName.ToUpper)
        'Set filter and Check WMI connection
        Select Case FilterID
            ' FilterID is always 1 to 5 after parsing, so one case always appends its fragment;
            ' case 4 adds nothing when ExcludeChildren is empty.
            Case 1
                Query += g.bp(1462939749)
            Case 2
                Query += g.bp(1462939689)
            Case 3
                Query += g.bp(1462939652)
            Case 4
                If ExcludeChildren <> String.Empty Then
                    Query += String.Format(g.bp(1462939851), ExcludeChildren)
                End If
            Case 5
                Query += g.bp(1462939813)
        End Select
        Dim objs As ManagementObjectCollection = GetWmiObjects(g.bp(1462940838), Query)
        Try
            ' Reading Count forces the query to run. When objs is Nothing, the resulting exception
            ' is turned into the same error as the failed-query path.
            Dim ItemCount As Integer = objs.Count
        Catch e As Exception
            DebugOut.AppendLine(e.Message, True)
            Throw New Exception(String.Format(g.bp(1462940008), DefaultContext))
        End Try

        DebugOut.AppendLine(g.bp(1462939967), True)
        Dim DCObjs As ManagementObjectCollection = GetWmiObjects(g.bp(1462940838), g.bp(1462939930))
        If DCObjs Is Nothing Then Throw New Exception(String.Format(g.bp(1462940008), DefaultContext))
        ' The object count from this second query becomes its own channel.
        Dim DCCount As Integer = DCObjs.Count
        DebugOut.AppendLine(g.bp(1462940147), True)

        'Parse Data from Management Object
        Dim ServerList As New List(Of String)
        'Loop through all DCs and extract results from them
        For Each MOItem As ManagementObject In objs
            ' ServerList is empty only before the first add below, so channels come from the first
            ' object alone; later objects only add their values to the list.
            If ServerList.Count = 0 Then
                XmlOut.AddValue(g.bp(1462940123), MOItem.Item(g.bp(1462940096)))
                ' ConIf maps the boolean to state 2 for True and 1 for False; a missing property
                ' converts to False, giving 1.
                XmlOut.AddValue(g.bp(1462940087), ConIf(CBool(MOItem.Item(g.bp(1462940053))), 2, 1), , XMLReturn.eUnit.State, , , , , , , , , , g.bp(1462940286))
                XmlOut.AddValue(g.bp(1462940235), ConIf(CBool(MOItem.Item(g.bp(1462940211))), 2, 1), , XMLReturn.eUnit.State, , , , , , , , , , g.bp(1462940286))
                XmlOut.AddValue(g.bp(1462940186), MOItem.Item(g.bp(1462940410)))
                XmlOut.AddValue(g.bp(1462940381), MOItem.Item(g.bp(1462940340)))
                XmlOut.AddValue(g.bp(1462940303), DCCount)
                'Last replication
                Dim cyDateFormatStringEXT As String = g.bp(1462940494)
                ' The text before the first dot is parsed with the format string and the current
                ' culture. Example: with dtSample at 10:00:30 and a parsed time of 10:00:00, the
                ' channel value is 30.
                Dim cyTime As DateTime = DateTime.ParseExact(CStr(MOItem.Item(g.bp(1462940514))).Split(CChar("."))(0), cyDateFormatStringEXT, Nothing)
                XmlOut.AddValue(g.bp(1462940469), CInt((dtSample - cyTime).TotalSeconds).ToString, , XMLReturn.eUnit.Seconds)
                'Last attempt
                cyTime = DateTime.ParseExact(CStr(MOItem.Item(g.bp(1462940445))).Split(CChar("."))(0), cyDateFormatStringEXT, Nothing)
                XmlOut.AddValue(g.bp(1462940665), CInt((dtSample - cyTime).TotalSeconds).ToString, , XMLReturn.eUnit.Seconds)
            End If
            If Not ServerList.Contains(CStr(MOItem.Item(g.bp(1462941005)))) Then ServerList.Add(CStr(MOItem.Item(g.bp(1462941005))))
        Next
        DebugOut.AppendLine(g.bp(1462940641), True)
        ' In this method the channel count stays 0 only when objs returned no items.
        If XmlOut.ChannelCount = 0 Then
            Throw New Exception(String.Format(g.bp(1462940612), DCName))
        Else
            ' Example: three objects carrying two distinct values give a list count of 2, and the
            ' error names both values.
            If ServerList.Count > 1 Then
                Throw New Exception(String.Format(g.bp(1462940561), DefaultContext, String.Join(g.bp(1462940991), ServerList.ToArray)))
            End If
        End If
        ' SetText must come before WriteValues so that the text is part of the written output.
        XmlOut.SetText(g.bp(1462942789))
        XmlOut.WriteValues()
    End Sub
    '_____________________________________________________________________________________________
    Private Function ConIf(ByVal cond As Boolean, ByVal TrueValue As Object, ByVal FalseValue As Object) As Object
        ' Both values are evaluated before the call and returned as Object.
        If cond Then
            Return TrueValue
        Else
            Return FalseValue
        End If
    End Function
    '_____________________________________________________________________________________________
    Private Sub ShowHelp()
        'List of parameters and their explanation
        Dim Explanations As New List(Of String) From {g.bp(1462942780), g.bp(1462942727), g.bp(1462942919), g.bp(1462942878), g.bp(1462943092), g.bp(1462943043), g.bp(1462943010), g.bp(1462942989), g.bp(1462943231), g.bp(1462943193), g.bp(1462943173)}
        ' Most entries reuse the same keys as the channel names added in ProcessData, so renaming
        ' a channel there means changing it here as well.
        Dim ChannelList As New List(Of String) From {g.bp(1462940186), g.bp(1462940235), g.bp(1462940469), g.bp(1462940123), g.bp(1462940665), g.bp(1462940381), g.bp(1462943151), g.bp(1462940087)}
        CustomSensors.Globals.ShowHelp(g.bp(1462943126), Explanations, DebugOut, ChannelList, False, True)
    End Sub

End Module
