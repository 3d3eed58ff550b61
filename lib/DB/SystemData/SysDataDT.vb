Imports System.Collections
Imports System.Data
Imports ToolsFun

Namespace DB.SystemData.DAT
    ''' <summary>System data: the menu entries.</summary>
    Public Class SysDataDT

        ''' <summary>
        ''' The menu entry's fields (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode) by name; an empty
        ''' list when there is no such entry.
        ''' </summary>
        Public Shared Function GetMenuModeDT(ByVal strMenuID As String, Optional ByVal objP2 As Object = Nothing) As SortedList
            Dim slMenu As New SortedList
            Dim intMenuID As Integer
            If Not Integer.TryParse(strMenuID & "", intMenuID) Then Return slMenu
            Dim dt As DataTable = MsDbFun.Query(Nothing, "SELECT PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode FROM sysMenu WHERE PK_MnuNo=@p0", intMenuID)
            If dt.Rows.Count > 0 Then
                For Each dc As DataColumn In dt.Columns
                    slMenu(dc.ColumnName) = dt.Rows(0)(dc) & ""
                Next
            End If
            Return slMenu
        End Function
    End Class
End Namespace
