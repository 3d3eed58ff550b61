Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Namespace ToolsFun
    ''' <summary>
    ''' Database helpers of the web application. The connection string is the "MSDB" entry of
    ''' web.config. Query, Exec and Scalar bind their values as @p0, @p1, ... in order; with a
    ''' transaction they run on its connection, otherwise on a connection of their own.
    ''' GetDbTable, GetDbVal and GetDbExec run a caller's finished statement as it is.
    ''' </summary>
    Public Module MsDbFun

        Public Function NewConn(Optional ByVal strConnName As String = Nothing, Optional ByVal strConnString As String = Nothing) As SqlConnection
            If String.IsNullOrEmpty(strConnString) Then
                strConnString = ConfigurationManager.ConnectionStrings(If(String.IsNullOrEmpty(strConnName), "MSDB", strConnName)).ConnectionString
            End If
            Return New SqlConnection(strConnString)
        End Function

        ''' <summary>
        ''' The request's open unit of work: the transaction last handed to a sub-form's save or begun by
        ''' DBSQLTool.CheckConnection, while it is neither committed nor rolled back; else Nothing.
        ''' </summary>
        Public Property OpenTrans As SqlTransaction
            Get
                Dim tr As SqlTransaction = TryCast(HttpContext.Current.Items("MsDbFun.OpenTrans"), SqlTransaction)
                Return If(tr IsNot Nothing AndAlso tr.Connection IsNot Nothing, tr, Nothing)
            End Get
            Set(ByVal value As SqlTransaction)
                HttpContext.Current.Items("MsDbFun.OpenTrans") = value
            End Set
        End Property

        ' Runs fn on a command of the statement with its values bound as @p0, @p1, ...: on the transaction's
        ' connection, or on a connection of its own that is closed afterwards.
        Private Function Run(Of T)(ByVal tr As SqlTransaction, ByVal strSql As String, ByVal values() As Object, ByVal fn As Func(Of SqlCommand, T)) As T
            Using cmd As New SqlCommand(strSql)
                If tr Is Nothing Then
                    cmd.Connection = NewConn()
                    cmd.Connection.Open()
                Else
                    cmd.Connection = tr.Connection
                    cmd.Transaction = tr
                End If
                Try
                    If values IsNot Nothing Then
                        For i As Integer = 0 To values.Length - 1
                            cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
                        Next
                    End If
                    Return fn(cmd)
                Finally
                    If tr Is Nothing Then cmd.Connection.Dispose()
                End Try
            End Using
        End Function

        Public Function Query(ByVal tr As SqlTransaction, ByVal strSql As String, ByVal ParamArray values() As Object) As DataTable
            Return Run(tr, strSql, values, Function(cmd)
                                               Dim dt As New DataTable
                                               Using da As New SqlDataAdapter(cmd)
                                                   da.Fill(dt)
                                               End Using
                                               Return dt
                                           End Function)
        End Function

        Public Function Exec(ByVal tr As SqlTransaction, ByVal strSql As String, ByVal ParamArray values() As Object) As Integer
            Return Run(tr, strSql, values, Function(cmd) cmd.ExecuteNonQuery())
        End Function

        Public Function Scalar(ByVal tr As SqlTransaction, ByVal strSql As String, ByVal ParamArray values() As Object) As Object
            Return Run(tr, strSql, values, Function(cmd) cmd.ExecuteScalar())
        End Function

        ''' <summary>Rows of a finished statement, on a connection of its own (the other arguments are not used).</summary>
        Public Function GetDbTable(ByVal strSql As String, Optional ByVal objP2 As Object = Nothing, Optional ByVal objP3 As Object = Nothing, _
                                   Optional ByVal objP4 As Object = Nothing, Optional ByVal intP5 As Integer = -1) As DataTable
            Return Query(Nothing, strSql)
        End Function

        ''' <summary>The first value of a finished statement; Nothing when there is no row or the value is NULL.</summary>
        Public Function GetDbVal(ByVal strSql As String, Optional ByVal objP2 As Object = Nothing, Optional ByVal objP3 As Object = Nothing, _
                                 Optional ByVal objP4 As Object = Nothing, Optional ByVal intP5 As Integer = -1) As Object
            Dim objVal As Object = Scalar(Nothing, strSql)
            Return If(IsDBNull(objVal), Nothing, objVal)
        End Function

        ''' <summary>Runs a finished statement on a connection of its own.</summary>
        Public Function GetDbExec(ByVal strSql As String, Optional ByVal objP2 As Object = Nothing, Optional ByVal objP3 As Object = Nothing, _
                                  Optional ByVal intP4 As Integer = -1) As Integer
            Return Exec(Nothing, strSql)
        End Function

        ''' <summary>Runs a command as the caller prepared it: its text, parameters, connection and transaction.</summary>
        Public Function GetDbExec(ByVal cmd As SqlCommand, Optional ByVal objP2 As Object = Nothing, Optional ByVal objP3 As Object = Nothing, _
                                  Optional ByVal intP4 As Integer = -1) As Integer
            Return cmd.ExecuteNonQuery()
        End Function

        ''' <summary>The next number of strNoField within the year: its largest value in the year plus intStep (intStep when none).</summary>
        Public Function GetDbTableYearInc(ByVal strTable As String, ByVal strYearField As String, ByVal intYear As Integer, ByVal strNoField As String, _
                                          Optional ByVal intStep As Integer = 1, Optional ByVal bolP6 As Boolean = False, _
                                          Optional ByVal cmd As SqlCommand = Nothing, Optional ByVal tr As SqlTransaction = Nothing) As Integer
            Return CInt(Scalar(tr, "SELECT ISNULL(MAX(" & strNoField & "),0)+@p1 FROM " & strTable & " WHERE " & strYearField & "=@p0", intYear, intStep))
        End Function

        ''' <summary>Closes and releases a connection the caller opened (Nothing is left alone).</summary>
        Public Sub CloseConn(ByVal cn As SqlConnection)
            If cn Is Nothing Then Return
            cn.Close()
            cn.Dispose()
        End Sub
    End Module
End Namespace
