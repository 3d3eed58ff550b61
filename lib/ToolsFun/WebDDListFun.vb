Imports System.Data
Imports System.Web.UI.WebControls

Namespace ToolsFun
    ''' <summary>Dropdown list helpers.</summary>
    Public Module WebDDListFun

        ''' <summary>
        ''' Replaces the items of a list with the rows of a table: value from the first column
        ''' ("Code"), text from the second ("Name"). A first text puts a leading item with the
        ''' first value (default "") before them. bolShowCode shows "code name" as the text;
        ''' bolKeepSelect selects the previously selected value again when it is still listed.
        ''' </summary>
        Public Sub SetItems(ByVal objList As ListControl, ByVal dt As DataTable, Optional ByVal strFirstText As String = Nothing, _
                            Optional ByVal strFirstValue As String = Nothing, Optional ByVal bolShowCode As Boolean = False, _
                            Optional ByVal bolKeepSelect As Boolean = False)
            Dim strOldValue As String = objList.SelectedValue
            objList.Items.Clear()
            If strFirstText IsNot Nothing Then objList.Items.Add(New ListItem(strFirstText, strFirstValue & ""))
            For Each dr As DataRow In dt.Rows
                Dim strCode As String = dr(0) & ""
                objList.Items.Add(New ListItem(If(bolShowCode, strCode & " " & dr(1), dr(1) & ""), strCode))
            Next
            If bolKeepSelect Then objList.SelectedIndex = FindIdx(objList.Items, strOldValue)
        End Sub

        ''' <summary>Index of the item with that value (or that text when bolByText), else -1 (no selection).</summary>
        Public Function FindIdx(ByVal objItems As ListItemCollection, ByVal strValue As String, Optional ByVal bolByText As Boolean = False) As Integer
            For i As Integer = 0 To objItems.Count - 1
                If If(bolByText, objItems(i).Text, objItems(i).Value) = strValue & "" Then Return i
            Next
            Return -1
        End Function
    End Module
End Namespace
