Imports System.Data.SqlClient
Imports ToolsFun

Namespace MyDBTools
    ''' <summary>Connections for a unit of work.</summary>
    Public Class DBSQLTool

        ''' <summary>
        ''' Without a transaction: opens a connection of its own, begins a transaction (the request's
        ''' MsDbFun.OpenTrans), makes a command on both and returns True (the caller commits or rolls
        ''' back and closes them). With a transaction: takes its connection and makes a command on it
        ''' where they are missing, and returns False (the caller's unit of work goes on).
        ''' </summary>
        Public Shared Function CheckConnection(ByRef cmd As SqlCommand, ByRef tr As SqlTransaction, ByRef cn As SqlConnection) As Boolean
            Dim bolOwn As Boolean = tr Is Nothing
            If bolOwn Then
                cn = MsDbFun.NewConn()
                cn.Open()
                tr = cn.BeginTransaction()
                MsDbFun.OpenTrans = tr
                cmd = Nothing
            End If
            If cn Is Nothing Then cn = tr.Connection
            If cmd Is Nothing Then
                cmd = cn.CreateCommand()
                cmd.Transaction = tr
            End If
            Return bolOwn
        End Function
    End Class
End Namespace
