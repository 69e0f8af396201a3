' Starts every stand-in of this folder, on 127.0.0.1, and keeps them running until the process
' is ended. Run it from the repository's top folder (it reads src/Database and stubs/Data).
Module Program

    Sub Main()
        SqlServerStub.Start(1433)
        CrmStub.Start(8732)
        DispatchServiceStub.Start(8731)
        MemberSearchStub.Start(8733)
        Console.WriteLine("stand-ins running")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
