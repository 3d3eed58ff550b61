Imports System.Data.SqlClient
Imports ToolsFun

Namespace DB.BaseSql.DAT
    ''' <summary>Connections and checks shared by the stages.</summary>
    Public Module BaseFun

        ''' <summary>
        ''' Completes the caller's command, transaction and connection: without a transaction it opens
        ''' a connection of its own, begins a transaction and returns True (the caller then commits
        ''' and closes them); with one it fills in what is missing from it and returns False.
        ''' </summary>
        Public Function ChecMSDbCon(ByRef cmd As SqlCommand, ByRef tr As SqlTransaction, ByRef cn As SqlConnection) As Boolean
            Return MyDBTools.DBSQLTool.CheckConnection(cmd, tr, cn)
        End Function

        ''' <summary>
        ''' Checks a case's data of the stage before its approval changes: at stage 1 its budget-visa
        ''' lines must add up to the case's money. "OK" or the message.
        ''' </summary>
        Public Function ChkStageData(ByVal intYear As Integer, ByVal intAcmNo As Integer, ByVal intStage As Integer, _
                                     Optional ByVal intP4 As Integer = -1, Optional ByVal intP5 As Integer = -1, Optional ByVal intP6 As Integer = 0, _
                                     Optional ByVal intP7 As Integer = 0, Optional ByVal intP8 As Integer = -1) As String
            If intStage <> 1 Then Return "OK"
            Dim dt As DataTable = MsDbFun.Query(Nothing, "SELECT M.acmMoney, (SELECT SUM(V.acvMoney) FROM actVisa V WHERE V.acmYear=M.acmYear AND V.acmNo=M.acmNo) AS VisaMoney" & _
                                                " FROM actMain M WHERE M.acmYear=@p0 AND M.acmNo=@p1", intYear, intAcmNo)
            If dt.Rows.Count = 0 Then Return "OK"
            Dim dblMoney As Double = Val(dt.Rows(0)("acmMoney") & ""), dblVisa As Double = Val(dt.Rows(0)("VisaMoney") & "")
            If dblMoney = dblVisa Then Return "OK"
            Return "簽證金額(" & Format(dblVisa, "#,0") & ")與動支金額(" & Format(dblMoney, "#,0") & ")不符。"
        End Function
    End Module
End Namespace
