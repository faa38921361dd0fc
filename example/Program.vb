''' <summary>
''' Builds a data set from user:password arguments, one LOGIN row each, and writes it with its
''' schema as XML to the console. With no arguments it prints usage instead.
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        If (args.Length = 0) Then
            Console.WriteLine("usage: dotnet run --project example -- user:password [user:password ...]")
            Return
        End If
        Dim ds As SAMPLEDataSet = New SAMPLEDataSet()
        For Each pair As String In args
            ' The limit of 2 keeps later colons inside the password. An argument with no colon
            ' yields one part, so its password is stored as Nothing.
            Dim parts() As String = pair.Split(New Char() {":"c}, 2)
            ds.LOGIN.AddLOGINRow(parts(0), If(parts.Length > 1, parts(1), Nothing))
        Next
        ds.WriteXml(Console.Out, XmlWriteMode.WriteSchema)
        Console.WriteLine()
    End Sub
End Module
