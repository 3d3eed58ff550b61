Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports ToolsFun

Namespace AppCtrlGrpItem
    ''' <summary>
    ''' The attachment items (附件) of the case's payment: the items of the attachment kind
    ''' strCtrlAtkCode, those ticked kept in actPayGrpItem under the case's and payment's numbers.
    ''' It saves and deletes its rows within the transaction the page hands it.
    ''' </summary>
    Public Class CtrlPayGrpItemData
        Inherits System.Web.UI.UserControl

        ''' <summary>
        ''' Lists the items of the attachment kind; the ticks here are what SaveData writes.
        ''' </summary>
        Protected WithEvents CBLItem As CheckBoxList

        ''' <summary>
        ''' Only "add" and "edit" count as editing, as IsEditing shows; any other value shows the
        ''' saved ticks read-only.
        ''' </summary>
        Public strCtrlWorkStatus As String = ""
        Public intCtrlAcmYear As Integer
        Public intCtrlAcmNo As Integer
        Public intCtrlAcmNo1 As Integer
        Public intCtrlAcpPayYear As Integer
        Public intCtrlAcpPayNo As Integer
        Public intCtrlAcpPayNo1 As Integer
        Public strCtrlMenuCode As String
        Public strCtrlAtkCode As String = ""

        Public Sub New()
            ID = "CtrlPayGrpItemData"
        End Sub

        Private Function IsEditing() As Boolean
            ' Appending "" turns a Nothing status into "", so it counts as not editing.
            Return strCtrlWorkStatus & "" = "add" OrElse strCtrlWorkStatus & "" = "edit"
        End Function

        Public Sub AddData()
            ' A new payment starts with no item ticked.
            CBLItem.ClearSelection()
            CBLItem.Enabled = True
        End Sub

        Public Sub EditData()
            CBLItem.Enabled = True
        End Sub

        Public Sub CancelData()
            CBLItem.Enabled = False
        End Sub

        Public Sub BtnAddStatus()
            CBLItem.Enabled = True
        End Sub

        Private Sub CtrlPayGrpItemData_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
            ' The list is fetched again only when the kind differs from the one kept in ViewState,
            ' so ordinary postbacks keep the list and its ticks.
            If ViewState("AtkCode") & "" <> strCtrlAtkCode & "" Then
                WebDDListFun.SetItems(CBLItem, MsDbFun.Query(Nothing, "SELECT atiNo, atiName FROM attItem WHERE atkCode=@p0 ORDER BY atiNo", strCtrlAtkCode & ""))
                ViewState("AtkCode") = strCtrlAtkCode & ""
            End If
            CBLItem.Enabled = IsEditing()
            ' While adding or editing, the ticks stay as the user posted them; otherwise they are
            ' reloaded from the saved rows.
            If IsEditing() Then Return
            Dim dt As DataTable = MsDbFun.Query(Nothing, "SELECT atiNo FROM actPayGrpItem WHERE " & KeyWhere, KeyValues())
            For Each li As ListItem In CBLItem.Items
                ' An item is ticked when a saved row has its number, e.g. value "3" filters
                ' atiNo=3; CInt requires every item value to be an integer.
                li.Selected = dt.Select("atiNo=" & CInt(li.Value)).Length > 0
            Next
        End Sub

        Private Const KeyWhere As String = "acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2 AND acpPayYear=@p3 AND acpPayNo=@p4 AND acpPayNo1=@p5 AND atkCode=@p6"

        Private Function KeyValues(ByVal ParamArray objMore() As Object) As Object()
            Dim lstVals As New ArrayList From {intCtrlAcmYear, intCtrlAcmNo, intCtrlAcmNo1, intCtrlAcpPayYear, intCtrlAcpPayNo, intCtrlAcpPayNo1, strCtrlAtkCode & ""}
            lstVals.AddRange(objMore)
            Return lstVals.ToArray()
        End Function

        ''' <summary>Replaces the ticked items of the case's payment, within the page's transaction.</summary>
        Public Sub SaveData(Optional ByVal comtmp As SqlCommand = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            ' Deleting every row of the key first makes the inserts below a full replacement, so
            ' unticked items disappear; both run on trtmp and commit or roll back together.
            DeleteData(comtmp, trtmp)
            For Each li As ListItem In CBLItem.Items
                If li.Selected Then
                    MsDbFun.Exec(trtmp, "INSERT INTO actPayGrpItem (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayNo1, atkCode, atiNo)" & _
                                 " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)", KeyValues(CInt(li.Value)))
                End If
            Next
        End Sub

        Public Sub DeleteData(Optional ByVal comtmp As SqlCommand = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            ' Removes all items of this payment and kind, not only the ticked ones.
            MsDbFun.Exec(trtmp, "DELETE FROM actPayGrpItem WHERE " & KeyWhere, KeyValues())
        End Sub
    End Class
End Namespace
