Namespace Global.CustomSensors
    ''' <summary>
    ''' The sensor's PRTG reply, written by Lordalix.Xml.
    ''' </summary>
    Public Class XMLReturn
        Inherits Lordalix.Xml.Prtg

        ''' <summary>
        ''' Units that AddValue maps onto Result.Unit: None leaves the unit untouched, Seconds
        ''' becomes TimeSeconds, and State becomes Custom so the number is shown through the
        ''' channel's value lookup.
        ''' </summary>
        Public Enum eUnit
            None
            Seconds
            State
        End Enum

        ''' <summary>
        ''' Gets one timed line per added value, so the values reported can be read back from the
        ''' debug output with secrets masked.
        ''' </summary>
        Private ReadOnly DebugOut As DebugWriter

        ''' <summary>
        ''' Starts the base with an empty text; SetText can replace it afterwards.
        ''' </summary>
        Public Sub New(debug As DebugWriter)
            MyBase.New(String.Empty)
            DebugOut = debug
        End Sub

        ''' <summary>
        ''' One result is added per AddValue call, so this equals the number of calls so far.
        ''' </summary>
        Public ReadOnly Property ChannelCount As Integer
            Get
                Return Results.Count
            End Get
        End Property

        ''' <summary>
        ''' Adds a result for the channel: a whole number where the value is one (an integer, or a
        ''' string such as "91"), else a float. Seconds shows as TimeSeconds; State shows through
        ''' the value lookup. The optional parameters between are Result's own, in its order.
        ''' </summary>
        Public Sub AddValue(channel As String, value As Object,
                            Optional time As Date? = Nothing,
                            Optional unit As eUnit = eUnit.None,
                            Optional customUnit As String = Nothing,
                            Optional speedSize As Lordalix.Xml.SizeType = Lordalix.Xml.SizeType.Undefined,
                            Optional volumeSize As Lordalix.Xml.SizeType = Lordalix.Xml.SizeType.Undefined,
                            Optional speedTime As Lordalix.Xml.SpeedTimeType = Lordalix.Xml.SpeedTimeType.Undefined,
                            Optional mode As Lordalix.Xml.ModeType = Lordalix.Xml.ModeType.Undefined,
                            Optional decimalMode As Lordalix.Xml.DecimalModeType = Lordalix.Xml.DecimalModeType.Undefined,
                            Optional warning As Boolean = False,
                            Optional showChart As Boolean = False,
                            Optional showTable As Boolean = False,
                            Optional valueLookup As String = Nothing)
            ' Floating types are checked first, because CStr(3.0) gives "3", which would parse as
            ' a Long and lose the float. Anything else goes through text: CUInt(3) and "91" become
            ' whole numbers. Other text is parsed with the invariant culture, so "2.5" gives 2.5
            ' on any machine. Text that is no number makes Double.Parse throw.
            Dim number As Long
            Dim result As Lordalix.Xml.Result
            If TypeOf value Is Single OrElse TypeOf value Is Double OrElse TypeOf value Is Decimal Then
                result = New Lordalix.Xml.Result(channel, CDbl(value))
            ElseIf Long.TryParse(CStr(value), number) Then
                result = New Lordalix.Xml.Result(channel, number)
            Else
                result = New Lordalix.Xml.Result(channel, Double.Parse(CStr(value), Globalization.CultureInfo.InvariantCulture))
            End If

            ' There is no case for None, so Result keeps its own unit.
            Select Case unit
                Case eUnit.Seconds
                    result.Unit = Lordalix.Xml.UnitType.TimeSeconds
                Case eUnit.State
                    result.Unit = Lordalix.Xml.UnitType.Custom
            End Select
            ' Every optional setting is copied unconditionally, so the defaults declared above are
            ' what Result receives.
            result.Time = time
            result.CustomUnit = customUnit
            result.ValueLookup = valueLookup
            result.SpeedSize = speedSize
            result.VolumeSize = volumeSize
            result.SpeedTime = speedTime
            result.Mode = mode
            result.DecimalMode = decimalMode
            result.Warning = warning
            result.ShowChart = showChart
            result.ShowTable = showTable
            Results.Add(result)
            ' Logs the value as given, not as converted, after the result is already in the reply.
            DebugOut.AppendLine(channel & " = " & CStr(value), True)
        End Sub

        Public Sub SetText(text As String)
            Me.Text = text
        End Sub

        ''' <summary>
        ''' Writes the XML reply with no trailing line break.
        ''' </summary>
        Public Sub WriteValues()
            Console.Write(ToString())
        End Sub
    End Class
End Namespace
