' Does the host program's part, and no more: creates the plug-in through its interface and calls
' Main with the connection string, the user id and the password from the command line.
Module Program

    Sub Main(ByVal args As String())
        Dim plugIn As clsNorvivex3HighLevelDll = New HighLevelDll
        Console.WriteLine(plugIn.Main(args(0), CInt(args(1)), args(2)))
    End Sub

End Module
