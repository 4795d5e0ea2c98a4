' Tests of Module1's Connect() and its settings files, run against the realm and the SQL Server stand-in
' of stubs/ (started as the README says, holding the database Sales and the login sa=Secret1).
Public Class ConnectTests
    Implements IDisposable

    ' Where the program reads them: ServerName.txt beside its assembly, the other two beside the host process.
    ReadOnly serverName As String = Path.GetDirectoryName(GetType(Module1).Assembly.Location) & "\ServerName.txt"
    ReadOnly serverDetail As String = Application.StartupPath & "\ServerDetail.txt"
    ReadOnly linkServer As String = Application.StartupPath & "\LinkServer.txt"

    Public Sub Dispose() Implements IDisposable.Dispose
        db.Close()
        For Each name In {serverName, serverDetail, linkServer}
            File.Delete(name)
        Next
        For Each field In GetType(Module1).GetFields()
            If field.FieldType Is GetType(String) Then field.SetValue(Nothing, Nothing)
        Next
    End Sub

    <Fact>
    Public Sub WindowsLoginOpensTheDatabaseAndKeepsServerNameLinesInOrder()
        Dim lines = {"localhost", "Sales", "HO", "Branch1", "Branch2", "Branch3"}
        File.WriteAllLines(serverName, lines)
        Assert.True(Connect())
        Assert.Equal(ConnectionState.Open, db.State)
        Assert.True(New SqlConnectionStringBuilder(db.ConnectionString).IntegratedSecurity)
        Assert.Equal(lines, {gServerName, gDBaseName, gdbName_HO, gdbName_Branch1, gdbName_Branch2, gdbName_Branch3})
    End Sub

    <Fact>
    Public Sub SqlServerLoginComesFromServerDetail()
        File.WriteAllLines(serverName, {"localhost", "Sales"})
        File.WriteAllLines(serverDetail, {"sa", "Secret1"})
        Assert.True(Connect())
        Dim login As New SqlConnectionStringBuilder(db.ConnectionString)
        Assert.Equal({"sa", "Secret1"}, {login.UserID, login.Password})
    End Sub

    <Fact>
    Public Sub LinkServerLinesLandInOrderAndAMissingFileChangesNothing()
        Dim lines = {"LinkHO", "Link1", "Link2", "Link3"}
        File.WriteAllLines(linkServer, lines)
        CheckLinkServer()
        File.Delete(linkServer)
        CheckLinkServer()
        Assert.Equal(lines, {gLinkSrv_HO, gLinkSrv_Branch1, gLinkSrv_Branch2, gLinkSrv_Branch3})
    End Sub

    <Fact>
    Public Sub ServerDetailIsOptionalAndSoIsItsPasswordLine()
        gServerUserID = "earlier" : gServerUserPWD = "earlier"
        CheckServerDetail()
        Assert.Equal("earlier", gServerUserID)
        File.WriteAllLines(serverDetail, {"sa"})
        CheckServerDetail()
        Assert.Equal({"sa", "earlier"}, {gServerUserID, gServerUserPWD})
    End Sub
End Class
