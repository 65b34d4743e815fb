' Shared helpers open and release ADO.NET objects for Jet (OLE DB) and SQLite databases, and read
' strings from a reader. setDBObjects fills in a missing connection, sets its connection string
' and opens it, then replaces the caller's cmd with one bound to that connection. cleanUpDBObjects
' closes the reader, command and connection and sets all three caller variables to Nothing, so the
' two are called as a pair around each use.
Option Strict On
Option Explicit On


Public Class dbCommon
    ''' <summary>
    ''' Only wraps the path in quotes, e.g. C:\a b.db gives Data Source="C:\a b.db"; no provider or
    ''' password is added.
    ''' </summary>
    Public Shared Function getConnectionString(db_file As String) As String
        Return String.Format("Data Source=""{0}""", db_file)
    End Function

    ''' <summary>
    ''' DBオブジェクトを作成 or 再作成する
    ''' </summary>
    ''' <param name="conn"></param>
    ''' <param name="cmd"></param>
    ''' <param name="FileMdb"></param>
    ''' <remarks></remarks>
    Public Shared Sub setDBObjects(ByRef conn As OleDb.OleDbConnection, ByRef cmd As OleDb.OleDbCommand, FileMdb As String, Optional Password As String = Nothing)
        ' An existing connection is reused, so it must be closed beforehand, because its
        ' connection string is reset and it is opened again.
        If conn Is Nothing Then
            conn = New OleDb.OleDbConnection()
        End If

        If cmd Is Nothing Then
            cmd = New OleDb.OleDbCommand
        End If

        ' Only Nothing omits the password clause; any other string, even an empty one, is added.
        If Password Is Nothing Then
            conn.ConnectionString = String.Format("Provider=""Microsoft.Jet.OLEDB.4.0"";Data Source=""{0}"";", FileMdb)
        Else
            conn.ConnectionString = String.Format("Provider=""Microsoft.Jet.OLEDB.4.0"";Data Source=""{0}"";Jet OLEDB:Database Password=""{1}"";", FileMdb, Password)
        End If
        conn.Open()
        ' The caller's command is replaced here, so it always targets the connection just opened.
        cmd = conn.CreateCommand
        ' Lets pending window messages run after the open, which may take a while.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' DBオブジェクトを作成 or 再作成する
    ''' </summary>
    ''' <param name="conn"></param>
    ''' <param name="cmd"></param>
    ''' <param name="db_file"></param>
    ''' <remarks></remarks>
    Public Shared Sub setDBObjects(ByRef conn As SQLite.SQLiteConnection, ByRef cmd As SQLite.SQLiteCommand, db_file As String, Optional Password As String = Nothing)
        If conn Is Nothing Then
            conn = New SQLite.SQLiteConnection
        End If

        If cmd Is Nothing Then
            cmd = New SQLite.SQLiteCommand
        End If

        ' Unlike getConnectionString, the path is not quoted. For x.db with password p, the result
        ' is "Data Source=x.db; Password=p;".
        conn.ConnectionString = String.Format("Data Source={0}", db_file)

        If Password IsNot Nothing Then
            conn.ConnectionString &= String.Format("; Password={0};", Password)
        End If

        conn.Open()
        cmd = conn.CreateCommand
        Application.DoEvents()
    End Sub

    ' cmdは参照に変更した
    Public Shared Sub cleanUpDBObjects(ByRef conn As OleDb.OleDbConnection, ByRef cmd As OleDb.OleDbCommand, Optional ByRef Rdr As OleDb.OleDbDataReader = Nothing)
        ' Errors are ignored so every later step still runs, e.g. when cmd or conn is already
        ' Nothing or the reader fails to close.
        On Error Resume Next
        If Rdr IsNot Nothing Then
            Rdr.Close()
        End If
        cmd.Dispose()
        conn.Close()
        conn.Dispose()
        On Error GoTo 0
        ' Clearing the ByRef variables lets the next setDBObjects call build fresh objects.
        Rdr = Nothing
        cmd = Nothing
        conn = Nothing
    End Sub


    ''' <summary>
    ''' DBオブジェクトを解放する
    ''' </summary>
    ''' <param name="Rdr"></param>
    ''' <param name="cmd"></param>
    ''' <param name="conn"></param>
    ''' <remarks></remarks>
    Public Shared Sub cleanUpDBObjects(ByRef conn As SQLite.SQLiteConnection, ByRef cmd As SQLite.SQLiteCommand, Optional ByRef Rdr As SQLite.SQLiteDataReader = Nothing)
        ' Same pattern as the OLE DB overload: failures are skipped and the references are still
        ' cleared.
        On Error Resume Next
        If Rdr IsNot Nothing Then
            Rdr.Close()
        End If
        cmd.Dispose()
        conn.Close()
        conn.Dispose()
        On Error GoTo 0
        Rdr = Nothing
        cmd = Nothing
        conn = Nothing
    End Sub

    ''' <summary>
    ''' dbリーダーから文字を取得する
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getStringFromReader(obj As Object) As String
        Dim strRet As String
        ' DBNull becomes an empty string. Other values go through VB conversion, so 12 gives "12"
        ' and Nothing stays Nothing.
        If IsDBNull(obj) Then
            strRet = ""
        Else
            strRet = CType(obj, String)
        End If
        Return strRet
    End Function




End Class
