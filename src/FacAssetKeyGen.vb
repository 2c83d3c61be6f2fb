Imports System
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Configuration

Public Module FacAssetKeyGen
    Private DebugLvl As Integer = 0
    Private LogDir As String = ConfigurationManager.AppSettings("LogPath")

    ''' <summary>
    ''' ConnStr is declared after DebugLvl and LogDir, so those two initializers run first. InitApp
    ''' can then override them with database values without being overwritten. It assigns ConnStr
    ''' before calling ExecSQLDR, because ExecSQLDR builds its adapter from FacAssetKeyGen.ConnStr.
    ''' </summary>
    Friend ConnStr As String = InitApp()

    Private Function InitApp() As String
        ConnStr = ConfigurationManager.ConnectionStrings("BizSense").ConnectionString

        Dim strSQL As String = "SELECT LookupKey, Description FROM tblFALookup WHERE LookupCat = 'AppSettings'"
        Dim DT As New DataTable
        ' Rows in tblFALookup with category 'AppSettings' override the config defaults, matched on
        ' LookupKey without regard to case. If the query fails or returns no rows, LogDir stays
        ' the LogPath app setting and DebugLvl stays 0.
        If modData.ExecSQLDR(strSQL, DT) > 0 Then
            For Each DR As DataRow In DT.Rows
                Select Case UCase(DR("LookupKey"))
                    Case "LOGDIR"
                        LogDir = modData.NZStr(DR("Description"), "")
                    Case "DEBUGLEVEL"
                        DebugLvl = modData.NZInt(DR("Description"), 0)
                End Select
            Next
        End If

        Return ConnStr
    End Function

    ''' <summary>
    ''' Finds the existing code with the same year and trimmed type that sorts highest, takes its
    ''' four leading digits and adds one. For example, if the highest is "0041-yyyy-T-…", the result
    ''' starts "0042-yyyy-T-" followed by the trimmed RefDoc. When nothing matches, NULL becomes 0,
    ''' giving "0001". Excluding Asset keeps an asset being re-coded from counting itself.
    ''' </summary>
    Public Function GetNextAssetCode(ByVal RefDocDate As Date, ByVal AssetType As String, ByVal RefDoc As String, Optional ByVal Asset As String = "") As String
        Dim strSQL As String = "SELECT TOP 1 CAST(LEFT(Asset,4) AS INT) FROM tblFAAssets WHERE Asset LIKE '____-' + " & SQLQuotes(Format(RefDocDate, "yyyy"), DBType.DBStringN) & " + '-' + " & SQLQuotes(Trim(AssetType), DBType.DBStringN) & " + '-%' AND Asset <> " & SQLQuotes(Asset, DBType.DBStringN) & " ORDER BY Asset DESC"
        Return Format(NZInt(modData.ExecSQLScalar(strSQL), 0) + 1, "0000") & "-" & Format(RefDocDate, "yyyy") & "-" & Trim(AssetType) & "-" & Trim(RefDoc)
    End Function

    ''' <summary>
    ''' Compares everything after the four-digit counter, so an existing code is still accepted when
    ''' only its sequence number differs from what GetNextAssetCode would give.
    ''' </summary>
    Public Function CheckAssetCode(ByVal Asset As String, ByVal RefDocDate As Date, ByVal AssetType As String, ByVal RefDoc As String) As Boolean
        Return Mid(Asset, 5) = "-" & Format(RefDocDate, "yyyy") & "-" & Trim(AssetType) & "-" & Trim(RefDoc)
    End Function

    Friend Function Log(ByVal strData As String, Optional ByVal Lvl As Integer = 0) As Boolean
        On Error GoTo L0
        ' Only messages whose level is at or below DebugLvl are written, so level 0 messages are
        ' written for any DebugLvl of 0 or more.
        If Lvl > DebugLvl Then Exit Function

        ' Appends to one file per day, named by the current date.
        Dim LogFile As String = LogDir & "\FAKeyGen_" & Format(Today, "d MMM yyyy") & ".txt"
        Dim sw As TextWriter = File.AppendText(LogFile)
        sw.Write(Now() & " -> " & strData & vbNewLine)
        sw.Close()
L0:
        ' The success path also falls through to here. GoTo -1 clears any active error so Resume
        ' Next can govern the cleanup, and a second Close or a failed write cannot raise.
        On Error GoTo -1
        On Error Resume Next
        sw.Close()
        sw = Nothing
    End Function

End Module
