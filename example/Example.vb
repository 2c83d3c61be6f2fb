' Calls FacAssetKeyGen as a calling program does: Example RefDocDate AssetType RefDoc [Asset]
Module Example
    Sub Main(ByVal Args() As String)
        Dim Asset As String = If(Args.Length > 3, Args(3), "")
        Console.WriteLine(GetNextAssetCode(CDate(Args(0)), Args(1), Args(2), Asset))
        If Args.Length > 3 Then Console.WriteLine(CheckAssetCode(Asset, CDate(Args(0)), Args(1), Args(2)))
    End Sub
End Module
