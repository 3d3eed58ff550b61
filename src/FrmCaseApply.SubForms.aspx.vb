' Brings figures from a previous page into FrmCaseApply and hosts its product, visa, main-product
' and payment sub-controls. GetOtherUnitData packs the previous page's text boxes into one encoded
' string in TBOtherUnitFlag, and SetOtherUnitData parses that string into the unit year, money,
' number and memo fields. The InitComplete handler loads four user controls into placeholders and
' subscribes page methods to their events. When the visa control raises those events, it gets case
' and word numbers from the page's own boxes.
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports ComponentArt.Web.UI
Imports DB.ActComFun.DAT
Imports DB.BasicData.DAT
Imports DB.Base.BIZ
Imports DB.LSBAct.DAT
Imports DB.BaseSql.DAT
Imports DB.ActFun.DAT
Imports TM.Controller.BIZ
Imports BL.ActFun.Biz
Imports MyDBTools.DB
Imports UI.[Case].Web
Imports Sys.BusinessLayer.Info
Partial Public Class FrmCaseApply
    Inherits System.Web.UI.Page

#Region ""

#End Region

#Region " - 讀入資料採購資料   ---------------------------------------------------------------------- △"

#Region "GetOtherUnitData 取得acmNo,acmMoney,acmTrlNo"
    ''' <summary>
    ''' *目的:取得acmNo,acmMoney,acmTrlNo
    ''' *參數:
    ''' *回傳:
    ''' *說明:
    ''' *修訂:
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetOtherUnitData()
        ' Runs only on a cross-page post, when PreviousPage is set. Otherwise this method leaves
        ' the unit fields untouched.
        If Not Me.PreviousPage Is Nothing Then
            Try
                ' Builds "acmno=..&acmmoney=..&acmTrlNo=..&acmMemo=..", the format
                ' SetOtherUnitData splits on "&" and "=", so the number and memo texts are
                ' URL-encoded. Commas are stripped before Val, so "1,250" becomes 1250 and an empty
                ' box gives 0.
                TBOtherUnitFlag.Value = "acmno=" + _
                    HttpUtility.UrlEncode(CType(Me.PreviousPage.FindControl("txt_acmNo"), System.Web.UI.WebControls.TextBox).Text) + _
                    "&acmmoney=" + CStr(Val(Replace(CType(Me.PreviousPage.FindControl("txt_TotalMoney"), System.Web.UI.WebControls.TextBox).Text, ",", "") & "")) + _
                    "&acmTrlNo=" + CStr(Val(Replace(CType(Me.PreviousPage.FindControl("txt_acmTrlNo"), System.Web.UI.WebControls.TextBox).Text, ",", "") & "")) + _
                    "&acmMemo=" + HttpUtility.UrlEncode(CType(Me.PreviousPage.FindControl("txt_acmTrlMemo"), System.Web.UI.WebControls.TextBox).Text)
                ' Parses the string at once, so the unit fields are filled in this same request.
                ' The packed string also remains in TBOtherUnitFlag.Value.
                SetOtherUnitData()
            Catch ex As Exception
                ' If a text box is absent on the previous page, FindControl returns Nothing and
                ' reading .Text throws, which lands here. Clearing the flag makes SetOtherUnitData
                ' skip parsing.
                TBOtherUnitFlag.Value = ""
            End Try
        End If
    End Sub
#End Region
#Region "SetOtherUnitData 處理acmNo,acmMoney,acmTrlNo"
    ''' <summary>
    ''' *目的:處理acmNo,acmMoney,acmTrlNo
    ''' *參數:
    ''' *回傳:
    ''' *說明:
    ''' *修訂:
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetOtherUnitData()
        Try
            ' An empty flag means there is nothing to parse, so the unit fields keep their current
            ' values.
            If TBOtherUnitFlag.Value <> "" Then
                ' Pairs are split on "&", and each pair on "=". Because the texts were
                ' URL-encoded, a "&" or "=" typed in the memo arrives as %26 or %3D and cannot
                ' break a pair.
                Dim strFlag As String() = TBOtherUnitFlag.Value.Split("&"c)
                For mintI As Integer = 0 To UBound(strFlag) Step 1
                    ' The acmno key is matched but never stored. Keys compare case-insensitively,
                    ' and unknown keys are skipped. Example:
                    ' "acmno=A1&acmmoney=1250&acmTrlNo=3&acmMemo=x" sets dblUnitMoney to 1250,
                    ' intUnitTrlNo to 3 and strUnitAcmMemo to "x".
                    If LCase(Split(strFlag(mintI), "=")(0)) = "acmno" Then
                    ElseIf LCase(Split(strFlag(mintI), "=")(0)) = LCase("acmyear") Then
                        ' acmyear is accepted here, although GetOtherUnitData never writes it. A
                        ' non-numeric value makes CInt throw.
                        intUnitAcmYear = CInt(Split(strFlag(mintI), "=")(1))
                    ElseIf LCase(Split(strFlag(mintI), "=")(0)) = LCase("acmmoney") Then
                        dblUnitMoney = CDbl(Split(strFlag(mintI), "=")(1))
                    ElseIf LCase(Split(strFlag(mintI), "=")(0)) = LCase("acmTrlNo") Then
                        intUnitTrlNo = CInt(Split(strFlag(mintI), "=")(1))
                    ElseIf LCase(Split(strFlag(mintI), "=")(0)) = LCase("acmMemo") Then
                        strUnitAcmMemo = HttpUtility.UrlDecode(Split(strFlag(mintI), "=")(1))
                    End If
                Next
                ' A zero year falls back to intDefYear, including when no acmyear pair was present
                ' and the field was still 0.
                If intUnitAcmYear = 0 Then intUnitAcmYear = intDefYear
            End If
        Catch ex As Exception
            ' A conversion failure clears the flag but does not undo fields already assigned from
            ' earlier pairs in the loop.
            TBOtherUnitFlag.Value = ""
        End Try
    End Sub
#End Region

#Region "FrmCaseApply_InitComplete 讀入資料採購資料"
    ''' <summary>
    ''' *目的:讀入資料採購資料
    ''' *參數:
    ''' *回傳:
    ''' *說明:
    ''' *修訂:
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FrmCaseApply_InitComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.InitComplete
        ' Dynamic controls are loaded at InitComplete, before view state is restored on a
        ' postback. They must be added again on every request so their state and events carry
        ' over.
        Dim HolderControls1 As System.Web.UI.WebControls.PlaceHolder = CType(FindControl("PlaceHolder1"), System.Web.UI.WebControls.PlaceHolder)
        If Not HolderControls1 Is Nothing Then
            Try
                ' A load error, or a failed CType on the next line, lands in the Catch, which
                ' leaves both fields Nothing. SetCtrlAcmWordNum tests objCtrl2 for Nothing before
                ' using it.
                Me.objTmpCtrl1 = LoadControl("..\AppCtrls\CtrlsProd\UCProdApply.ascx")
                Me.objCtrl1 = CType(Me.objTmpCtrl1, AppCtrls.UCProdApply)
                If Not Me.objCtrl1 Is Nothing Then
                    HolderControls1.Controls.Add(Me.objCtrl1)
                End If
            Catch ex As Exception
                Me.objTmpCtrl1 = Nothing
                Me.objCtrl1 = Nothing
            End Try
        End If
        Dim HolderControls2 As System.Web.UI.WebControls.PlaceHolder = CType(FindControl("PlaceHolder2"), System.Web.UI.WebControls.PlaceHolder)
        If Not HolderControls2 Is Nothing Then
            Try
                Me.objTmpCtrl2 = LoadControl("..\AppCtrls\CtrlsAct\UCActVisa.ascx")
                Me.objCtrl2 = CType(Me.objTmpCtrl2, AppCtrls.UCActVisa)
                If Not Me.objCtrl2 Is Nothing Then
                    HolderControls2.Controls.Add(Me.objCtrl2)
                End If
                If Not Me.objCtrl2 Is Nothing Then
                    ' The visa control raises these events to ask the page for values.
                    ' GetSuppliemtAcmNo and GetTopWordNum answer through their ByRef argument, and
                    ' SetCtrlAcmWordNum writes into the control.
                    AddHandler Me.objCtrl2.GetAcmMarkDate, AddressOf SetAcmMarkDateForObj
                    AddHandler Me.objCtrl2.GetSuppliemtAcmNo, AddressOf GetSuppliemtAcmNo
                    AddHandler Me.objCtrl2.GetTopWordNum, AddressOf GetTopWordNum
                    AddHandler Me.objCtrl2.GetAcmWordNum, AddressOf SetCtrlAcmWordNum
                End If
            Catch ex As Exception
                Me.objTmpCtrl2 = Nothing
                Me.objCtrl2 = Nothing
            End Try
        End If
        Dim HolderControls3 As System.Web.UI.WebControls.PlaceHolder = CType(FindControl("PlaceHolder3"), System.Web.UI.WebControls.PlaceHolder)
        If Not HolderControls3 Is Nothing Then
            Try
                Me.objTmpCtrl3 = LoadControl("..\AppCtrls\CtrlsProd\UCActMainProd.ascx")
                Me.objCtrl3 = CType(Me.objTmpCtrl3, AppCtrls.UCActMainProd)
                If Not Me.objCtrl3 Is Nothing Then
                    HolderControls3.Controls.Add(Me.objCtrl3)
                End If
                If Not Me.objCtrl3 Is Nothing Then
                    ' These handlers are wired only when the cast to UCActMainProd succeeded.
                    AddHandler Me.objCtrl3.GetAcmProdFac, AddressOf SetAllAcmProdFac
                    AddHandler Me.objCtrl3.GetCBStatus, AddressOf SetCBStatus
                    AddHandler Me.objCtrl3.SetQuotFlag, AddressOf SetQuotFlag
                End If
            Catch ex As Exception
                Me.objTmpCtrl3 = Nothing
                Me.objCtrl3 = Nothing
            End Try
        End If

        Dim HolderControls7 As System.Web.UI.WebControls.PlaceHolder = CType(FindControl("PlaceHolder7"), System.Web.UI.WebControls.PlaceHolder)
        If Not HolderControls7 Is Nothing Then 'CtrlPayGrpItemData.ascx
            Try
                ' Unlike the other three, this control is stored without a cast to a specific type
                ' and gets no event handlers.
                Me.objTmpCtrl7 = Me.LoadControl("..\AppCtrlGrpItem\CtrlPayGrpItemData.ascx")
                Me.objCtrl7 = Me.objTmpCtrl7
                If Not Me.objCtrl7 Is Nothing Then
                    HolderControls7.Controls.Add(Me.objCtrl7)
                End If
            Catch ex As Exception
                Me.objTmpCtrl7 = Nothing
                Me.objCtrl7 = Nothing
            End Try
        End If
    End Sub
#End Region
#Region "SetCtrlAcmWordNum 設定控制項文號"
    ''' <summary>
    ''' *目的:設定控制項文號
    ''' *參數:
    ''' *回傳:
    ''' *說明:
    ''' *修訂:
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetCtrlAcmWordNum()
        ' Skipped when the visa control failed to load. Otherwise this pushes the page's word
        ' number into the control whenever the control raises GetAcmWordNum.
        If Not Me.objCtrl2 Is Nothing Then
            Me.objCtrl2.intCtrlAcmWordNum = Me.TBAcmWordNum.Text
        End If
    End Sub
#End Region
#Region "GetSuppliemtAcmNo 取得補件案號"
    ''' <summary>
    ''' *目的:取得補件案號
    ''' *參數:
    ''' *回傳:
    ''' *說明:
    ''' *修訂:
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetSuppliemtAcmNo(ByRef parAcmNo As Integer) 'jira 119
        ' Falls back to intDefAcmNoPrv when the box is absent or empty. Otherwise Val reads the
        ' leading digits: "42abc" gives 42, while "abc" gives 0 rather than the default.
        Dim objtmpTBAcmNoPrv As System.Web.UI.WebControls.TextBox = FindControl("TBAcmNoPrv")
        If Not objtmpTBAcmNoPrv Is Nothing Then
            If objtmpTBAcmNoPrv.Text = "" Then
                parAcmNo = intDefAcmNoPrv
            Else
                parAcmNo = CInt(Val(objtmpTBAcmNoPrv.Text))
            End If
        Else
            parAcmNo = intDefAcmNoPrv
        End If
    End Sub
#End Region
#Region "GetTopWordNum 取得上層文號"
    ''' <summary>
    ''' *目的:取得上層文號
    ''' *參數:
    ''' *回傳:
    ''' *說明:
    ''' *修訂:
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetTopWordNum(ByRef parTopWordNum As String)
        ' Hands back the box text unchanged, an empty string included, through the ByRef argument.
        parTopWordNum = TBAcmTopWordNum.Text
    End Sub
#End Region
#End Region
End Class
