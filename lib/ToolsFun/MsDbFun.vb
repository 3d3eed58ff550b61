Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient

Namespace ToolsFun
    ''' <summary>
    ''' Database helpers of the web application. The connection string is the "MSDB" entry of
    ''' web.config. Query, Exec and Scalar bind their values as @p0, @p1, ... in order; with a
    ''' transaction they run on its connection, otherwise on a connection of their own.
    ''' </summary>
    Public Class MsDbFun

        Public Shared Function NewConn(Optional ByVal strConnName As String = Nothing, Optional ByVal strConnString As String = Nothing) As SqlConnection
            If String.IsNullOrEmpty(strConnString) Then
                strConnString = ConfigurationManager.ConnectionStrings(If(String.IsNullOrEmpty(strConnName), "MSDB", strConnName)).ConnectionString
            End If
            Return New SqlConnection(strConnString)
        End Function

        Private Shared Function NewCmd(ByVal tr As SqlTransaction, ByVal strSql As String, ByVal values() As Object) As SqlCommand
            Dim cmd As New SqlCommand(strSql)
            If tr Is Nothing Then
                cmd.Connection = NewConn()
                cmd.Connection.Open()
            Else
                cmd.Connection = tr.Connection
                cmd.Transaction = tr
            End If
            If values IsNot Nothing Then
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
                Next
            End If
            Return cmd
        End Function

        Private Shared Sub EndCmd(ByVal cmd As SqlCommand, ByVal tr As SqlTransaction)
            If tr Is Nothing Then cmd.Connection.Dispose()
            cmd.Dispose()
        End Sub

        Public Shared Function Query(ByVal tr As SqlTransaction, ByVal strSql As String, ByVal ParamArray values() As Object) As DataTable
            Dim cmd As SqlCommand = NewCmd(tr, strSql, values)
            Try
                Dim dt As New DataTable
                Using da As New SqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
                Return dt
            Finally
                EndCmd(cmd, tr)
            End Try
        End Function

        Public Shared Function Exec(ByVal tr As SqlTransaction, ByVal strSql As String, ByVal ParamArray values() As Object) As Integer
            Dim cmd As SqlCommand = NewCmd(tr, strSql, values)
            Try
                Return cmd.ExecuteNonQuery()
            Finally
                EndCmd(cmd, tr)
            End Try
        End Function

        Public Shared Function Scalar(ByVal tr As SqlTransaction, ByVal strSql As String, ByVal ParamArray values() As Object) As Object
            Dim cmd As SqlCommand = NewCmd(tr, strSql, values)
            Try
                Return cmd.ExecuteScalar()
            Finally
                EndCmd(cmd, tr)
            End Try
        End Function
    End Class
End Namespace
