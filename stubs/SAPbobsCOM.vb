' Stand-in for the client's DI API (SAPbobsCOM): the company database is an SQLite file, created
' from company.sql when missing. The add-on's T-SQL runs after the few rewrites SQLite needs.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace SAPbobsCOM

    Public Enum BoObjectTypes
        BoRecordset
        oUserTables
        oUserFields
    End Enum

    Public Enum BoUTBTableType
        bott_NoObject
    End Enum

    Public Enum BoFieldTypes
        db_Alpha
        db_Memo
        db_Numeric
    End Enum

    Public Enum BoFldSubTypes
        st_Link
    End Enum

    ''' <summary>Column names and rows of one query.</summary>
    Friend Class Rows
        Public ReadOnly Columns As New List(Of String)
        Public ReadOnly Values As New List(Of Object())
    End Class

    Public Class Company
        ' One statement at a time: the add-on's print threads query too.
        Private Shared ReadOnly Gate As New Object
        Friend MetadataChanged As Boolean
        Private LastError As String = ""

        Friend Sub New(ByVal path As String)
            CompanyDB = IO.Path.GetFullPath(path)
            If Not IO.File.Exists(CompanyDB) Then
                Using schema As New IO.StreamReader(GetType(Company).Assembly.GetManifestResourceStream("company.sql"))
                    Execute(CompanyDB, schema.ReadToEnd(), Nothing)
                End Using
            End If
        End Sub

        Public ReadOnly Property CompanyDB As String
        ''' <summary>
        ''' Fixed to True here, whatever the connection; in the DI API it tells whether the company
        ''' logs on to its database server with Windows authentication.
        ''' </summary>
        Public ReadOnly Property UseTrusted As Boolean = True
        ''' <summary>
        ''' Always this machine's name here; in the DI API it is the database server the company
        ''' connects to.
        ''' </summary>
        Public ReadOnly Property Server As String = Environment.MachineName
        Public ReadOnly Property UserTables As New UserTables(Me)

        Public ReadOnly Property AttachMentPath As String
            Get
                ' Derived from the database file's folder here; in the DI API it is the
                ' attachments folder set in the company's general settings.
                Return IO.Path.Combine(IO.Path.GetDirectoryName(CompanyDB), "Attachments")
            End Get
        End Property

        Public Function GetLastErrorDescription() As String
            Return LastError
        End Function

        Public Function GetBusinessObject(ByVal pType As BoObjectTypes) As Object
            Select Case pType
                Case BoObjectTypes.oUserTables : Return New UserTablesMD(Me)
                Case BoObjectTypes.oUserFields : Return New UserFieldsMD(Me)
                ' Any other type, BoRecordset included, gives a Recordset here; the DI API returns
                ' an object of the type asked for.
                Case Else : Return New Recordset(Me)
            End Select
        End Function

        ''' <summary>Runs the statements, values bound as parameters; returns the first rows read.</summary>
        Friend Shared Function Execute(ByVal db As String, ByVal sql As String, ByVal params As IDictionary(Of String, Object)) As Rows
            Dim result As New Rows
            SyncLock Gate
                Using cn As New SqliteConnection("Data Source=" & db), cmd As SqliteCommand = cn.CreateCommand()
                    cn.Open()
                    cmd.CommandText = sql
                    If params IsNot Nothing Then
                        For Each p In params
                            cmd.Parameters.AddWithValue("@" & p.Key, If(p.Value, DBNull.Value))
                        Next
                    End If
                    Using reader = cmd.ExecuteReader()
                        Do
                            If result.Columns.Count = 0 AndAlso reader.FieldCount > 0 Then
                                For i = 0 To reader.FieldCount - 1
                                    result.Columns.Add(reader.GetName(i))
                                Next
                                While reader.Read()
                                    Dim row(reader.FieldCount - 1) As Object
                                    reader.GetValues(row)
                                    result.Values.Add(row)
                                End While
                            End If
                        Loop While reader.NextResult()
                    End Using
                End Using
            End SyncLock
            Return result
        End Function

        Friend Function Query(ByVal sql As String, ByVal params As IDictionary(Of String, Object)) As Rows
            Return Execute(CompanyDB, sql, params)
        End Function

        ''' <summary>0 when the statements ran, else an error code, with the message kept.</summary>
        Friend Function Attempt(ByVal sql As String, ByVal params As IDictionary(Of String, Object)) As Integer
            Try
                Query(sql, params)
                Return 0
            Catch ex As Exception
                LastError = ex.Message
                ' Every failure gives -1 here; the DI API returns a code that depends on the
                ' error, with GetLastErrorDescription giving its text.
                Return -1
            End Try
        End Function

        Friend Function ChangeMetadata(ByVal sql As String, ByVal params As IDictionary(Of String, Object)) As Integer
            Dim res As Integer = Attempt(sql, params)
            If res = 0 Then MetadataChanged = True
            Return res
        End Function
    End Class

    Public Class Recordset
        Private ReadOnly Comp As Company
        Friend Data As New Rows
        Private Position As Integer

        Friend Sub New(ByVal pComp As Company)
            Comp = pComp
        End Sub

        ''' <summary>T-SQL to SQLite: isnull, len, and a new statement at each INSERT, UPDATE or DELETE line.</summary>
        Public Sub DoQuery(ByVal sql As String)
            ' These rewrites exist only for SQLite: the DI API hands the statement text unchanged
            ' to the company's database server.
            sql = Regex.Replace(sql, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\blen\s*\(", "length(", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "^(?=[ \t]*(insert|update|delete)\b)", ";", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            Data = Comp.Query(sql.Trim().TrimStart(";"c), Nothing)
            Position = 0
        End Sub

        Public ReadOnly Property EoF As Boolean
            Get
                Return Position >= Data.Values.Count
            End Get
        End Property

        Public Sub MoveNext()
            Position += 1
        End Sub

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Data, Position)
            End Get
        End Property
    End Class

    ''' <summary>The fields of the current row, by index or by name in any case.</summary>
    Public Class Fields
        Private ReadOnly Data As Rows
        Private ReadOnly Row As Integer

        Friend Sub New(ByVal pData As Rows, ByVal pRow As Integer)
            Data = pData
            Row = pRow
        End Sub

        Public Function Item(ByVal index As Object) As Field
            If TypeOf index Is String Then
                Dim name As String = index
                index = Data.Columns.FindIndex(Function(c) String.Equals(c, name, StringComparison.OrdinalIgnoreCase))
                If index < 0 Then Throw New ArgumentException("Unknown field " & name)
            End If
            Return New Field(Data.Values(Row), index)
        End Function
    End Class

    Public Class Field
        Private ReadOnly Row As Object()
        Private ReadOnly Index As Integer

        Friend Sub New(ByVal pRow As Object(), ByVal pIndex As Integer)
            Row = pRow
            Index = pIndex
        End Sub

        ''' <summary>NULL reads as "".</summary>
        Public Property Value As Object
            Get
                Return If(Row(Index) Is Nothing OrElse IsDBNull(Row(Index)), "", Row(Index))
            End Get
            Set(ByVal value As Object)
                Row(Index) = value
            End Set
        End Property
    End Class

    Public Class UserTablesMD
        Private ReadOnly Comp As Company
        Public TableName As String
        Public TableDescription As String
        Public TableType As BoUTBTableType

        Friend Sub New(ByVal pComp As Company)
            Comp = pComp
        End Sub

        Public Function Add() As Integer
            Return Comp.ChangeMetadata("CREATE TABLE [@" & TableName & "] (Code TEXT PRIMARY KEY, Name TEXT); INSERT INTO OUTB (TableName, Descr) VALUES (@Name, @Descr)",
                                       New Dictionary(Of String, Object) From {{"Name", TableName}, {"Descr", TableDescription}})
        End Function
    End Class

    Public Class UserFieldsMD
        Private ReadOnly Comp As Company
        Public TableName As String
        Public Name As String
        Public Description As String
        Public Type As BoFieldTypes
        Public SubType As BoFldSubTypes
        Public Size As Integer
        Public ReadOnly ValidValues As New ValidValues

        Friend Sub New(ByVal pComp As Company)
            Comp = pComp
        End Sub

        Public Function Add() As Integer
            ' Size and SubType are ignored, and only numeric fields get an INTEGER column while
            ' every other type gets TEXT; the DI API creates the column with the field's type and
            ' size.
            Return Comp.ChangeMetadata("ALTER TABLE [@" & TableName & "] ADD COLUMN [U_" & Name & "] " & If(Type = BoFieldTypes.db_Numeric, "INTEGER", "TEXT") &
                                       "; INSERT INTO CUFD (TableID, AliasID, Descr) VALUES (@Table, @Alias, @Descr)",
                                       New Dictionary(Of String, Object) From {{"Table", "@" & TableName}, {"Alias", Name}, {"Descr", Description}})
        End Function
    End Class

    ''' <summary>The valid values are not kept: nothing here reads them.</summary>
    Public Class ValidValues
        Public Value As String
        Public Description As String

        ''' <summary>
        ''' Empty body: the value and description set before it are dropped, whereas in the DI API
        ''' Add appends them to the field's list of valid values.
        ''' </summary>
        Public Sub Add()
        End Sub
    End Class

    Public Class UserTables
        Private ReadOnly Comp As Company

        Friend Sub New(ByVal pComp As Company)
            Comp = pComp
        End Sub

        Public Function Item(ByVal name As String) As UserTable
            Return New UserTable(Comp, "@" & name)
        End Function
    End Class

    ''' <summary>One row of a user table [@NAME], read by its Code.</summary>
    Public Class UserTable
        Private ReadOnly Comp As Company
        Private ReadOnly Table As String
        Public Code As String
        Public Name As String
        Public ReadOnly UserFields As New UserFields

        Friend Sub New(ByVal pComp As Company, ByVal pTable As String)
            Comp = pComp
            Table = pTable
            GetByKey(Nothing)
        End Sub

        Public Function GetByKey(ByVal key As String) As Boolean
            Dim data As Rows = Comp.Query("SELECT * FROM [" & Table & "] WHERE Code = @Code", New Dictionary(Of String, Object) From {{"Code", key}})
            Dim found As Boolean = data.Values.Count > 0
            If Not found Then data.Values.Add(New Object(data.Columns.Count - 1) {})
            UserFields.Fields = New Fields(data, 0)
            UserFields.Columns = data.Columns
            If found Then
                Code = key
                Name = UserFields.Fields.Item("Name").Value
            End If
            Return found
        End Function

        ''' <summary>Code, Name and the user fields, by column.</summary>
        Private Function Values() As Dictionary(Of String, Object)
            Dim result As New Dictionary(Of String, Object) From {{"Code", Code}, {"Name", Name}}
            For Each column In UserFields.Columns.Where(Function(c) c.StartsWith("U_"))
                result(column) = UserFields.Fields.Item(column).Value
            Next
            Return result
        End Function

        Public Function Add() As Integer
            Dim row = Values()
            Return Comp.Attempt("INSERT INTO [" & Table & "] ([" & String.Join("], [", row.Keys) & "]) VALUES (@" & String.Join(", @", row.Keys) & ")", row)
        End Function

        Public Function Update() As Integer
            Dim row = Values()
            Return Comp.Attempt("UPDATE [" & Table & "] SET " & String.Join(", ", row.Keys.Select(Function(c) "[" & c & "] = @" & c)) & " WHERE Code = @Code", row)
        End Function
    End Class

    Public Class UserFields
        Public Fields As Fields
        Friend Columns As List(Of String)
    End Class

End Namespace
