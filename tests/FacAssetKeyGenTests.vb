' Starts the SQL Server stand-in of stubs/ on the port of App.config's BizSense, with a fresh SQLite file and the
' schema, and fills it through SqlClient before anything touches the FacAssetKeyGen module.
Public Class StandInFixture
    Public Shared ReadOnly LogDir As String = Path.GetFullPath("logs")

    Public Sub New()
        File.Delete("BizSense.db")
        If Directory.Exists(LogDir) Then Directory.Delete(LogDir, True)
        Directory.CreateDirectory(LogDir)
        SqlServer.Server.Start(14331, "BizSense.db", "FacAssetKeyGen.sql")
        Exec("INSERT INTO tblFALookup (LookupCat, LookupKey, Description) VALUES (@P0, @P1, @P2)", "AppSettings", "LOGDIR", LogDir)
        For Each Asset As String In {"0003-2026-PC-INV1", "0012-2026-PC-INV2", "0040-2025-PC-INV3", "0050-2026-VH-INV4"}
            Exec("INSERT INTO tblFAAssets (Asset) VALUES (@P0)", Asset)
        Next
    End Sub

    Public Shared Sub Exec(ByVal Sql As String, ByVal ParamArray Values() As String)
        Using Conn As New SqlConnection(ConfigurationManager.ConnectionStrings("BizSense").ConnectionString), Cmd As New SqlCommand(Sql, Conn)
            For I As Integer = 0 To Values.Length - 1
                Cmd.Parameters.AddWithValue("@P" & I, Values(I))
            Next
            Conn.Open()
            Cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class

Public Class FacAssetKeyGenTests
    Implements IClassFixture(Of StandInFixture)

    <Fact>
    Public Sub CheckAssetCodeTakesOnlyItsOwnYearTypeAndDocument()
        Dim D As New Date(2026, 3, 5)
        Assert.True(CheckAssetCode("0007-2026-PC-INV9", D, " PC ", " INV9 "))
        Assert.False(CheckAssetCode("0007-2025-PC-INV9", D, "PC", "INV9"))
        Assert.False(CheckAssetCode("0007-2026-VH-INV9", D, "PC", "INV9"))
        Assert.False(CheckAssetCode("0007-2026-PC-INV8", D, "PC", "INV9"))
    End Sub

    <Fact>
    Public Sub GetNextAssetCodeCountsOnFromTheHighestOfItsYearAndType()
        Assert.Equal("0013-2026-PC-INV9", GetNextAssetCode(New Date(2026, 7, 1), " PC ", " INV9 "))
        Assert.Equal("0004-2026-PC-INV2", GetNextAssetCode(New Date(2026, 7, 1), "PC", "INV2", "0012-2026-PC-INV2"))
        Assert.Equal("0001-2027-PC-INV9", GetNextAssetCode(New Date(2027, 1, 1), "PC", "INV9"))
    End Sub

    <Fact>
    Public Sub FailedQueryIsLoggedInTheLookupLogDirAndPassedOn()
        Dim LogFile As String = Path.Combine(StandInFixture.LogDir, "FAKeyGen_" & Format(Today, "d MMM yyyy") & ".txt")
        StandInFixture.Exec("ALTER TABLE tblFAAssets RENAME TO tblFAAssetsAway") ' SQLite's words, run by the stand-in
        Try
            Assert.Throws(Of SqlException)(Function() GetNextAssetCode(New Date(2026, 7, 1), "PC", "INV9"))
        Finally
            StandInFixture.Exec("ALTER TABLE tblFAAssetsAway RENAME TO tblFAAssets")
        End Try
        Dim Logged As String = File.ReadAllText(LogFile)
        Assert.Contains("FROM tblFAAssets WHERE Asset LIKE '____-' + N'2026' + '-' + N'PC' + '-%'", Logged)
        Assert.Contains("ErNo/Msg: ", Logged)
        Assert.Contains("no such table: tblFAAssets", Logged)
    End Sub
End Class
