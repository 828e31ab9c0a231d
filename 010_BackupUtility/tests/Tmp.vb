Public Class Tmp
    <Fact> Public Sub P()
        Console.WriteLine("SP=" & Application.StartupPath & " EP=" & Application.ExecutablePath & " base=" & AppDomain.CurrentDomain.BaseDirectory & " entry=" & If(Reflection.Assembly.GetEntryAssembly() Is Nothing, "null", Reflection.Assembly.GetEntryAssembly().Location))
    End Sub
End Class
