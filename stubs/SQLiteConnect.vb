' Stand-in for the host program's connection (not the host itself): ISAFConnect and its Parent over a
' SQLite database file, plain but computing every answer from the database and its arguments.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace SAFHost

    Public Class SQLiteConnect
        Implements ISAFConnect, ISAFParent, IDisposable

        Private ReadOnly mDb As SqliteConnection
        Private ReadOnly mUserID As Integer

        ''' <summary>Opens the database file, creating the schema when the file is new.</summary>
        Public Sub New(ByVal DatabaseFile As String, ByVal UserID As Integer)
            Dim isNew As Boolean = Not IO.File.Exists(DatabaseFile) OrElse New IO.FileInfo(DatabaseFile).Length = 0
            mDb = New SqliteConnection("Data Source=" & DatabaseFile)
            mDb.Open()
            mUserID = UserID
            If isNew Then
                Using s As New IO.StreamReader(GetType(SQLiteConnect).Assembly.GetManifestResourceStream("schema.sql"))
                    Execute(s.ReadToEnd())
                End Using
            End If
        End Sub

        ''' <summary>Runs SQL with @p0, @p1 ... bound to Args; returns the rows changed.</summary>
        Public Function Execute(ByVal SQL As String, ParamArray ByVal Args() As Object) As Integer
            Using cmd = Command(SQL, Args)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>The first column of the first row, or Nothing.</summary>
        Public Function QueryValue(ByVal SQL As String, ParamArray ByVal Args() As Object) As Object
            Using cmd = Command(SQL, Args)
                Dim v As Object = cmd.ExecuteScalar()
                Return If(IsDBNull(v), Nothing, v)
            End Using
        End Function

        ''' <summary>All rows of a query, each a name-to-value map with case-insensitive names.</summary>
        Public Function Query(ByVal SQL As String, ParamArray ByVal Args() As Object) As List(Of Dictionary(Of String, Object))
            Dim rows As New List(Of Dictionary(Of String, Object))
            Using cmd = Command(SQL, Args), r = cmd.ExecuteReader()
                Do While r.Read()
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i As Integer = 0 To r.FieldCount - 1
                        row(r.GetName(i)) = If(r.IsDBNull(i), Nothing, r.GetValue(i))
                    Next
                    rows.Add(row)
                Loop
            End Using
            Return rows
        End Function

        Private Function Command(ByVal SQL As String, ByVal Args() As Object) As SqliteCommand
            Dim cmd As New SqliteCommand(SQL, mDb)
            For i As Integer = 0 To Args.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, DbValue(Args(i)))
            Next
            Return cmd
        End Function

        ''' <summary>Dates are stored as ISO text (no time part when it is midnight), booleans as 0/1.</summary>
        Friend Shared Function DbValue(ByVal Value As Object) As Object
            If Value Is Nothing Then Return DBNull.Value
            If TypeOf Value Is Date Then
                Dim d As Date = CDate(Value)
                Return d.ToString(If(d.TimeOfDay = TimeSpan.Zero, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), Globalization.CultureInfo.InvariantCulture)
            End If
            If TypeOf Value Is Boolean Then Return If(CBool(Value), 1, 0)
            Return Value
        End Function

        Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID
            Get
                Return mUserID
            End Get
        End Property

        Public ReadOnly Property Parent As ISAFParent Implements ISAFConnect.Parent
            Get
                Return Me
            End Get
        End Property

        ''' <summary>The user's setting, else the one for all users (user 0), else DefaultValue.</summary>
        Public Function GetUserOption(ByVal UserID As Integer, ByVal ModuleName As String, ByVal OptionName As String, ByVal DefaultValue As Object, Optional ByVal Flag As Object = Nothing) As Object Implements ISAFConnect.GetUserOption
            Dim rows = Query("SELECT Value FROM SAFSettings WHERE IDSAFUser IN (@p0, 0) AND Module = @p1 COLLATE NOCASE AND Name = @p2 COLLATE NOCASE ORDER BY IDSAFUser DESC", UserID, ModuleName, OptionName)
            If rows.Count = 0 OrElse rows(0)("Value") Is Nothing Then Return DefaultValue
            Return rows(0)("Value")
        End Function

        Public Function GetOption(ByVal UserID As Integer, ByVal ModuleName As String, ByVal OptionName As String, ByVal DefaultValue As Object, Optional ByVal Flag As Object = Nothing) As Object Implements ISAFConnect.GetOption
            Return GetUserOption(UserID, ModuleName, OptionName, DefaultValue)
        End Function

        Public Function GetAudit(ByVal UserID As Integer, ByVal ModuleName As String, ByVal OptionName As String, ByVal DefaultValue As Object, Optional ByVal Flag As Object = Nothing) As Object Implements ISAFConnect.GetAudit
            Return GetUserOption(UserID, ModuleName, OptionName, DefaultValue)
        End Function

        Public Sub WriteLog(ByVal Action As LogActionEnum, ByVal TableName As String, ByVal RecordID As Object, ByVal Text As String, Optional ByVal Extra As String = "", Optional ByVal Flag As Integer = 0) Implements ISAFConnect.WriteLog
            Execute("INSERT INTO SAFLog (IDSAFUser, Action, TableName, RecordID, Text) VALUES (@p0, @p1, @p2, @p3, @p4)", mUserID, CInt(Action), TableName, RecordID, Text)
        End Sub

        ''' <summary>Runs the plug-ins' SQL; SQL Server's "UPDATE alias SET .. FROM table alias, .." is
        ''' given SQLite's form "UPDATE table AS alias SET .. FROM ..", and SQL Server's ISNULL(a, b),
        ''' which SQLite would read as its ISNULL operator, becomes IFNULL(a, b).</summary>
        Public Function ExecuteSQL(ByVal SQL As String, Optional ByVal Options As SQLExecuteEnum = SQLExecuteEnum.safSQLExecuteNoLog) As Object Implements ISAFConnect.ExecuteSQL
            SQL = Regex.Replace(SQL, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
            Dim m As Match = Regex.Match(SQL, "^\s*UPDATE\s+(\w+)\s+SET\s+(.*?)\s+FROM\s+(.*?)(\s+WHERE\s.*)?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then
                Dim sources As List(Of String) = m.Groups(3).Value.Split(","c).Select(Function(s) s.Trim()).ToList()
                Dim target As String = sources.FirstOrDefault(Function(s) Regex.IsMatch(s, "^\w+\s+" & m.Groups(1).Value & "$", RegexOptions.IgnoreCase))
                If target IsNot Nothing Then
                    sources.Remove(target)
                    SQL = "UPDATE " & Regex.Replace(target, "\s+", " AS ") & " SET " & m.Groups(2).Value &
                        If(sources.Count > 0, " FROM " & String.Join(", ", sources), "") & m.Groups(4).Value
                End If
            End If
            Return Execute(SQL)
        End Function

        ''' <summary>FieldExists: whether table TableName has column FieldName.</summary>
        Public Function ExecuteNamed(ByVal Name As String, ByVal Params As ISAFParams) As Object Implements ISAFConnect.Execute
            Select Case Name.ToLowerInvariant()
                Case "fieldexists"
                    Return CLng(QueryValue("SELECT COUNT(*) FROM pragma_table_info(@p0) WHERE name = @p1 COLLATE NOCASE", Params.Value("TableName"), Params.Value("FieldName"))) > 0
            End Select
            Throw New NotSupportedException(Name)
        End Function

        ''' <summary>A SELECT gives its rows; any other name is a document of the host (a GDocument row).</summary>
        Public Function InitObject(ByVal Source As String, Optional ByVal Criteria As String = "", Optional ByVal Filter As String = "", Optional ByVal Order As String = "", Optional ByVal RecordSetType As SAFRecordSetType = SAFRecordSetType.safForwardOnlyRecordSet) As ISAFObject Implements ISAFParent.InitObject
            If Regex.IsMatch(Source, "^\s*SELECT\b", RegexOptions.IgnoreCase) Then
                Return New SQLiteObject(Me, Query(Source))
            End If
            Return New SQLiteObject(Me, Source)
        End Function

        ''' <summary>The stand-in holds no translations: every name is its own translation.</summary>
        Public Function Translate(ByVal Text As String, ByVal FromLanguage As SAFLanguageEnum, ByVal ToLanguage As SAFLanguageEnum) As String Implements ISAFParent.Translate
            Return Text
        End Function

        Public Function newISAFParams() As ISAFParams Implements ISAFParent.newISAFParams
            Return New SAFParams
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mDb.Dispose()
        End Sub

    End Class

End Namespace
