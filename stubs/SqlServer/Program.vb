' Stand-in for SQL Server, which can't run here: a loopback TDS server that the real
' System.Data.SqlClient talks to, running each database in SQLite. A plain stand-in: enough T-SQL and
' TDS for what Dralefen.Datos, src/m6.sql and the tests send, nothing more.
'
'   dotnet run --project stubs/SqlServer -- --port 14330 --database Ventas --database Ventas_m6=src/m6.sql
'
' Each --database creates one database, empty or loaded from a script; --name sets the server's name
' (default the machine's), --partner the mirroring partner it announces.
Module Program

    Function Main(aArgs As String()) As Integer
        Dim nPort As Integer = 14330
        Dim sName As String = Nothing
        Dim sPartner As String = Nothing
        Dim aDatabases As New List(Of String)
        For i As Integer = 0 To aArgs.Length - 2 Step 2
            Select Case aArgs(i)
                Case "--port" : nPort = CInt(aArgs(i + 1))
                Case "--name" : sName = aArgs(i + 1)
                Case "--partner" : sPartner = aArgs(i + 1)
                Case "--database" : aDatabases.Add(aArgs(i + 1))
                Case Else
                    Console.Error.WriteLine("unknown option " & aArgs(i))
                    Return 2
            End Select
        Next
        Dim oServer As New Server(nPort, sName, sPartner)
        For Each sDatabase As String In aDatabases
            Dim aParts As String() = sDatabase.Split("="c, 2)
            oServer.AddDatabase(aParts(0), If(aParts.Length > 1, aParts(1), Nothing))
        Next
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & oServer.Port)
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function

End Module
