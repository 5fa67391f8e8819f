Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient

Namespace MyDBTools

    Public Class DBBaseTool
        ''' <summary>The parameters of one SQL statement.</summary>
        Public Class ParameterCollection
            Inherits List(Of SqlParameter)
        End Class
    End Class

    ''' <summary>SQL Server access on the connection string of Web.config.</summary>
    Public Class DBSQLTool

        ''' <summary>
        ''' A name that is Nothing or empty falls back to ConnectionString, because VB's = treats
        ''' both as equal. A name missing from the config makes the indexer return Nothing, so
        ''' reading .ConnectionString throws.
        ''' </summary>
        Public Shared Function NewCn(Optional ByVal parConnName As String = Nothing) As SqlConnection
            If parConnName = Nothing Then parConnName = "ConnectionString"
            Return New SqlConnection(ConfigurationManager.ConnectionStrings(parConnName).ConnectionString)
        End Function

        ''' <summary>Opens a connection, begins a transaction and gives a command bound to both.</summary>
        Public Shared Function CheckConnection(ByRef parSqlCm As SqlCommand, ByRef parSqlTrans As SqlTransaction, ByRef parSqlCn As SqlConnection) As Boolean
            ' Each ByRef argument is created only when it is Nothing, so a caller can pass in an
            ' existing connection, transaction or command and get the rest built around it. The
            ' connection must be open before BeginTransaction. The caller owns all three, must
            ' commit or roll back and dispose them, and always gets True.
            If parSqlCn Is Nothing Then parSqlCn = NewCn()
            If parSqlCn.State = ConnectionState.Closed Then parSqlCn.Open()
            If parSqlTrans Is Nothing Then parSqlTrans = parSqlCn.BeginTransaction()
            If parSqlCm Is Nothing Then parSqlCm = parSqlCn.CreateCommand()
            parSqlCm.Connection = parSqlCn
            parSqlCm.Transaction = parSqlTrans
            Return True
        End Function

        Public Shared Function GetSqlParameter(ByVal parName As String, ByVal parValue As Object, ByVal parType As SqlDbType) As SqlParameter
            Dim p As New SqlParameter(parName, parType)
            ' A parameter whose Value is Nothing is not sent, and SQL Server reports it as
            ' missing. DBNull.Value sends SQL NULL instead.
            p.Value = If(parValue Is Nothing, DBNull.Value, parValue)
            Return p
        End Function

        Private Shared Function NewCommand(ByVal parSql As String, ByVal parParams As DBBaseTool.ParameterCollection, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction) As SqlCommand
            Dim cm As New SqlCommand(parSql, parSqlCn, parSqlTrans)
            If parParams IsNot Nothing Then
                For Each p In parParams
                    ' Each parameter is cloned because a SqlParameter can belong to only one
                    ' command's collection at a time. Adding the caller's objects directly would
                    ' throw the second time the same collection is used.
                    cm.Parameters.Add(CType(CType(p, ICloneable).Clone(), SqlParameter))
                Next
            End If
            Return cm
        End Function

        ''' <summary>Runs a batch; on its own connection when none is given.</summary>
        Public Shared Function GetDBExec(ByVal parSql As String, ByVal parParams As DBBaseTool.ParameterCollection, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As Integer
            Dim own = parSqlCn Is Nothing
            ' ExecuteNonQuery needs an open connection, so a connection made here is opened here;
            ' a caller's connection must already be open. The Finally disposes only a connection
            ' this call created, even when the command throws.
            If own Then parSqlCn = NewCn() : parSqlCn.Open()
            Try
                Using cm = NewCommand(parSql, parParams, parSqlCn, parSqlTrans)
                    Return cm.ExecuteNonQuery()
                End Using
            Finally
                If own Then parSqlCn.Dispose()
            End Try
        End Function

        ''' <summary>Runs a query; on its own connection when none is given.</summary>
        Public Shared Function GetDBTable(ByVal parSql As String, ByVal parParams As DBBaseTool.ParameterCollection, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As DataTable
            Dim own = parSqlCn Is Nothing
            ' There is no Open here because Fill opens a closed connection itself and closes it
            ' again afterwards, while an already open connection stays open.
            If own Then parSqlCn = NewCn()
            Try
                Using cm = NewCommand(parSql, parParams, parSqlCn, parSqlTrans)
                    Dim dt As New DataTable
                    Using da As New SqlDataAdapter(cm)
                        da.Fill(dt)
                    End Using
                    Return dt
                End Using
            Finally
                If own Then parSqlCn.Dispose()
            End Try
        End Function
    End Class
End Namespace

Namespace ToolsFun

    Public Class MsDbFun

        Public Shared Function NewConn(Optional ByVal parConnName As String = Nothing, Optional ByVal parDbName As String = Nothing) As SqlConnection
            Return MyDBTools.DBSQLTool.NewCn(parConnName)
        End Function

        Public Shared Sub CloseConn(ByVal parSqlCn As SqlConnection)
            ' Nothing is accepted and ignored, so cleanup code can call this before any connection
            ' was made.
            If parSqlCn Is Nothing Then Return
            parSqlCn.Close()
            parSqlCn.Dispose()
        End Sub

        Public Shared Function GetDbTable(ByVal parSql As String, ByVal parParams As MyDBTools.DBBaseTool.ParameterCollection, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction, Optional ByVal parTimeOut As Integer = -1) As DataTable
            ' When parSqlCn is Nothing, the query runs on a fresh connection that is disposed on
            ' return and lies outside any transaction. A transaction only works together with its
            ' own connection.
            Return MyDBTools.DBSQLTool.GetDBTable(parSql, parParams, parSqlCn, parSqlTrans)
        End Function

        ''' <summary>Runs the command on its own connection.</summary>
        Public Shared Function GetDbTable(ByVal parSqlCm As SqlCommand) As DataTable
            Dim dt As New DataTable
            ' Fill uses the command's own connection and transaction, and opens and closes that
            ' connection only if it is closed.
            Using da As New SqlDataAdapter(parSqlCm)
                da.Fill(dt)
            End Using
            Return dt
        End Function

        ''' <summary>The first column of the first row, or Nothing.</summary>
        Public Shared Function GetDbVal(ByVal parSql As String, ByVal parParams As MyDBTools.DBBaseTool.ParameterCollection, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction, Optional ByVal parTimeOut As Integer = -1) As Object
            Dim dt = GetDbTable(parSql, parParams, parSqlCn, parSqlTrans, parTimeOut)
            ' Zero rows give Nothing, but a NULL first cell gives DBNull.Value, so callers must
            ' test for both.
            If dt.Rows.Count = 0 Then Return Nothing
            Return dt.Rows(0)(0)
        End Function
    End Class
End Namespace
