Imports System.Data
Imports System.Data.SqlClient
Imports ToolsFun

Namespace TM.Controller
    ''' <summary>A statement built line by line: each value given to SQL is appended as a new line.</summary>
    Public Class SQLScript
        Private ReadOnly sbSql As New System.Text.StringBuilder

        ''' <summary>strDescription tells what the statement is for; it is not sent.</summary>
        Public Sub New(ByVal strDescription As String)
        End Sub

        Public Property SQL As String
            Get
                Return sbSql.ToString()
            End Get
            Set(ByVal value As String)
                sbSql.AppendLine(value)
            End Set
        End Property
    End Class

    ''' <summary>Named parameters (@name) of a statement.</summary>
    Public Class DBParam
        Friend ReadOnly Items As New List(Of KeyValuePair(Of String, Object))

        Public Sub Add(ByVal strName As String, ByVal objValue As Object)
            Items.Add(New KeyValuePair(Of String, Object)(strName, objValue))
        End Sub
    End Class

    ''' <summary>Runs statements on a connection of their own.</summary>
    Public Class CtrlDB
        Public Shared Function ExecQuery(ByVal script As SQLScript, ByVal param As DBParam) As DataTable
            Using cn As SqlConnection = MsDbFun.NewConn()
                cn.Open()
                Using cmd As New SqlCommand(script.SQL, cn)
                    For Each kv As KeyValuePair(Of String, Object) In param.Items
                        cmd.Parameters.AddWithValue(kv.Key, If(kv.Value, DBNull.Value))
                    Next
                    Dim dt As New DataTable
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                    Return dt
                End Using
            End Using
        End Function
    End Class
End Namespace
