' Usage: ExecuteOption <user> <password> <OPTION> [parameters...]   e.g.  admin admin CNACUSESAUTO 0 7
' Runs the option in the working folder (settings Lorvavex.config) and prints the response.
Module Program
    Sub Main(args As String())
        Dim response = New LORVAVEX.MINETRA.Satelites.CancelaNET.CLS_Execute().ExecuteOption("1", String.Join(" ", args), Environment.CurrentDirectory)
        Console.WriteLine("OK: {0}", response.OK)
        Console.WriteLine("Description: {0}", response.Description)
        Console.WriteLine(response.Data)
    End Sub
End Module
