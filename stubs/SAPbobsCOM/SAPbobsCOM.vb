' Stand-in for the company's DI API (SAPbobsCOM), which can't be had here: a plain replacement over a
' SQLite company database (Mono.Data.Sqlite), with only the members that the add-on calls. The
' connection string that the client was started with is the database file's path.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Enum BoObjectTypes
    oUserTables
    oUserFields
    oUserObjectsMD
    BoRecordset
End Enum

Public Enum BoFieldTypes
    db_Alpha
    db_Date
End Enum

Public Enum BoUTBTableType
    bott_NoObject
End Enum

Public Class Company
    Friend ReadOnly Connection As SqliteConnection
    Private m_ErrCode As Integer
    Private m_ErrMsg As String = ""

    Public Sub New(ByVal DatabaseFile As String)
        Connection = New SqliteConnection("Data Source=" & DatabaseFile)
        Connection.Open()
    End Sub

    Public Function GetBusinessObject(ByVal Object_Type As BoObjectTypes) As Object
        Select Case Object_Type
            Case BoObjectTypes.BoRecordset
                Return New Recordset(Me)
            Case BoObjectTypes.oUserTables
                Return New UserTablesMD(Me)
            Case BoObjectTypes.oUserFields
                Return New UserFieldsMD(Me)
            Case Else
                Return New UserObjectsMD()
        End Select
    End Function

    Public Sub GetLastError(ByRef errCode As Integer, ByRef errMsg As String)
        errCode = m_ErrCode
        errMsg = m_ErrMsg
    End Sub

    Public Sub Disconnect()
        Connection.Close()
    End Sub

    ''' <summary>
    ''' Runs a metadata statement; a failure is kept for GetLastError and gives a non-zero code.
    ''' </summary>
    Friend Function Execute(ByVal Sql As String) As Integer
        Try
            Using cmd As New SqliteCommand(Sql, Connection)
                cmd.ExecuteNonQuery()
            End Using
            Return 0
        Catch ex As SqliteException
            m_ErrCode = If(ex.ErrorCode = 0, -1, -Math.Abs(ex.ErrorCode))
            m_ErrMsg = ex.Message
            Return m_ErrCode
        End Try
    End Function

    ''' <summary>
    ''' The first column of each row that a query with one parameter, @p, gives.
    ''' </summary>
    Friend Function Column(ByVal Sql As String, ByVal Value As String) As List(Of String)
        Dim values As New List(Of String)
        Using cmd As New SqliteCommand(Sql, Connection)
            cmd.Parameters.AddWithValue("@p", Value)
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    values.Add(reader.GetString(0))
                End While
            End Using
        End Using
        Return values
    End Function
End Class

Public Class Recordset
    Private ReadOnly m_Company As Company
    Friend ReadOnly Names As New List(Of String)
    Friend ReadOnly Rows As New List(Of Object())
    Friend Position As Integer

    Friend Sub New(ByVal Company As Company)
        m_Company = Company
    End Sub

    ''' <summary>
    ''' Runs the add-on's T-SQL text on SQLite and keeps every row; a NULL reads as "".
    ''' </summary>
    Public Sub DoQuery(ByVal QueryStr As String)
        Names.Clear()
        Rows.Clear()
        Position = 0
        Using cmd As New SqliteCommand(ToSqlite(QueryStr), m_Company.Connection)
            Using reader = cmd.ExecuteReader()
                For i As Integer = 0 To reader.FieldCount - 1
                    Names.Add(reader.GetName(i))
                Next
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    For i As Integer = 0 To reader.FieldCount - 1
                        row(i) = If(reader.IsDBNull(i), "", reader.GetValue(i))
                    Next
                    Rows.Add(row)
                End While
            End Using
        End Using
    End Sub

    Public ReadOnly Property RecordCount As Integer
        Get
            Return Rows.Count
        End Get
    End Property

    Public Sub MoveNext()
        Position += 1
    End Sub

    Public ReadOnly Property Fields As Fields
        Get
            Return New Fields(Me)
        End Get
    End Property

    ''' <summary>
    ''' Maps the T-SQL forms that the add-on uses to SQLite: the [dbo]. prefix, @@version, ISNULL,
    ''' LEN, CONVERT(VARCHAR(10), x, 105), datediff(dd, a, b), getdate(), + between strings and
    ''' TOP n.
    ''' </summary>
    Friend Shared Function ToSqlite(ByVal Sql As String) As String
        Const ic As RegexOptions = RegexOptions.IgnoreCase
        Sql = Regex.Replace(Sql, "\[dbo\]\.", "", ic)
        Sql = Regex.Replace(Sql, "@@version", "('Stand-in company database, SQLite ' || sqlite_version())", ic)
        Sql = Regex.Replace(Sql, "\bisnull\s*\(", "ifnull(", ic)
        Sql = Regex.Replace(Sql, "\blen\s*\(", "length(", ic)
        Sql = Regex.Replace(Sql, "\bconvert\s*\(\s*varchar\s*\(\s*10\s*\)\s*,\s*([\w.]+)\s*,\s*105\s*\)", "strftime('%d-%m-%Y', $1)", ic)
        Sql = Regex.Replace(Sql, "\bdatediff\s*\(\s*dd\s*,\s*([\w.]+)\s*,\s*([\w.]+(?:\(\s*\))?)\s*\)", "cast(julianday(date($2)) - julianday(date($1)) as integer)", ic)
        Sql = Regex.Replace(Sql, "\bgetdate\s*\(\s*\)", "datetime('now', 'localtime')", ic)

        ' + beside a string literal joins strings.
        Dim text As New System.Text.StringBuilder
        Dim quoted As Boolean
        For i As Integer = 0 To Sql.Length - 1
            Dim c As Char = Sql(i)
            If c = "'"c Then quoted = Not quoted
            If c = "+"c AndAlso Not quoted AndAlso (Sql.Substring(0, i).TrimEnd().EndsWith("'") OrElse Sql.Substring(i + 1).TrimStart().StartsWith("'")) Then
                text.Append("||")
            Else
                text.Append(c)
            End If
        Next
        Sql = text.ToString()

        ' TOP n becomes LIMIT n at the end of its own select, which a sub-select's parenthesis ends.
        Dim top As Match = Regex.Match(Sql, "\bselect\s+top\s+(\d+)\s", ic)
        While top.Success
            Dim depth As Integer = 0
            Dim pos As Integer = top.Index + top.Length
            quoted = False
            While pos < Sql.Length
                Dim c As Char = Sql(pos)
                If c = "'"c Then quoted = Not quoted
                If Not quoted AndAlso c = "("c Then depth += 1
                If Not quoted AndAlso c = ")"c Then
                    If depth = 0 Then Exit While
                    depth -= 1
                End If
                pos += 1
            End While
            Sql = Sql.Substring(0, top.Index) & "select " & Sql.Substring(top.Index + top.Length, pos - top.Index - top.Length) & " limit " & top.Groups(1).Value & Sql.Substring(pos)
            top = Regex.Match(Sql, "\bselect\s+top\s+(\d+)\s", ic)
        End While
        Return Sql
    End Function
End Class

Public Class Fields
    Private ReadOnly m_Recordset As Recordset

    Friend Sub New(ByVal Recordset As Recordset)
        m_Recordset = Recordset
    End Sub

    ''' <summary>
    ''' A field by its position or by its column name, in any case.
    ''' </summary>
    Public Function Item(ByVal Index As Object) As Field
        Dim column As Integer
        If TypeOf Index Is String Then
            column = m_Recordset.Names.FindIndex(Function(n) String.Equals(n, CStr(Index), StringComparison.OrdinalIgnoreCase))
            If column < 0 Then Throw New ArgumentException("No field " & CStr(Index) & " in the recordset")
        Else
            column = CInt(Index)
        End If
        Return New Field(m_Recordset, column)
    End Function
End Class

Public Class Field
    Private ReadOnly m_Recordset As Recordset
    Private ReadOnly m_Column As Integer

    Friend Sub New(ByVal Recordset As Recordset, ByVal Column As Integer)
        m_Recordset = Recordset
        m_Column = Column
    End Sub

    ''' <summary>
    ''' The current row's value; Nothing past the last row, as on an empty result.
    ''' </summary>
    Public ReadOnly Property Value As Object
        Get
            If m_Recordset.Position >= m_Recordset.Rows.Count Then Return Nothing
            Return m_Recordset.Rows(m_Recordset.Position)(m_Column)
        End Get
    End Property
End Class

''' <summary>
''' A user table is the database table "@" followed by its name, with the columns Code and Name.
''' </summary>
Public Class UserTablesMD
    Private ReadOnly m_Company As Company
    Public Property TableName As String
    Public Property TableDescription As String
    Public Property TableType As BoUTBTableType

    Friend Sub New(ByVal Company As Company)
        m_Company = Company
    End Sub

    Public Function GetByKey(ByVal Key As String) As Boolean
        Return m_Company.Column("select name from sqlite_master where type = 'table' and name = @p collate nocase", "@" & Key).Count > 0
    End Function

    Public Function Add() As Integer
        Return m_Company.Execute("create table [@" & TableName & "] (Code varchar(50) primary key, Name varchar(100))")
    End Function
End Class

''' <summary>
''' A user field is the column "U_" followed by its name; a table's user fields are counted from 0
''' in the order they were added.
''' </summary>
Public Class UserFieldsMD
    Private ReadOnly m_Company As Company
    Public Property TableName As String
    Public Property Name As String
    Public Property Description As String
    Public Property Type As BoFieldTypes
    Public Property Size As Integer

    Friend Sub New(ByVal Company As Company)
        m_Company = Company
    End Sub

    Public Function GetByKey(ByVal TableName As String, ByVal FieldID As Integer) As Boolean
        Return m_Company.Column("select name from pragma_table_info(@p) where name like 'U\_%' escape '\'", TableName).Count > FieldID
    End Function

    Public Function Add() As Integer
        ' Dates are kept as text, as SQLite has no date type.
        Dim columnType As String = If(Type = BoFieldTypes.db_Alpha, "varchar(" & Size & ")", "text")
        Return m_Company.Execute("alter table [@" & TableName & "] add column [U_" & Name & "] " & columnType)
    End Function
End Class

Public Class UserObjectsMD
End Class
