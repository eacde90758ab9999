Namespace MyDBTools

    Public Class DBBaseTool
        ''' <summary>
        ''' Adds nothing to the list, so it can be passed wherever a sequence of SqlParameter is
        ''' read.
        ''' </summary>
        Public Class ParameterCollection
            Inherits List(Of SqlParameter)
        End Class
    End Class

    Public Class DBSQLTool
        Public Shared Function GetSqlParameter(ByVal parName As String, ByVal parValue As Object, ByVal parType As SqlDbType) As SqlParameter
            Dim P As New SqlParameter(parName, parType)
            ' A Nothing value is sent as DBNull.Value, so the parameter carries SQL NULL with its
            ' declared type.
            P.Value = If(parValue, DBNull.Value)
            Return P
        End Function

        Public Shared Function GetDBTable(ByVal parSql As String, ByVal parParams As DBBaseTool.ParameterCollection, ByVal parConn As SqlConnection, ByVal parTrans As SqlTransaction) As DataTable
            ' The caller's connection and transaction let the read see uncommitted work and leave
            ' that connection open.
            Return ToolsFun.MsDbFun.GetDbTable(parSql, parParams, parConn, parTrans)
        End Function

        ' Gives back an open connection, a transaction begun on it and a command bound to both.
        Public Shared Sub CheckConnection(ByRef parCmd As SqlCommand, ByRef parTrans As SqlTransaction, ByRef parConn As SqlConnection)
            ' Each piece is created only when missing. Passing the returned values back reuses
            ' them, and the caller must commit or roll back and close.
            If parConn Is Nothing Then parConn = ToolsFun.MsDbFun.NewConn()
            If parConn.State = ConnectionState.Closed Then parConn.Open()
            If parTrans Is Nothing Then parTrans = parConn.BeginTransaction()
            If parCmd Is Nothing Then parCmd = parConn.CreateCommand()
            ' The transaction is set on every call, so a command passed in without one is bound
            ' too.
            parCmd.Transaction = parTrans
        End Sub
    End Class
End Namespace
