Imports MySqlConnector

''' <summary>
''' Data access over MariaDB. Parameters stay attached until RemoveParameters. A stored procedure gets every parameter
''' it declares: the ones given (matched by name, with or without "@"), NULL for the others; given parameters it does
''' not declare are left out. Its OUT parameter ReturnValue, where declared, stands for SQL Server's RETURN value.
''' Populated tells whether rows came back, or for ExecNonQuery whether ReturnValue was set. Text commands, and dates
''' sent as text to a date parameter, go through the T-SQL stand-in first. SQL errors are counted in ErrorCount and
''' thrown on.
''' </summary>
Public Class DAL
    ''' <summary>
    ''' Shared by every instance and keyed case-insensitively by procedure name. Each entry lists
    ''' {name, mode, type} in declaration order. DeclaredParameters fills an entry once, and nothing
    ''' here refreshes it.
    ''' </summary>
    Private Shared ReadOnly procedures As New Dictionary(Of String, List(Of String()))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Collected by Add and kept across Execute calls. Execute adds these same objects to each
    ''' command and detaches them again afterwards.
    ''' </summary>
    Private ReadOnly parameters As New List(Of MySqlParameter)
    ''' <summary>
    ''' Opened on demand by Open and disposed by CloseIfDone; Nothing means no connection is held.
    ''' </summary>
    Private connection As MySqlConnection
    ''' <summary>
    ''' While this is set, CloseIfDone keeps the connection open, and every command is enlisted in
    ''' the transaction.
    ''' </summary>
    Private transaction As MySqlTransaction
    Private mAutoCloseConnection As Boolean = True
    ''' <summary>
    ''' This and the next two fields are reset at the start of each Execute, so they only describe
    ''' the latest call.
    ''' </summary>
    Private mReturnValue As Long
    Private mPopulated As Boolean
    Private mErrorCount As Integer

    ''' <summary>
    ''' In seconds; it is applied to each command Execute runs, but not to the parameter lookup in
    ''' DeclaredParameters.
    ''' </summary>
    Public Property CommandTimeOut As Integer = 30

    Public Sub New()
    End Sub

    ''' <summary>When False, one connection stays open across calls (temp tables, session state).</summary>
    Public Property AutoCloseConnection As Boolean
        Get
            Return mAutoCloseConnection
        End Get
        Set(ByVal value As Boolean)
            mAutoCloseConnection = value
            ' Setting True closes an idle connection at once, unless a transaction is open;
            ' setting False leaves the connection as it is.
            CloseIfDone()
        End Set
    End Property

    Public ReadOnly Property ReturnValue As Long
        Get
            Return mReturnValue
        End Get
    End Property

    Public ReadOnly Property Populated As Boolean
        Get
            Return mPopulated
        End Get
    End Property

    ''' <summary>
    ''' Execute resets this to 0 and adds 1 on a MySqlException, so after any call it is only 0 or
    ''' 1.
    ''' </summary>
    Public ReadOnly Property ErrorCount As Integer
        Get
            Return mErrorCount
        End Get
    End Property

#Region " Parameters "

    ''' <summary>
    ''' flag is ignored. All collected parameters are cleared, including outputs, so read output
    ''' values through GetParameterValue before calling this.
    ''' </summary>
    Public Sub RemoveParameters(Optional ByVal flag As Boolean = True)
        parameters.Clear()
    End Sub

    Public Sub AddParameter(ByVal name As String, ByVal value As Object)
        Add(name, value)
    End Sub

    ''' <summary>
    ''' a and b are ignored; only the name and value are kept.
    ''' </summary>
    Public Sub AddParameter(ByVal name As String, ByVal value As Object, ByVal a As Object, ByVal b As Object)
        Add(name, value)
    End Sub

    ' The literal 0 also converts to SqlDbType and ParameterDirection, so ("@x", 0, 0, 0) needs an exact form.
    Public Sub AddParameter(ByVal name As String, ByVal value As Integer, ByVal a As Integer, ByVal b As Integer)
        Add(name, value)
    End Sub

    Public Sub AddParameter(ByVal name As String, ByVal type As SqlDbType, ByVal value As Object)
        Add(name, value).MySqlDbType = MySqlType(type)
    End Sub

    ''' <summary>
    ''' size is ignored; only the mapped type and the value are kept.
    ''' </summary>
    Public Sub AddParameter(ByVal name As String, ByVal type As SqlDbType, ByVal size As Integer, ByVal value As Object)
        Add(name, value).MySqlDbType = MySqlType(type)
    End Sub

    ' The exact form for ("@x", SqlDbType.Int, 16, 0), which the form above would share with ("@x", 0, 0, 0).
    Public Sub AddParameter(ByVal name As String, ByVal type As SqlDbType, ByVal size As Integer, ByVal value As Integer)
        Add(name, value).MySqlDbType = MySqlType(type)
    End Sub

    ''' <summary>
    ''' size, a and b are ignored.
    ''' </summary>
    Public Sub AddParameter(ByVal name As String, ByVal type As SqlDbType, ByVal size As Integer, ByVal value As Object, ByVal a As Integer, ByVal b As Integer)
        Add(name, value).MySqlDbType = MySqlType(type)
    End Sub

    Public Sub AddParameter(ByVal name As String, ByVal type As SqlDbType, ByVal direction As ParameterDirection)
        AddParameter(name, type, direction, 0)
    End Sub

    Public Sub AddParameter(ByVal name As String, ByVal type As SqlDbType, ByVal direction As ParameterDirection, ByVal size As Integer)
        ' The value starts as NULL. For text commands Execute only sends Input parameters, so one
        ' added here with an output direction is left out of them.
        Dim p As MySqlParameter = Add(name, DBNull.Value)
        p.MySqlDbType = MySqlType(type)
        p.Direction = direction
        p.Size = size
    End Sub

    ''' <summary>Adds an output parameter that receives a new row's key.</summary>
    Public Sub AddIdentity(ByVal name As String)
        Dim p As MySqlParameter = Add(name, DBNull.Value)
        p.MySqlDbType = MySqlDbType.Int64
        ' For a stored procedure, Execute resets the direction from the declared mode anyway; read
        ' the value afterwards with GetIdentity.
        p.Direction = ParameterDirection.Output
    End Sub

    Public Function GetIdentity(ByVal name As String) As Long
        ' name must have been added: Find returns Nothing for an unknown name, and reading Value
        ' then throws.
        Dim value As Object = GetParameterValue(name)
        ' A NULL output, e.g. when the procedure never set it, reads as 0.
        If IsDBNull(value) Then Return 0
        Return CLng(value)
    End Function

    Public Function GetParameterValue(ByVal name As String) As Object
        Return Find(name).Value
    End Function

    Private Function Add(ByVal name As String, ByVal value As Object) As MySqlParameter
        ' The name gets exactly one leading "@": "@@Id", "@Id" and "Id" all become "@Id". A
        ' Nothing value is stored as DBNull.
        Dim p As New MySqlParameter("@" & name.TrimStart("@"c), If(value, DBNull.Value))
        parameters.Add(p)
        Return p
    End Function

    Private Function Find(ByVal name As String) As MySqlParameter
        name = name.TrimStart("@"c)
        ' FindLast makes the latest parameter win when a name was added twice: AddParameter("@Id",
        ' 1) and then AddParameter("id", 2) makes Find("ID") return the one with value 2.
        Return parameters.FindLast(Function(p) String.Equals(p.ParameterName.TrimStart("@"c), name, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Shared Function MySqlType(ByVal type As SqlDbType) As MySqlDbType
        Select Case type
            Case SqlDbType.Int : Return MySqlDbType.Int32
            Case SqlDbType.SmallInt : Return MySqlDbType.Int16
            Case SqlDbType.TinyInt : Return MySqlDbType.UByte
            Case SqlDbType.DateTime, SqlDbType.SmallDateTime : Return MySqlDbType.DateTime
            Case SqlDbType.Text : Return MySqlDbType.Text
            Case SqlDbType.UniqueIdentifier : Return MySqlDbType.Guid
            ' Every type not listed, such as BigInt, Bit or Decimal, is sent as VarChar.
            Case Else : Return MySqlDbType.VarChar
        End Select
    End Function

#End Region

#Region " Execute "

    Public Sub ExecNonQuery(ByVal spName As String)
        Execute(CommandType.StoredProcedure, spName, Nothing)
    End Sub

    Public Sub ExecNonQuery(ByVal cmdType As CommandType, ByVal sql As String)
        Execute(cmdType, sql, Nothing)
    End Sub

    Public Sub ExecNonQuery(ByVal cmdType As CommandType, ByVal sql As String, ByVal flag As Boolean)
        Execute(cmdType, sql, Nothing)
    End Sub

    Public Function ExecuteDataRow(ByVal spName As String) As DataRow
        Return ExecuteDataRow(CommandType.StoredProcedure, spName)
    End Function

    Public Function ExecuteDataRow(ByVal cmdType As CommandType, ByVal sql As String) As DataRow
        Dim dt As DataTable = ExecuteDataTable(cmdType, sql)
        ' No rows gives Nothing, so callers must check before indexing columns.
        If dt.Rows.Count = 0 Then Return Nothing
        Return dt.Rows(0)
    End Function

    Public Function ExecuteDataView(ByVal spName As String) As DataView
        Return New DataView(ExecuteDataTable(CommandType.StoredProcedure, spName))
    End Function

    Public Function ExecuteDataView(ByVal cmdType As CommandType, ByVal sql As String) As DataView
        Return New DataView(ExecuteDataTable(cmdType, sql))
    End Function

    Public Function ExecuteDataTable(ByVal spName As String) As DataTable
        Return ExecuteDataTable(CommandType.StoredProcedure, spName)
    End Function

    ''' <summary>The first result set; its columns come back even when it has no rows.</summary>
    Public Function ExecuteDataTable(ByVal cmdType As CommandType, ByVal sql As String) As DataTable
        Dim ds As DataSet = Execute(cmdType, sql, New DataSet)
        ' A command that returns no result set, such as a plain UPDATE, yields an empty table with
        ' no columns.
        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)
    End Function

    Public Function ExecuteDataset(ByVal spName As String) As DataSet
        Return Execute(CommandType.StoredProcedure, spName, New DataSet)
    End Function

    Public Function ExecScalar(ByVal cmdType As CommandType, ByVal sql As String) As Object
        Return Execute(cmdType, sql, DBNull.Value)
    End Function

    ''' <summary>
    ''' Runs one command. target Nothing: no rows read; a DataSet: filled with every result set; DBNull: the first
    ''' column of the first row is returned.
    ''' </summary>
    Private Function Execute(ByVal cmdType As CommandType, ByVal text As String, ByVal target As Object) As Object
        mErrorCount = 0
        mReturnValue = 0
        mPopulated = False
        Try
            ' Open() runs before DeclaredParameters below, which relies on connection already
            ' being open and uses the same transaction.
            Using cmd As New MySqlCommand(text, Open(), transaction)
                cmd.CommandTimeout = CommandTimeOut
                cmd.CommandType = cmdType
                If cmdType = CommandType.StoredProcedure Then
                    For Each declared As String() In DeclaredParameters(text)
                        ' A declared parameter the caller did not give is sent as NULL. A given
                        ' parameter is the held object itself, so the name, direction and value
                        ' set below are written back into it.
                        Dim p As MySqlParameter = If(Find(declared(0)), New MySqlParameter With {.Value = DBNull.Value})
                        ' The name is rewritten to the declared spelling, whatever casing or "@"
                        ' form the caller used.
                        p.ParameterName = "@" & declared(0)
                        p.Direction = If(declared(1) = "OUT", ParameterDirection.Output, If(declared(1) = "INOUT", ParameterDirection.InputOutput, ParameterDirection.Input))
                        ' Contains("date") matches the "date" and "datetime" DATA_TYPE values;
                        ' "timestamp" is checked on its own.
                        If declared(2).Contains("date") OrElse declared(2) = "timestamp" Then p.Value = SqlServer.TSql.ToMariaDBValue(p.Value)
                        cmd.Parameters.Add(p)
                    Next
                Else
                    cmd.CommandText = SqlServer.TSql.ToMariaDB(text)
                    ' Only Input parameters go into a text command; each value is converted and
                    ' written back into the held parameter.
                    For Each p As MySqlParameter In parameters.FindAll(Function(x) x.Direction = ParameterDirection.Input)
                        p.Value = SqlServer.TSql.ToMariaDBValue(p.Value)
                        cmd.Parameters.Add(p)
                    Next
                End If
                Try
                    If target Is Nothing Then
                        cmd.ExecuteNonQuery()
                    ElseIf TypeOf target Is DataSet Then
                        Dim ds As DataSet = DirectCast(target, DataSet)
                        Using da As New MySqlDataAdapter(cmd)
                            da.Fill(ds)
                        End Using
                        ' Populated only looks at the first result set: rows in a later set alone
                        ' leave it False.
                        mPopulated = ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0
                    Else
                        target = cmd.ExecuteScalar()
                        ' ExecuteScalar gives Nothing when there are no rows but DBNull for a NULL
                        ' first column, so a row holding NULL still counts as populated.
                        mPopulated = target IsNot Nothing
                    End If
                Finally
                    For Each p As MySqlParameter In cmd.Parameters
                        ' Example: a procedure declaring OUT ReturnValue that sets it to 5 gives
                        ' ReturnValue 5. A NULL leaves it at 0.
                        If String.Equals(p.ParameterName, "@ReturnValue", StringComparison.OrdinalIgnoreCase) AndAlso Not IsDBNull(p.Value) Then
                            mReturnValue = CLng(p.Value)
                            ' A non-query reads no rows: the value it answers counts as its result.
                            If target Is Nothing Then mPopulated = True
                        End If
                    Next
                    cmd.Parameters.Clear()
                End Try
            End Using
        Catch ex As MySqlException
            ' Only MySqlException is counted; other exceptions pass through uncounted. Throw
            ' rethrows the original exception.
            mErrorCount += 1
            Throw
        Finally
            ' This also runs on failure, so with auto-close on and no transaction the connection
            ' is dropped even after an error.
            CloseIfDone()
        End Try
        Return target
    End Function

    ''' <summary>Name, mode (IN, OUT, INOUT) and type of each parameter a procedure declares, read once per name.</summary>
    Private Function DeclaredParameters(ByVal spName As String) As List(Of String())
        ' The lock guards the shared dictionary across instances. The lookup query runs while the
        ' lock is held, so concurrent first calls for other names wait for it.
        SyncLock procedures
            If Not procedures.ContainsKey(spName) Then
                Dim list As New List(Of String())
                ' DATABASE() limits the lookup to the connection's current schema.
                ' ORDINAL_POSITION keeps the declaration order, which is the order Execute adds
                ' the parameters.
                Using cmd As New MySqlCommand("SELECT PARAMETER_NAME, PARAMETER_MODE, DATA_TYPE FROM information_schema.PARAMETERS WHERE SPECIFIC_SCHEMA = DATABASE() AND SPECIFIC_NAME = @name AND ROUTINE_TYPE = 'PROCEDURE' ORDER BY ORDINAL_POSITION", connection, transaction)
                    cmd.Parameters.AddWithValue("@name", spName)
                    Using r As MySqlDataReader = cmd.ExecuteReader()
                        While r.Read()
                            list.Add({r.GetString(0), r.GetString(1), r.GetString(2)})
                        End While
                    End Using
                End Using
                ' A name with no declared parameters, or no such procedure, caches an empty list,
                ' and later calls never query again.
                procedures(spName) = list
            End If
            Return procedures(spName)
        End SyncLock
    End Function

#End Region

#Region " Connection and transactions "

    Private Function Open() As MySqlConnection
        If connection Is Nothing Then
            ' The connection string is read from configuration on each fresh open; the connection
            ' is then reused until CloseIfDone drops it.
            Dim cn As New MySqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("GALTEVIO").ConnectionString)
            cn.Open()
            connection = cn
        End If
        Return connection
    End Function

    ' The connection closes after each call unless AutoCloseConnection is False or a transaction is open.
    Private Sub CloseIfDone()
        If mAutoCloseConnection AndAlso transaction Is Nothing AndAlso connection IsNot Nothing Then
            connection.Dispose()
            connection = Nothing
        End If
    End Sub

    Public Sub BeginTransaction()
        ' This opens a connection if none is held. The connection then stays open across calls
        ' until commit or rollback, whatever AutoCloseConnection says.
        transaction = Open().BeginTransaction()
    End Sub

    Public Sub CommitTransaction()
        ' Must follow BeginTransaction: with no transaction open, transaction is Nothing and this
        ' line throws.
        transaction.Commit()
        transaction = Nothing
        ' Once the transaction is cleared, the connection closes here if AutoCloseConnection is
        ' True.
        CloseIfDone()
    End Sub

    Public Sub RollbackTransaction()
        ' Same precondition as CommitTransaction: only valid after BeginTransaction.
        transaction.Rollback()
        transaction = Nothing
        CloseIfDone()
    End Sub

#End Region

End Class
