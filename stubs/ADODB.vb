' Stand-in for the ADODB.Connection and ADOX.Catalog COM objects, which do not exist here. They
' read the same SQLite file as the System.Data.OleDb stand-in. Tables(name) and Columns(name)
' throw when the table or column is missing, as ADOX does.
Imports System.Data.OleDb
Imports Mono.Data.Sqlite

Namespace Global.ADODB

    Public Class Connection
        Friend Sqlite As SqliteConnection

        Public Sub Open(ByVal connectionString As String)
            ' Only Data Source is read from the string; Provider and the other keys that ADO would
            ' act on are ignored.
            Sqlite = OleDbConnection.OpenFile(OleDbConnection.DataSource(connectionString))
        End Sub

        ''' <summary>
        ''' Closing an unopened connection does nothing here, where ADO raises an error.
        ''' </summary>
        Public Sub Close()
            If Sqlite IsNot Nothing Then Sqlite.Dispose()
            Sqlite = Nothing
        End Sub
    End Class

End Namespace

Namespace Global.ADOX

    Public Class Catalog
        Public Property ActiveConnection As ADODB.Connection

        Public ReadOnly Property Tables(ByVal name As String) As Table
            Get
                Dim table As New Table
                Using command As New SqliteCommand("PRAGMA table_info(" & name & ")", ActiveConnection.Sqlite)
                    Using reader As SqliteDataReader = command.ExecuteReader()
                        While reader.Read()
                            table.Names.Add(CStr(reader("name")))
                        End While
                    End Using
                End Using
                If table.Names.Count = 0 Then Throw New ArgumentException("Item cannot be found in the collection: " & name)
                Return table
            End Get
        End Property
    End Class

    Public Class Table
        Friend ReadOnly Names As New List(Of String)

        Public ReadOnly Property Columns(ByVal name As String) As Column
            Get
                For Each existing As String In Names
                    If String.Equals(existing, name, StringComparison.OrdinalIgnoreCase) Then Return New Column With {.Name = existing}
                Next
                Throw New ArgumentException("Item cannot be found in the collection: " & name)
            End Get
        End Property
    End Class

    Public Class Column
        Public Property Name As String
    End Class

End Namespace
