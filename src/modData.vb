Imports System
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Module modData
#Region "Database"
    ''' <summary>
    ''' Chooses how SQLQuotes renders a value and how CheckNothing decides that a value is absent.
    ''' </summary>
    Friend Enum DBType
        DBString = 1
        DBStringN = 2
        DBDate = 3
        DBDateTime = 4
        DBShortDateTime = 5
        DBNumeric = 6
        DBFunction = 7
    End Enum

    ''' <summary>
    ''' Appends "FieldName=value" to a SET list, adding ", " only after the first entry. For
    ''' example, "" then Name "Bob" gives "Name=N'Bob'", and a following numeric Qty 5 gives
    ''' "Name=N'Bob', Qty=5". Absent values are skipped unless SaveNULL writes "=NULL". Truncation
    ''' to MaxLen happens before quote doubling and is written back to the caller through ByRef.
    ''' </summary>
    Friend Sub AddUpdField(ByRef PartSQL As String, ByRef FieldData As Object, ByRef FieldName As String, Optional ByVal DataType As DBType = DBType.DBStringN, Optional ByVal MaxLen As Integer = -1, Optional ByVal SaveNULL As Boolean = False)
        If Not CheckNothing(FieldData, DataType) Then
            If MaxLen > 0 Then FieldData = Left(FieldData, MaxLen)
            PartSQL &= IIf(Len(PartSQL) > 0, ", ", "") & FieldName & "=" & SQLQuotes(FieldData, DataType)
        Else
            If SaveNULL Then PartSQL &= IIf(Len(PartSQL) > 0, ", ", "") & FieldName & "=NULL"
        End If
    End Sub

    ''' <summary>
    ''' Column and value lists grow only together, so their positions stay paired. Absent values are
    ''' left out entirely, leaving the column to its database default.
    ''' </summary>
    Friend Sub AddInsertField(ByRef FieldSQL As String, ByRef ValueSQL As String, ByRef FieldData As Object, ByRef FieldName As String, Optional ByVal DataType As DBType = DBType.DBStringN, Optional ByVal MaxLen As Integer = -1)
        If Not CheckNothing(FieldData, DataType) Then
            FieldSQL &= IIf(Len(FieldSQL) > 0, ", ", "") & FieldName
            If MaxLen > 0 Then FieldData = Left(FieldData, MaxLen)
            ValueSQL &= IIf(Len(ValueSQL) > 0, ", ", "") & SQLQuotes(FieldData, DataType)
        End If
    End Sub

    ''' <summary>
    ''' For date types, "= Nothing" compares against the type's default value, so an unset Date
    ''' counts as absent. Other types are absent only when they are a null reference. Any comparison
    ''' error leaves the result False.
    ''' </summary>
    Friend Function CheckNothing(ByRef Data As Object, ByVal DataType As DBType) As Boolean
        On Error Resume Next
        Select Case DataType
            Case DBType.DBDate, DBType.DBDateTime, DBType.DBShortDateTime
                If Data = Nothing Then CheckNothing = True
            Case Else
                If Data Is Nothing Then CheckNothing = True
        End Select
    End Function

    ''' <summary>
    ''' Right single quotes (Chr 146) become apostrophes and then every apostrophe is doubled, so
    ''' O'Neil becomes N'O''Neil'. Dates use a month-name format to avoid day/month ambiguity, and
    ''' non-dates become NULL. Numbers have quotes stripped. DBFunction passes the text through
    ''' unquoted as SQL. Any other DataType returns Nothing.
    ''' </summary>
    Friend Function SQLQuotes(ByVal Data As Object, Optional ByVal DataType As DBType = DBType.DBStringN) As String
        Select Case DataType
            Case DBType.DBString
                Data = Replace(Data, Chr(146), "'")
                SQLQuotes = "'" & Replace(Data, "'", "''") & "'"
            Case DBType.DBStringN
                Data = Replace(Data, Chr(146), "'")
                SQLQuotes = "N'" & Replace(Data, "'", "''") & "'"
            Case DBType.DBDate
                If IsDate(Data) Then SQLQuotes = "'" & Format(CDate(Data), "d MMM yyyy") & "'" Else SQLQuotes = "NULL"
            Case DBType.DBDateTime
                If IsDate(Data) Then SQLQuotes = "'" & Format(CDate(Data), "d MMM yyyy hh:mm:ss tt") & "'" Else SQLQuotes = "NULL"
            Case DBType.DBShortDateTime
                If IsDate(Data) Then SQLQuotes = "'" & Format(CDate(Data), "d MMM yyyy hh:mm tt") & "'" Else SQLQuotes = "NULL"
            Case DBType.DBNumeric
                If IsNumeric(Data) Then SQLQuotes = Replace(Data, "'", "") Else SQLQuotes = "NULL"
            Case DBType.DBFunction
                SQLQuotes = NZStr(Data, "")
        End Select
    End Function

    Friend Function GetNextNo(ByVal Key As String, ByVal Tbl As String, Optional ByVal Cond As String = "") As Integer
        Dim objConn As SqlConnection = Nothing
        Dim objCmd As SqlCommand
        ' Cond is placed between the table and ORDER BY, so it must carry its own WHERE keyword.
        Dim strSQL As String = "SELECT TOP 1 " & Key & " FROM " & Tbl & " " & Cond & " ORDER BY " & Key & " DESC"
        Try
            objConn = New SqlConnection(FacAssetKeyGen.ConnStr)
            objCmd = New SqlCommand(strSQL, objConn)

            objConn.Open()

            GetNextNo = 1
            GetNextNo = objCmd.ExecuteScalar() + 1

        Catch Ex As Exception
            ' A return of 0 marks failure, since a successful call yields at least 1.
            GetNextNo = 0
            FacAssetKeyGen.Log(strSQL & vbTab & "ErNo/Msg: " & Err.Number & "/" & Err.Description)
        Finally
            objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the number of affected rows. Failure is logged and also returns 0, so a caller
    ''' cannot tell an error from a statement that touched no rows.
    ''' </summary>
    Friend Function ExecSQLNonQuery(ByVal strSQL As String) As Integer
        Dim objConn As SqlConnection = Nothing
        Dim objCmd As SqlCommand
        Try
            objConn = New SqlConnection(FacAssetKeyGen.ConnStr)
            objCmd = New SqlCommand(strSQL, objConn)

            objConn.Open()
            ExecSQLNonQuery = objCmd.ExecuteNonQuery()

        Catch Ex As Exception
            ExecSQLNonQuery = 0
            FacAssetKeyGen.Log(strSQL & vbTab & "ErNo/Msg: " & Err.Number & "/" & Err.Description)
        Finally
            objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other helpers, this one logs and then rethrows, so callers see the exception.
    ''' When the query returns no row, the result is Nothing.
    ''' </summary>
    Friend Function ExecSQLScalar(ByVal strSQL As String) As Object
        Dim objConn As SqlConnection = Nothing
        Dim objCmd As SqlCommand
        Try
            objConn = New SqlConnection(FacAssetKeyGen.ConnStr)
            objCmd = New SqlCommand(strSQL, objConn)

            objConn.Open()
            ExecSQLScalar = objCmd.ExecuteScalar()

        Catch Ex As Exception
            ExecSQLScalar = Nothing
            FacAssetKeyGen.Log(strSQL & vbTab & "ErNo/Msg: " & Err.Number & "/" & Err.Description)
            Throw
        Finally
            objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills DT, creating it when Nothing so the caller receives the new table through ByRef, and
    ''' returns the number of rows added. On error it logs, returns 0, and resumes at L0 to release
    ''' the adapter.
    ''' </summary>
    Friend Function ExecSQLDR(ByVal strSQL As String, ByRef DT As DataTable) As Integer
        On Error GoTo L1
        Dim objDataAdap As New SqlDataAdapter(strSQL, FacAssetKeyGen.ConnStr)
        If DT Is Nothing Then DT = New DataTable
        ExecSQLDR = objDataAdap.Fill(DT)
L0:
        objDataAdap = Nothing
        Exit Function
L1:
        ExecSQLDR = 0
        FacAssetKeyGen.Log(strSQL & vbTab & "ErNo/Msg: " & Err.Number & "/" & Err.Description)
        Resume L0
    End Function
#End Region

#Region "AppPath"
    ''' <summary>
    ''' Caches the request's application path on the first call; that first call needs a live
    ''' HttpContext.
    ''' </summary>
    Friend InitMyAppPath As Boolean = False
    Friend MyAppPath As String

    Friend Function GetReqAppPath() As String
        If Not InitMyAppPath Then
            MyAppPath = HttpContext.Current.Request.ApplicationPath
            ' A root application path "/" becomes "", so callers can append "/page" without
            ' producing a double slash.
            If Len(MyAppPath) = 1 Then MyAppPath = ""
            InitMyAppPath = True
        End If

        Return MyAppPath
    End Function
#End Region

#Region "DB -> NZ"
    ''' <summary>
    ''' Turns an empty or Nothing string into DBNull for database parameters.
    ''' </summary>
    Public Function StrNZ(ByVal Value As String)
        On Error Resume Next
        If Len(Value) = 0 Then Return System.DBNull.Value
        Return Value
    End Function

    ''' <summary>
    ''' Both DBNull and Nothing yield DefaultStr.
    ''' </summary>
    Public Function NZStr(ByVal Value As Object, Optional ByVal DefaultStr As String = "") As String
        On Error Resume Next
        NZStr = DefaultStr
        If Not IsDBNull(Value) Then
            If Not Value Is Nothing Then NZStr = CStr(Value)
        End If
    End Function

    ''' <summary>
    ''' Because of Resume Next, a failed conversion keeps the default, so NZInt("abc", 7) returns 7.
    ''' </summary>
    Public Function NZInt(ByVal Value As Object, Optional ByVal DefaultInt As Integer = 0) As Integer
        On Error Resume Next
        NZInt = DefaultInt
        If Not IsDBNull(Value) Then NZInt = CInt(Value)
    End Function

    Public Function NZBool(ByVal Value As Object, Optional ByVal DefaultInt As Integer = 0) As Boolean
        On Error Resume Next
        ' A nonzero DefaultInt converts to True.
        NZBool = DefaultInt
        If Not IsDBNull(Value) Then NZBool = CBool(Value)
    End Function

    Public Function NZByte(ByVal Value As Object, Optional ByVal DefaultByte As Byte = 0) As Byte
        On Error Resume Next
        NZByte = DefaultByte
        If Not IsDBNull(Value) Then NZByte = CByte(Value)
    End Function

    Public Function NZSng(ByVal Value As Object, Optional ByVal DefaultSng As Single = 0) As Single
        On Error Resume Next
        NZSng = DefaultSng
        If Not IsDBNull(Value) Then NZSng = CSng(Value)
    End Function

    Public Function NZDbl(ByVal Value As Object, Optional ByVal DefaultDbl As Double = 0) As Double
        On Error Resume Next
        NZDbl = DefaultDbl
        If Not IsDBNull(Value) Then NZDbl = CDbl(Value)
    End Function

    Public Function NZDate(ByVal Value As Object, ByVal DefaultDate As Date) As Date
        On Error Resume Next
        NZDate = DefaultDate
        If Not IsDBNull(Value) Then NZDate = CDate(Value)
    End Function
#End Region

#Region "Script"
    ''' <summary>
    ''' Escapes text for a single-quoted script string. Backslashes are doubled first so the escapes
    ''' added afterwards are not doubled again, and "&lt;br&gt;" becomes a \n escape.
    ''' </summary>
    Friend Function ScriptQuotes(ByVal value As String) As String
        Return Replace(Replace(Replace(value, "\", "\\"), "'", "\'"), "<br>", "\n")
    End Function
#End Region

#Region "DropDown List"
    ''' <summary>
    ''' Tries an exact value match first, then a case-insensitive scan, then, if allowed, inserts
    ''' the value. An error in the exact lookup jumps to the same fallback as "not found".
    ''' </summary>
    Friend Sub AssignDDLValue(ByVal Value As Object, ByRef DDL As ListControl, Optional ByVal AddIfNotPresent As Boolean = True, Optional ByVal Text As String = "", Optional ByVal Index As Integer = 0, Optional ByVal IgnoreCase As Boolean = True)
        On Error GoTo L0

        If Not DDL.Items.FindByValue(Value) Is Nothing Then
            DDL.SelectedValue = NZStr(Value, "")
            Exit Sub
        End If

L0:
        If IgnoreCase Then
            For Each DDI As ListItem In DDL.Items
                If UCase(DDI.Value) = UCase(NZStr(Value, "")) Then
                    DDL.SelectedValue = DDI.Value
                    Exit Sub
                End If
            Next
        End If

        If AddIfNotPresent Then
            ' Clamps Index to the range 0 to Count, so 10 with three items inserts at the end,
            ' position 3.
            Index = Math.Max(Math.Min(Index, DDL.Items.Count), 0)
            DDL.Items.Insert(Index, New ListItem(IIf(Len(Text) > 0, Text, NZStr(Value, "")), NZStr(Value, "")))
            DDL.SelectedIndex = Index
        End If
    End Sub

#End Region

#Region "Others"
    ''' <summary>
    ''' Swaps only when both values have the same runtime type. A Nothing argument raises an error
    ''' that is logged at level 1.
    ''' </summary>
    Friend Sub Swap(ByRef A As Object, ByRef B As Object)
        On Error GoTo L0
        If A.GetType Is B.GetType Then
            Dim C As Object = A
            A = B
            B = C
        End If
        Exit Sub
L0:
        FacAssetKeyGen.Log("ErNo/Msg: " & Err.Number & "/" & Err.Description, 1)
    End Sub

    ''' <summary>
    ''' A leading operator (=, &gt;, &gt;=, &lt;, &lt;=, &lt;&gt;) is kept and the rest is trimmed
    ''' and quoted, so "&gt;= 5" gives "&gt;= N'5'". Any other input becomes a contains test, so
    ''' "abc" gives "LIKE N'%abc%'".
    ''' </summary>
    Friend Function GetMatchCond(ByVal strMatch As String) As String
        Select Case Left(strMatch, 1)
            Case "="
                GetMatchCond = Left(strMatch, 1) & " " & SQLQuotes(Trim(Mid(strMatch, 2)))
            Case ">"
                Select Case Mid(strMatch, 2, 1)
                    Case "="
                        GetMatchCond = Left(strMatch, 2) & " " & SQLQuotes(Trim(Mid(strMatch, 3)))
                    Case Else
                        GetMatchCond = Left(strMatch, 1) & " " & SQLQuotes(Trim(Mid(strMatch, 2)))
                End Select
            Case "<"
                Select Case Mid(strMatch, 2, 1)
                    Case "="
                        GetMatchCond = Left(strMatch, 2) & " " & SQLQuotes(Trim(Mid(strMatch, 3)))
                    Case ">"
                        GetMatchCond = Left(strMatch, 2) & " " & SQLQuotes(Trim(Mid(strMatch, 3)))
                    Case Else
                        GetMatchCond = Left(strMatch, 1) & " " & SQLQuotes(Trim(Mid(strMatch, 2)))
                End Select
            Case Else
                GetMatchCond = "LIKE " & SQLQuotes("%" & strMatch & "%")
        End Select
    End Function
#End Region

End Module
