' Stand-in for the host program's data objects (not the host itself): ISAFObject over the rows of a
' SELECT, or over a document of the host whose header is a GDocument row and whose rows are VDVoucherRow.
Imports System.Text.RegularExpressions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace SAFHost

    Public Class SQLiteObject
        Implements ISAFObject

        Private ReadOnly mConnect As SQLiteConnect
        Private ReadOnly mDocName As String
        Private mRows As List(Of Dictionary(Of String, Object))
        Private mIndex As Integer
        Private mNew As Boolean
        Private mError As String = ""

        ''' <summary>The rows of a query.</summary>
        Public Sub New(ByVal Connect As SQLiteConnect, ByVal Rows As List(Of Dictionary(Of String, Object)))
            mConnect = Connect
            mRows = Rows
        End Sub

        ''' <summary>A document of the host, empty until AddNew.</summary>
        Public Sub New(ByVal Connect As SQLiteConnect, ByVal DocName As String)
            mConnect = Connect
            mDocName = DocName
            mRows = New List(Of Dictionary(Of String, Object))
        End Sub

        ''' <summary>A column of the current row; on a document, "VDVoucherRow" gives its rows and an
        ''' unset column of a new header is Nothing.</summary>
        Public Property Field(ByVal Name As String) As Object Implements ISAFObject.Field
            Get
                If mDocName IsNot Nothing AndAlso String.Equals(Name, "VDVoucherRow", StringComparison.OrdinalIgnoreCase) Then
                    Return New SQLiteObject(mConnect, mConnect.Query("SELECT * FROM VDVoucherRow WHERE IDVDVoucher = @p0", Field("ID")))
                End If
                If EOF Then Throw New InvalidOperationException("No current record")
                Dim v As Object = Nothing
                If Not mRows(mIndex).TryGetValue(Name, v) AndAlso mDocName Is Nothing Then Throw New ArgumentException("No field " & Name)
                Return v
            End Get
            Set(ByVal value As Object)
                If EOF Then Throw New InvalidOperationException("No current record")
                mRows(mIndex)(Name) = value
            End Set
        End Property

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mIndex >= mRows.Count
            End Get
        End Property

        Public Sub FirstRec() Implements ISAFObject.FirstRec
            mIndex = 0
        End Sub

        Public Sub NextRec() Implements ISAFObject.NextRec
            If mIndex < mRows.Count Then mIndex += 1
        End Sub

        ''' <summary>Finds the first row, from the top, that meets "COLUMN='value'"; EOF when none does.</summary>
        Public Function Find(ByVal Criteria As String, Optional ByVal Direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindForward) As Boolean Implements ISAFObject.Find
            Dim m As Match = Regex.Match(Criteria, "^\s*(\w+)\s*=\s*'((?:[^']|'')*)'\s*$")
            If Not m.Success Then Throw New ArgumentException("Criteria not understood: " & Criteria)
            Dim value As String = m.Groups(2).Value.Replace("''", "'")
            mIndex = mRows.FindIndex(Function(r) r.ContainsKey(m.Groups(1).Value) AndAlso String.Equals(CStr(r(m.Groups(1).Value)), value, StringComparison.OrdinalIgnoreCase))
            If mIndex < 0 Then mIndex = mRows.Count
            Return Not EOF
        End Function

        Public Sub AddNew() Implements ISAFObject.AddNew
            mRows.Add(New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))
            mIndex = mRows.Count - 1
            mNew = True
        End Sub

        ''' <summary>Inserts a new document header and reads it back, so ID and defaulted columns answer.</summary>
        Public Function Update() As Boolean Implements ISAFObject.Update
            If Not mNew Then Return True
            Dim row = mRows(mIndex)
            row("DocName") = If(row.ContainsKey("DocName"), row("DocName"), mDocName)
            Dim names As List(Of String) = row.Keys.ToList()
            Dim sql As String = "INSERT INTO GDocument (" & String.Join(", ", names.Select(Function(n) """" & n.Replace("""", "") & """")) &
                ") VALUES (" & String.Join(", ", names.Select(Function(n, i) "@p" & i)) & ")"
            Try
                mConnect.Execute(sql, names.Select(Function(n) row(n)).ToArray())
                mRows(mIndex) = mConnect.Query("SELECT * FROM GDocument WHERE ID = last_insert_rowid()")(0)
                mNew = False
                mError = ""
            Catch ex As Exception
                mError = ex.Message
            End Try
            Return IsValid
        End Function

        Public ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
            Get
                Return mError = ""
            End Get
        End Property

        ''' <summary>The error text of the last Update; the stand-in keeps no other attribute.</summary>
        Public ReadOnly Property Attributes(ByVal ID As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
            Get
                Return If(ID = ISAFObjectAttributeEnum.safObjectAttributeUserMsg, mError, Nothing)
            End Get
        End Property

        ''' <summary>AfterUpdate sets the header's total from its rows (the document of the "ID"
        ''' parameter's attribute "1", else this one); the logging switches do nothing here.</summary>
        Public Function Execute(ByVal Name As String, ByVal Params As ISAFParams, Optional ByVal Options As Integer = 0) As Object Implements ISAFObject.Execute
            Select Case Name.ToLowerInvariant()
                Case "afterupdate"
                    Dim id As Object = If(Params IsNot Nothing AndAlso Params.Value("ID", "1") IsNot Nothing, Params.Value("ID", "1"), Field("ID"))
                    mConnect.Execute("UPDATE GDocument SET Total = (SELECT IFNULL(SUM(Amount), 0) FROM VDVoucherRow WHERE IDVDVoucher = @p0) WHERE ID = @p0", id)
                    If Not EOF AndAlso Equals(CStr(Field("ID")), CStr(id)) Then mRows(mIndex) = mConnect.Query("SELECT * FROM GDocument WHERE ID = @p0", id)(0)
                    Return True
                Case "disablelogging", "enablelogging"
                    Return True
            End Select
            Throw New NotSupportedException(Name)
        End Function

        Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
            Get
                Return mConnect
            End Get
        End Property

    End Class

End Namespace
