Public Class FacAssetKeyGenTests
    <Fact>
    Public Sub CheckAssetCodeTakesOnlyItsOwnYearTypeAndDocument()
        Dim D As New Date(2026, 3, 5)
        Assert.True(CheckAssetCode("0007-2026-PC-INV9", D, " PC ", " INV9 "))
        Assert.False(CheckAssetCode("0007-2025-PC-INV9", D, "PC", "INV9"))
        Assert.False(CheckAssetCode("0007-2026-VH-INV9", D, "PC", "INV9"))
        Assert.False(CheckAssetCode("0007-2026-PC-INV8", D, "PC", "INV9"))
    End Sub
End Class
