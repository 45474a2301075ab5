Namespace Global.CustomSensors
    ''' <summary>
    ''' Collects a sensor's debug lines, apart from its XML reply. The secrets given to Init never
    ''' appear in them.
    ''' </summary>
    Public Class DebugWriter
        Private ReadOnly Lines As New List(Of String)
        Private Secrets As String() = {}

        ''' <summary>
        ''' Takes the secrets to hide. With logArguments the command line is added, secrets hidden.
        ''' </summary>
        Public Sub Init(args As IEnumerable(Of String), secrets As String(), logArguments As Boolean)
            Me.Secrets = secrets
            If logArguments Then AppendLine(String.Join(" ", args), True)
        End Sub

        Public Sub AppendLine(text As String, withTime As Boolean)
            For Each secret In Secrets
                If Not String.IsNullOrEmpty(secret) Then text = text.Replace(secret, "***")
            Next
            Lines.Add(If(withTime, Date.Now.ToString("HH:mm:ss.fff "), String.Empty) & text)
        End Sub

        Public Overrides Function ToString() As String
            Return String.Join(Environment.NewLine, Lines)
        End Function
    End Class
End Namespace
