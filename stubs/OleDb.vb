' Stand-in for the Jet OLE DB provider (System.Data.OleDb), which Mono does not implement.
' These types are compiled into GUI, so they serve its code in place of the framework's. They
' hand on to SQLite through Mono.Data.Sqlite: Data Source names the file (an SQLite file named
' .mdb), the rest of the connection string is accepted. The given Jet SQL is turned into SQLite's
' dialect: #...# dates, True/False as -1/0, + joining text, "..." strings, Left(), ? by position.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Enum OleDbType
        [Date] = 7
        VarChar = 200
    End Enum

    Public Class OleDbConnection
        Implements IDisposable

        Private m_sqlite As SqliteConnection
        ''' <summary>As with Jet, a connection serves one open reader at a time.</summary>
        Friend OpenReader As OleDbDataReader

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(JetInStr))
            SqliteFunction.RegisterFunction(GetType(JetLeft))
        End Sub

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Property ConnectionString As String

        Public ReadOnly Property State As ConnectionState
            Get
                If m_sqlite Is Nothing Then Return ConnectionState.Closed
                Return m_sqlite.State
            End Get
        End Property

        Friend ReadOnly Property Sqlite As SqliteConnection
            Get
                Return m_sqlite
            End Get
        End Property

        ''' <summary>The file named by Data Source; the other keys are accepted.</summary>
        Public Shared Function DataSource(ByVal connectionString As String) As String
            For Each part As String In If(connectionString, "").Split(";"c)
                Dim pair() As String = part.Split(New Char() {"="c}, 2)
                If pair.Length = 2 AndAlso pair(0).Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase) Then
                    Return pair(1).Trim()
                End If
            Next
            Return ""
        End Function

        ''' <summary>Opens the file as Jet does: a missing file or one that is no database fails.</summary>
        Public Shared Function OpenFile(ByVal path As String) As SqliteConnection
            If Not File.Exists(path) Then
                Throw New OleDbException("Could not find file '" & path & "'.")
            End If
            Dim connection As New SqliteConnection("Data Source=" & path & ";FailIfMissing=True;Journal Mode=Wal;Default Timeout=30")
            Try
                connection.Open()
                Using command As New SqliteCommand("SELECT count(*) FROM sqlite_master", connection)
                    command.ExecuteNonQuery()
                End Using
            Catch ex As SqliteException
                connection.Dispose()
                Throw New OleDbException("Unrecognized database format '" & path & "'. " & ex.Message)
            End Try
            Return connection
        End Function

        Public Sub Open()
            ' A second Open opens a new SQLite connection over the first, where the real
            ' connection throws InvalidOperationException when it is already open.
            m_sqlite = OpenFile(DataSource(ConnectionString))
        End Sub

        Public Sub Close()
            If OpenReader IsNot Nothing Then OpenReader.Close()
            If m_sqlite IsNot Nothing Then
                m_sqlite.Dispose()
                m_sqlite = Nothing
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Public Function BeginTransaction(ByVal isolationLevel As IsolationLevel) As OleDbTransaction
            ' The isolation level is ignored, where the real provider passes it on to the
            ' database.
            Return New OleDbTransaction(m_sqlite.BeginTransaction())
        End Function
    End Class

    Public Class OleDbException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class OleDbTransaction
        Friend ReadOnly Inner As SqliteTransaction

        Friend Sub New(ByVal inner As SqliteTransaction)
            Me.Inner = inner
        End Sub

        Public Sub Commit()
            Inner.Commit()
        End Sub

        Public Sub Rollback()
            Inner.Rollback()
        End Sub
    End Class

    Public Class OleDbParameter
        Public Property ParameterName As String
        Public Property Value As Object
        Public Property OleDbType As OleDbType
    End Class

    Public Class OleDbParameterCollection
        Inherits List(Of OleDbParameter)

        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As OleDbParameter
            Dim parameter As New OleDbParameter With {.ParameterName = parameterName, .Value = value}
            MyBase.Add(parameter)
            Return parameter
        End Function

        Public Overloads Function Add(ByVal parameterName As String, ByVal type As OleDbType) As OleDbParameter
            Dim parameter As New OleDbParameter With {.ParameterName = parameterName, .OleDbType = type}
            MyBase.Add(parameter)
            Return parameter
        End Function
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Public Sub New()
        End Sub

        Public Sub New(ByVal commandText As String)
            Me.CommandText = commandText
        End Sub

        Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection, ByVal transaction As OleDbTransaction)
            Me.New(commandText, connection)
            Me.Transaction = transaction
        End Sub

        Public Property CommandText As String
        ''' <summary>
        ''' CommandType is stored but never read, and the text always runs as SQL, whereas the real
        ''' command also handles StoredProcedure and TableDirect.
        ''' </summary>
        Public Property CommandType As CommandType = CommandType.Text
        Public Property Connection As OleDbConnection
        Public Property Transaction As OleDbTransaction
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        ''' <summary>Jet SQL in SQLite's dialect, each ? as @p0, @p1... in order.</summary>
        Public Shared Function Translate(ByVal jet As String) As String
            Dim sql As New StringBuilder
            Dim index As Integer = 0
            Dim parameter As Integer = 0
            While index < jet.Length
                Dim c As Char = jet(index)
                Select Case c
                    Case "'"c, """"c, "#"c, "["c
                        Dim closing As Char = If(c = "["c, "]"c, c)
                        Dim finish As Integer = jet.IndexOf(closing, index + 1)
                        If finish < 0 Then finish = jet.Length - 1
                        Dim inside As String = jet.Substring(index + 1, finish - index - 1)
                        If c = "#"c Then
                            ' Jet reads a date month first, and day first only where that is no date.
                            Dim stamp As Date
                            If Not DateTime.TryParse(inside, CultureInfo.InvariantCulture, DateTimeStyles.None, stamp) Then stamp = DateTime.Parse(inside, CultureInfo.GetCultureInfo("en-GB"))
                            inside = "'" & stamp.ToString("yyyy-MM-dd HH:mm:ss") & "'"
                        ElseIf c = """"c Then
                            inside = "'" & inside.Replace("'", "''") & "'"
                        Else
                            inside = jet.Substring(index, finish - index + 1)
                        End If
                        sql.Append(inside)
                        index = finish
                    ' Every + becomes text joining, numbers included: 1 + 2 gives '12' here, where
                    ' Jet gives 3.
                    Case "+"c
                        sql.Append("||")
                    Case "?"c
                        sql.Append("@p" & parameter)
                        parameter += 1
                    Case Else
                        If Char.IsLetter(c) AndAlso (index = 0 OrElse Not (Char.IsLetterOrDigit(jet(index - 1)) OrElse jet(index - 1) = "_"c OrElse jet(index - 1) = "."c)) Then
                            Dim finish As Integer = index
                            While finish < jet.Length AndAlso (Char.IsLetterOrDigit(jet(finish)) OrElse jet(finish) = "_"c)
                                finish += 1
                            End While
                            Dim word As String = jet.Substring(index, finish - index)
                            If word.Equals("true", StringComparison.OrdinalIgnoreCase) Then
                                word = "-1"
                            ElseIf word.Equals("false", StringComparison.OrdinalIgnoreCase) Then
                                word = "0"
                            ElseIf word.Equals("left", StringComparison.OrdinalIgnoreCase) AndAlso jet.Substring(finish).TrimStart().StartsWith("(") Then
                                word = "JetLeft"
                            End If
                            sql.Append(word)
                            index = finish - 1
                        Else
                            sql.Append(c)
                        End If
                End Select
                index += 1
            End While
            Return sql.ToString()
        End Function

        Friend Function Prepare() As SqliteCommand
            If Connection.OpenReader IsNot Nothing Then Throw New InvalidOperationException("There is already an open DataReader associated with this Connection which must be closed first.")
            Dim command As New SqliteCommand(Translate(CommandText), Connection.Sqlite)
            ' Nothing here checks that a command run while a transaction is pending has been given
            ' it; the real provider throws InvalidOperationException when it has not.
            If Transaction IsNot Nothing Then command.Transaction = Transaction.Inner
            For i As Integer = 0 To Parameters.Count - 1
                Dim value As Object = Parameters(i).Value
                If TypeOf value Is Boolean Then value = If(CBool(value), -1, 0)
                ' The OleDbType given to Parameters.Add plays no part: the value reaches SQLite
                ' with its own .NET type (a Boolean becomes -1 or 0), where the real provider
                ' converts it to that type.
                command.Parameters.AddWithValue("@p" & i, If(value, DBNull.Value))
            Next
            Return command
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using command As SqliteCommand = Prepare()
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return ExecuteReader(CommandBehavior.Default)
        End Function

        ''' <summary>A statement that returns no rows runs to its end at once, as Jet's does, so
        ''' that it holds no lock while its reader stays open.</summary>
        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
            Dim command As SqliteCommand = Prepare()
            If Not CommandText.TrimStart().StartsWith("select", StringComparison.OrdinalIgnoreCase) Then
                command.ExecuteNonQuery()
                command.CommandText = "SELECT 1 WHERE 0"
                command.Parameters.Clear()
            End If
            Connection.OpenReader = New OleDbDataReader(command, Connection, behavior = CommandBehavior.CloseConnection)
            Return Connection.OpenReader
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Unlike the real reader, this one is not IDisposable, so it cannot go in a Using block, and
    ''' only Close releases it.
    ''' </summary>
    Public Class OleDbDataReader
        Private ReadOnly m_command As SqliteCommand
        Private ReadOnly m_reader As SqliteDataReader
        Private ReadOnly m_connection As OleDbConnection
        Private ReadOnly m_closeConnection As Boolean
        Private m_onRow As Boolean

        ''' <summary>Closing the reader releases its statement and its connection for the next
        ''' command, and closes the connection too where it was opened with CloseConnection.</summary>
        Friend Sub New(ByVal command As SqliteCommand, ByVal connection As OleDbConnection, ByVal closeConnection As Boolean)
            m_command = command
            m_reader = command.ExecuteReader()
            m_connection = connection
            m_closeConnection = closeConnection
        End Sub

        Public Function Read() As Boolean
            m_onRow = m_reader.Read()
            Return m_onRow
        End Function

        Public ReadOnly Property HasRows As Boolean
            Get
                Return m_reader.HasRows
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer
            Get
                Return m_reader.FieldCount
            End Get
        End Property

        Public Function GetName(ByVal ordinal As Integer) As String
            Return m_reader.GetName(ordinal)
        End Function

        ''' <summary>Column names are found without regard to case, as Jet finds them.</summary>
        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                For i As Integer = 0 To m_reader.FieldCount - 1
                    If String.Equals(m_reader.GetName(i), name, StringComparison.OrdinalIgnoreCase) Then Return Item(i)
                Next
                Throw New IndexOutOfRangeException(name)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                If Not m_onRow Then Throw New InvalidOperationException("No data exists for the row/column.")
                Return m_reader.GetValue(ordinal)
            End Get
        End Property

        Friend ReadOnly Property Inner As SqliteDataReader
            Get
                Return m_reader
            End Get
        End Property

        Public Sub Close()
            If m_connection.OpenReader Is Me Then m_connection.OpenReader = Nothing
            m_reader.Close()
            m_command.Dispose()
            If m_closeConnection Then m_connection.Close()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        Public Property SelectCommand As OleDbCommand

        ''' <summary>Opens the connection if needed, fills a table of that name and leaves the
        ''' connection as it found it.</summary>
        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Dim connection As OleDbConnection = SelectCommand.Connection
            Dim wasClosed As Boolean = connection.State = ConnectionState.Closed
            If wasClosed Then connection.Open()
            Try
                Dim reader As OleDbDataReader = SelectCommand.ExecuteReader()
                Dim table As DataTable = If(dataSet.Tables(srcTable), dataSet.Tables.Add(srcTable))
                For i As Integer = 0 To reader.FieldCount - 1
                    ' Every column is typed Object whatever its data, where the real Fill gives
                    ' each column the source's type. When the table already holds a column of the
                    ' same name, Columns.Add throws here, where the real Fill adds the rows to the
                    ' existing columns.
                    table.Columns.Add(reader.GetName(i), GetType(Object))
                Next
                Dim values(reader.FieldCount - 1) As Object
                While reader.Read()
                    reader.Inner.GetValues(values)
                    table.Rows.Add(values)
                End While
                reader.Close()
                Return table.Rows.Count
            Finally
                If wasClosed Then connection.Close()
            End Try
        End Function
    End Class

    ''' <summary>
    ''' InStr is registered with three arguments only, so Jet's two-argument form InStr(text,
    ''' sought) finds no function here.
    ''' </summary>
    <SqliteFunction(Name:="InStr", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Friend Class JetInStr
        Inherits SqliteFunction

        ''' <summary>Jet's InStr(start, text, sought): 1-based place, 0 when absent, Null when
        ''' either text is Null.</summary>
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsDBNull(args(1)) OrElse IsDBNull(args(2)) Then Return DBNull.Value
            Return InStr(CInt(args(0)), CStr(args(1)), CStr(args(2)), CompareMethod.Text)
        End Function
    End Class

    <SqliteFunction(Name:="JetLeft", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class JetLeft
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsDBNull(args(0)) Then Return DBNull.Value
            Return Microsoft.VisualBasic.Left(CStr(args(0)), CInt(args(1)))
        End Function
    End Class

End Namespace
