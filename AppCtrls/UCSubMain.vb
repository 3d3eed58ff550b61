Imports System.Data
Imports System.Globalization
Imports System.Web
Imports System.Web.UI.WebControls
Imports DB.Base.BIZ
Imports ToolsFun

Namespace AppCtrls
    ''' <summary>
    ''' The numbered rows under the case the page shows (SetDefAcmNoPrv): its re-signs (UCActMain1) or
    ''' bid awards (UCActMain2), one chosen in a list by its number, each with a date, money and memo
    ''' (TBMarkDate, TBMoney, TBMemo, which the derived control's markup provides).
    ''' </summary>
    Public MustInherit Class UCSubMain
        Inherits UCSubForm

        Protected WithEvents TBMarkDate As TextBox
        Protected WithEvents TBMoney As TextBox
        Protected WithEvents TBMemo As TextBox

        ''' <summary>The case (acmNo) whose rows are shown.</summary>
        Public WriteOnly Property SetDefAcmNoPrv As Integer
            Set(ByVal value As Integer)
                intDefAcmNo = value
            End Set
        End Property
        Public ReadOnly Property GetAcmMoney As Double
            Get
                Return Val(Replace(TBMoney.Text, ",", ""))
            End Get
        End Property
        Public WriteOnly Property setAcmMoney As Double
            Set(ByVal value As Double)
                TBMoney.Text = Format(value, "#,0")
            End Set
        End Property

        ' A new row numbered intNo, the only one in the list: dated today, with the memo given and no money.
        Protected Sub NewRow(ByVal ddlNo As DropDownList, ByVal intNo As Integer, ByVal strMemo As String)
            ddlNo.Items.Clear()
            ddlNo.Items.Add(intNo.ToString())
            TBMarkDate.Text = BaseBiz.WDateToCDate(Date.Today.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture))
            TBMemo.Text = HttpUtility.HtmlDecode(strMemo & "").Trim()
            TBMoney.Text = "0"
        End Sub

        ' Lists the rows of dt by their number (column strNo) and shows row intNo, else the newest (intNo 0 when there is none).
        ' The row shown (an empty one for none); dt has the columns MarkDate, acmMoney and acmMemo.
        Protected Function ShowRow(ByVal ddlNo As DropDownList, ByVal dt As DataTable, ByVal strNo As String, ByRef intNo As Integer) As DataRow
            If dt.Select(strNo & "=" & intNo).Length = 0 Then intNo = If(dt.Rows.Count > 0, CInt(dt.Rows(dt.Rows.Count - 1)(strNo)), 0)
            ddlNo.Items.Clear()
            For Each drNo As DataRow In dt.Rows
                ddlNo.Items.Add(drNo(strNo).ToString())
            Next
            ddlNo.SelectedIndex = WebDDListFun.FindIdx(ddlNo.Items, intNo.ToString())
            Dim dr As DataRow = If(intNo > 0, dt.Select(strNo & "=" & intNo)(0), dt.NewRow())
            TBMarkDate.Text = BaseBiz.WDateToCDate(dr("MarkDate") & "")
            TBMoney.Text = If(IsDBNull(dr("acmMoney")), "", Format(dr("acmMoney"), "#,0"))
            TBMemo.Text = dr("acmMemo") & ""
            Return dr
        End Function
    End Class
End Namespace
