' Wraps SQL Server access in shared helpers. NewCn resolves a connection string from an argument
' or appSettings, GetDBTable fills a DataTable, GetDbVal runs a scalar query, and CreateSqlCommand
' and CheckConnection build or prepare commands. The query helpers share one ownership rule: when
' the caller passes no connection, they create one through NewCn and close it through CloseCn
' before returning; a caller's connection is never closed by them. CheckConnection instead hands
' back a connection and transaction it began, leaving commit, rollback and closing to the caller.
' ParameterCollection is a name-indexed IDataParameterCollection that the overloads accept
' alongside plain parameter arrays.
Imports Microsoft.VisualBasic
Imports System
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Public Class SQLDBTool
    ''' <summary>
    ''' Tries the sources in order and keeps the first non-empty one: the argument, then the
    ''' appSettings keys SqlDBCn, SqlDBConnStr and SqlDBConnStr.ConnectionString. The connection is
    ''' returned unopened, and if every source is empty it is built with no connection string.
    ''' </summary>
    Public Shared Function NewCn(Optional ByVal parSqlCnTxt As String = Nothing) As SqlClient.SqlConnection
        Dim strCn As String
        ' VB compares a String to Nothing as if Nothing were an empty string, so an empty argument
        ' also falls through to the configuration lookups.
        If parSqlCnTxt <> Nothing Then
            strCn = parSqlCnTxt
        End If
        If strCn = Nothing Then
            Try
                ' A missing key yields Nothing, so the next check moves on to the following key.
                strCn = ConfigurationSettings.AppSettings("SqlDBCn")
            Catch ex As Exception
            End Try
        End If
        If strCn = Nothing Then
            Try
                strCn = ConfigurationSettings.AppSettings("SqlDBConnStr")
            Catch ex As Exception
            End Try
        End If
        If strCn = Nothing Then
            strCn = ConfigurationSettings.AppSettings("SqlDBConnStr.ConnectionString")
        End If
        Return New SqlConnection(strCn)
    End Function

    ''' <summary>
    ''' The connection is taken ByRef so the caller's variable, or a property, which VB copies back,
    ''' ends up Nothing. Returns False only when disposing or closing throws; a Nothing argument
    ''' does nothing and returns True.
    ''' </summary>
    Public Shared Function CloseCn(ByRef parCn As SqlClient.SqlConnection) As Boolean
        Try
            If parCn Is Nothing = False Then
                parCn.Dispose()
                parCn.Close()
                parCn = Nothing
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Runs a query through a SqlDataAdapter and returns the filled table. The connection is not
    ''' opened here, because Fill opens a closed connection for its own use and closes it again, so
    ''' a caller's connection keeps the state it came in with. When parCn is Nothing a connection is
    ''' created and then closed, and CloseCn resets parCn to Nothing.
    ''' </summary>
    Public Shared Function GetDBTable(ByVal parSQLTxt As String, _
                                      Optional ByVal Params As IDataParameterCollection = Nothing, _
                                      Optional ByRef parCn As SqlClient.SqlConnection = Nothing, _
                                      Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing _
                                      ) As DataTable
        Dim NewCnjudge As Boolean
        If parCn Is Nothing Then
            parCn = NewCn()
            NewCnjudge = True
        Else
            NewCnjudge = False
        End If

        Dim dtTable As New DataTable
        Dim daAdptr As New SqlDataAdapter(parSQLTxt, parCn)
        With daAdptr
            With .SelectCommand
                ' When given, parTrans has to belong to the same connection as the command;
                ' Nothing runs the query outside a transaction.
                .Transaction = parTrans
                If Params Is Nothing = False Then
                    ' Each entry is cast to SqlParameter, so any other IDataParameter type in
                    ' Params throws InvalidCastException.
                    For Each sqlParam As SqlParameter In Params
                        .Parameters.Add(sqlParam)
                    Next
                End If
            End With
            .Fill(dtTable)
        End With
        If NewCnjudge = True Then CloseCn(parCn)
        Return dtTable
    End Function

    ''' <summary>
    ''' Fills a table from a prepared command. A command without a connection gets one from NewCn,
    ''' which is closed on both success and failure; because CloseCn receives the Connection
    ''' property ByRef, VB writes Nothing back into it, so the command returns with no connection. A
    ''' command that already had a connection has it opened if needed and left open.
    ''' </summary>
    Public Shared Function GetDBTable(ByVal parSqlCm As SqlClient.SqlCommand) As DataTable
        Dim NewCnjudge As Boolean
        Dim dtTable As DataTable
        With parSqlCm
            If .Connection Is Nothing Then
                .Connection = NewCn()
                NewCnjudge = True
            Else
                NewCnjudge = False
            End If

            If .Connection.State <> ConnectionState.Open Then
                .Connection.Open()
            End If
            Dim daAdpt As New SqlClient.SqlDataAdapter
            With daAdpt
                .SelectCommand = parSqlCm
                .SelectCommand.Transaction = parSqlCm.Transaction
                dtTable = New DataTable
                Try
                    .Fill(dtTable)
                Catch ex As Exception
                    ' Only a connection made here is closed before rethrowing, and Throw without
                    ' an argument keeps the original stack trace.
                    If NewCnjudge = True Then CloseCn(parSqlCm.Connection)
                    Throw
                End Try
            End With
        End With
        If NewCnjudge = True Then
            With parSqlCm
                CloseCn(.Connection)
            End With
        End If
        Return dtTable
    End Function

    ''' <summary>
    ''' Returns the first column of the first row from ExecuteScalar. The result is Nothing when the
    ''' query yields no rows and DBNull.Value when that cell is SQL NULL. Unlike GetDBTable, this
    ''' opens parCn explicitly, so a closed caller connection is left open afterwards.
    ''' </summary>
    Public Shared Function GetDbVal(ByVal parSQLTxt As String, _
                                      Optional ByVal Params As IDataParameterCollection = Nothing, _
                                      Optional ByRef parCn As SqlClient.SqlConnection = Nothing, _
                                      Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing _
                                      ) As Object
        Dim NewCnjudge As Boolean
        If parCn Is Nothing Then
            parCn = NewCn()
            NewCnjudge = True
        Else
            NewCnjudge = False
        End If

        If parCn.State <> ConnectionState.Open Then
            parCn.Open()
        End If

        Dim objSqlCm As New SqlClient.SqlCommand(parSQLTxt, parCn, parTrans)
        If Params Is Nothing = False Then
            For Each sqlParam As SqlParameter In Params
                objSqlCm.Parameters.Add(sqlParam)
            Next
        End If

        Dim objRet As Object
        Try
            objRet = objSqlCm.ExecuteScalar
        Catch ex As Exception
            ' On failure a connection made here is closed and the exception is rethrown unchanged.
            If NewCnjudge = True Then CloseCn(parCn)
            Throw
        End Try
        ' With a caller-supplied connection, neither the connection nor the command is closed or
        ' disposed here.
        If NewCnjudge = True Then
            CloseCn(parCn)
            objSqlCm.Dispose()
        End If
        Return objRet
    End Function

    ''' <summary>
    ''' Scalar counterpart of the command overload of GetDBTable, with the same ownership rule. When
    ''' the connection was created here, the caller's command is also disposed, and CloseCn's ByRef
    ''' parameter resets its Connection property to Nothing, so the caller gets back a disposed
    ''' command with no connection.
    ''' </summary>
    Public Shared Function GetDbVal(ByVal parSqlCm As SqlClient.SqlCommand) As Object
        Dim NewCnjudge As Boolean
        Dim objRet As Object
        With parSqlCm
            If .Connection Is Nothing Then
                .Connection = NewCn()
                NewCnjudge = True
            Else
                NewCnjudge = False
            End If

            If .Connection.State <> ConnectionState.Open Then
                .Connection.Open()
            End If
            Try
                objRet = .ExecuteScalar
            Catch ex As Exception
                If NewCnjudge = True Then CloseCn(.Connection)
                Throw
            End Try
        End With
        If NewCnjudge = True Then
            With parSqlCm
                CloseCn(.Connection)
            End With
            parSqlCm.Dispose()
        End If
        Return objRet
    End Function

    ''' <summary>
    ''' Builds a new text command from the SQL, parameters, connection and transaction, any of which
    ''' may be Nothing; it is neither opened nor executed. Built without a connection, it suits the
    ''' command overloads of GetDBTable and GetDbVal, which then create and close their own.
    ''' </summary>
    Public Shared Function CreateSqlCommand(ByVal parSql As String, _
                                            ByVal parameters As IDataParameter(), _
                                            Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, _
                                            Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, _
                                            Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                            ) As SqlClient.SqlCommand
        Dim objSqlCm = New SqlClient.SqlCommand
        If parameters Is Nothing = False Then
            For Each param As IDataParameter In parameters
                objSqlCm.Parameters.Add(param)
            Next
        End If
        objSqlCm.CommandText = parSql
        objSqlCm.CommandType = CommandType.Text
        objSqlCm.Transaction = parSqlTrans
        objSqlCm.Connection = parSqlCn
        Return objSqlCm
    End Function

    ''' <summary>
    ''' Same as the array overload but takes a ParameterCollection. Entries are cast to
    ''' IDataParameter while enumerating, so an object of another type stored through the
    ''' Object-typed Item setter or Insert throws here.
    ''' </summary>
    Public Shared Function CreateSqlCommand(ByVal parSql As String, _
                                            ByVal parameters As SQLDBTool.ParameterCollection, _
                                            Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, _
                                            Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, _
                                            Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                            ) As SqlClient.SqlCommand
        Dim objSqlCm = New SqlClient.SqlCommand
        If parameters Is Nothing = False Then
            For Each param As IDataParameter In parameters
                objSqlCm.Parameters.Add(param)
            Next
        End If
        objSqlCm.CommandText = parSql
        objSqlCm.CommandType = CommandType.Text
        objSqlCm.Transaction = parSqlTrans
        objSqlCm.Connection = parSqlCn
        Return objSqlCm
    End Function

    ''' <summary>
    ''' Resolves which command a caller should run, in one of three cases. A supplied parSqlCm is
    ''' returned as objSqlCm, and nothing else is touched. With no command but a parTrans, a new
    ''' command is created on that transaction's connection and enlisted in it. With neither, parCn,
    ''' or a new connection from NewCn, is opened and a transaction is begun on it.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef parSqlCm As SqlCommand, _
                                           ByRef parTrans As SqlTransaction, _
                                           ByRef parCn As SqlConnection, _
                                           Optional ByRef objSqlCm As SqlCommand = Nothing, _
                                           Optional ByRef objSqlTrans As SqlTransaction = Nothing, _
                                           Optional ByRef objSqlCn As SqlConnection = Nothing _
                                           ) As Boolean
        Dim bolNewTransJudge As Boolean = False
        ' Returns True only when it began a transaction, on parCn or else on a new connection that
        ' it opens. The caller then owns the commit or rollback and the closing of objSqlCn.
        If parSqlCm Is Nothing Then
            If parTrans Is Nothing Then
                ' objSqlCn is assigned only in this branch; in the other two cases it keeps
                ' whatever the caller passed in.
                objSqlCn = If(parCn, NewCn())
                If objSqlCn.State <> ConnectionState.Open Then objSqlCn.Open()
                objSqlCm = objSqlCn.CreateCommand
                objSqlCm.CommandType = CommandType.Text
                ' BeginTransaction needs an open connection, hence the Open above, and it throws
                ' if that connection already has a transaction in progress.
                objSqlTrans = objSqlCn.BeginTransaction
                objSqlCm.Connection = objSqlCn
                objSqlCm.Transaction = objSqlTrans
                bolNewTransJudge = True
            Else
                objSqlTrans = parTrans
                If parSqlCm Is Nothing Then
                    objSqlCm = parTrans.Connection.CreateCommand
                    objSqlCm.Transaction = parTrans
                Else
                    objSqlCm = parSqlCm
                End If
            End If
        Else
            objSqlCm = parSqlCm
        End If
        Return bolNewTransJudge
    End Function

    ''' <summary>
    ''' Runs the same three cases as the basic overload, then sets the command text and parameters.
    ''' parSqlTxt always overwrites CommandText, so leaving it Nothing clears the text of a supplied
    ''' command.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef parSqlCm As SqlCommand, _
                                           ByRef parTrans As SqlTransaction, _
                                           ByRef parCn As SqlConnection, _
                                           ByVal parameters As SQLDBTool.ParameterCollection, _
                                           Optional ByVal parSqlTxt As String = Nothing, _
                                           Optional ByRef objSqlCm As SqlCommand = Nothing, _
                                           Optional ByRef objSqlTrans As SqlTransaction = Nothing, _
                                           Optional ByRef objSqlCn As SqlConnection = Nothing _
                                           ) As Boolean
        Dim bolNewTransJudge As Boolean = False
        If parSqlCm Is Nothing Then
            If parTrans Is Nothing Then
                objSqlCn = If(parCn, NewCn())
                If objSqlCn.State <> ConnectionState.Open Then objSqlCn.Open()
                objSqlCm = objSqlCn.CreateCommand
                objSqlCm.CommandType = CommandType.Text
                objSqlTrans = objSqlCn.BeginTransaction
                objSqlCm.Connection = objSqlCn
                objSqlCm.Transaction = objSqlTrans
                bolNewTransJudge = True
            Else
                objSqlTrans = parTrans
                If parSqlCm Is Nothing Then
                    objSqlCm = parTrans.Connection.CreateCommand
                    objSqlCm.Transaction = parTrans
                Else
                    objSqlCm = parSqlCm
                End If
            End If
        Else
            objSqlCm = parSqlCm
        End If
        objSqlCm.CommandText = parSqlTxt
        If parameters Is Nothing = False Then
            ' Clearing first gives a reused command a fresh parameter set. For example, a command
            ' that carried @id from an earlier call and is passed a collection holding only @name
            ' ends with just @name. When parameters is Nothing, the existing parameters stay as
            ' they were.
            objSqlCm.Parameters.Clear()
            For Each param As IDataParameter In parameters
                objSqlCm.Parameters.Add(param)
            Next
        End If
        Return bolNewTransJudge
    End Function

    ''' <summary>
    ''' Identical to the ParameterCollection overload but takes a plain IDataParameter array.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef parSqlCm As SqlCommand, _
                                           ByRef parTrans As SqlTransaction, _
                                           ByRef parCn As SqlConnection, _
                                           ByVal parameters As IDataParameter(), _
                                           Optional ByVal parSqlTxt As String = Nothing, _
                                           Optional ByRef objSqlCm As SqlCommand = Nothing, _
                                           Optional ByRef objSqlTrans As SqlTransaction = Nothing, _
                                           Optional ByRef objSqlCn As SqlConnection = Nothing _
                                           ) As Boolean
        Dim bolNewTransJudge As Boolean = False
        If parSqlCm Is Nothing Then
            If parTrans Is Nothing Then
                objSqlCn = If(parCn, NewCn())
                If objSqlCn.State <> ConnectionState.Open Then objSqlCn.Open()
                objSqlCm = objSqlCn.CreateCommand
                objSqlCm.CommandType = CommandType.Text
                objSqlTrans = objSqlCn.BeginTransaction
                objSqlCm.Connection = objSqlCn
                objSqlCm.Transaction = objSqlTrans
                bolNewTransJudge = True
            Else
                objSqlTrans = parTrans
                If parSqlCm Is Nothing Then
                    objSqlCm = parTrans.Connection.CreateCommand
                    objSqlCm.Transaction = parTrans
                Else
                    objSqlCm = parSqlCm
                End If
            End If
        Else
            objSqlCm = parSqlCm
        End If
        objSqlCm.CommandText = parSqlTxt
        If parameters Is Nothing = False Then
            ' Parameters are replaced rather than appended: a command reused with {@id} and then
            ' {@id, @name} ends with exactly two parameters, not three.
            objSqlCm.Parameters.Clear()
            For Each param As IDataParameter In parameters
                objSqlCm.Parameters.Add(param)
            Next
        End If
        Return bolNewTransJudge
    End Function

    Public Class ParameterCollection
        Inherits System.Collections.CollectionBase
        Implements System.Data.IDataParameterCollection

        ''' <summary>
        ''' Get returns the first parameter whose name matches, ignoring case, or Nothing when none
        ''' does.
        ''' </summary>
        Default Public Property Item(ByVal parameterName As String) As Object Implements System.Data.IDataParameterCollection.Item
            Get
                For Each prm As IDataParameter In List
                    If StrComp(prm.ParameterName, parameterName, CompareMethod.Text) = 0 Then
                        Return prm
                    End If
                Next
                Return Nothing
            End Get
            Set(ByVal Value As Object)
                ' A parameter of that name (ignoring case) is replaced; otherwise Value is appended.
                Dim I As Integer = IndexOf(parameterName)
                ' IndexOf resolves to the name-based overload here because parameterName is typed
                ' String.
                If I < 0 Then List.Add(Value) Else List.Item(I) = Value
            End Set
        End Property

        Public Function Contains(ByVal parameterName As String) As Boolean Implements System.Data.IDataParameterCollection.Contains
            For Each prm As IDataParameter In List
                If StrComp(prm.ParameterName, parameterName, CompareMethod.Text) = 0 Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Returns the position of the first case-insensitive name match, or -1. The DirectCast
        ''' throws if an entry that is not an IDataParameter is reached before a match.
        ''' </summary>
        Public Function IndexOf(ByVal parameterName As String) As Integer Implements System.Data.IDataParameterCollection.IndexOf
            Dim I As Integer
            For I = 0 To List.Count - 1
                If StrComp(DirectCast(List.Item(I), IDataParameter).ParameterName, parameterName, CompareMethod.Text) = 0 Then
                    Return I
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Removes only the first matching parameter; Exit For also keeps the loop from indexing
        ''' past the shortened list. An unknown name changes nothing.
        ''' </summary>
        Public Sub RemoveAt(ByVal parameterName As String) Implements System.Data.IDataParameterCollection.RemoveAt
            Dim I As Integer
            For I = 0 To List.Count - 1
                If StrComp(DirectCast(List.Item(I), IDataParameter).ParameterName, parameterName, CompareMethod.Text) = 0 Then
                    List.RemoveAt(I)
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Unlike the name lookups, this and IndexOf(Object) test for the stored object itself
        ''' rather than its ParameterName.
        ''' </summary>
        Public Function Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
            Return InnerList.Contains(value)
        End Function

        Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
            InnerList.CopyTo(array, index)
        End Sub

        Public Function IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
            Return InnerList.IndexOf(value)
        End Function

        ''' <summary>
        ''' Accepts any object at any index from 0 to Count and, unlike Add, does not require an
        ''' IDataParameter.
        ''' </summary>
        Public Sub Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
            InnerList.Insert(index, value)
        End Sub

        ''' <summary>
        ''' This is the typed entry point, and it returns the new item's index, so the first Add
        ''' returns 0.
        ''' </summary>
        Public Function Add(ByVal item As IDataParameter) As Integer
            Return List.Add(item)
        End Function

        ''' <summary>
        ''' These reflect the underlying ArrayList, which for a plain ArrayList reports False.
        ''' </summary>
        Public ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
            Get
                Return InnerList.IsFixedSize
            End Get
        End Property

        Public ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
            Get
                Return InnerList.IsReadOnly
            End Get
        End Property

        Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
            Get
                Return InnerList.IsSynchronized
            End Get
        End Property

        Public Sub Remove(ByVal value As Object) Implements System.Collections.IList.Remove
            InnerList.Remove(value)
        End Sub

        ''' <summary>
        ''' Positional removal: passing a String instead selects the name-based RemoveAt overload.
        ''' </summary>
        Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.IList.RemoveAt
            InnerList.RemoveAt(index)
        End Sub

        Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
            Get
                Return InnerList.SyncRoot
            End Get
        End Property
    End Class

End Class
