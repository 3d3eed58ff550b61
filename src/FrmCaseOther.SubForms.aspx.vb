' Builds the case page's child controls at InitComplete and passes data between them. The main
' activity control and the visa-payment control are loaded every time. The payee, document,
' inform-department and group-item controls load only when their placeholders exist, and the
' document control also needs the "Other" kind. Events raised by the children are wired to page
' methods that copy values between controls, set the page's checkboxes or disable the Add, Edit
' and Delete buttons. SetQuotFlag and SetCBStatus carry a confirmation flag, its user and its time
' through CBSecrearyFlag and its tooltip.
Imports System.Web.UI.WebControls
Imports Sys.Standard.BusinessLayer
Imports DB.Base.Biz
Imports AppCtrls
Imports AppCtrlGrpItem


Partial Public Class FrmCaseOther
    Inherits System.Web.UI.Page
#Region "Session Ojb"
#End Region
#Region "event"
    ''' <summary>
    ''' Runs at InitComplete so the dynamic controls are added to the control tree on each request
    ''' before view state and posted data are loaded; controls added later would miss that state.
    ''' </summary>
    Private Sub FrmCaseOther_InitComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.InitComplete
        objTmpCtrl1 = LoadControl("..\AppCtrls\CtrlsAct\UCActMain.ascx")
        objTmpCtrl2 = LoadControl("..\AppCtrls\CtrlsPay\UCActPayVisa.ascx")
        ' These two loads and casts sit outside any Try, so a missing file or a wrong control type
        ' throws out of this handler.
        objCtrl1 = CType(objTmpCtrl1, UCActMain)
        objCtrl2 = CType(objTmpCtrl2, UCActPayVisa)
        PlaceHolder1.Controls.Add(objCtrl1)
        PlaceHolder2.Controls.Add(objCtrl2)
        ' Both the main control and the visa control route SetBtnStatusByVisaMoneyLeft to
        ' SetBtnEnabledByVisaMoney, so either one can disable buttons.
        AddHandler objCtrl1.GetAllSessionData_Even, AddressOf GetAllSaveData
        AddHandler objCtrl1.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
        AddHandler objCtrl1.SetVisaTypeVal, AddressOf SetVisaTypeVal
        AddHandler objCtrl1.AutoSetBgtDepData, AddressOf AutoSetBgtDepData
        AddHandler objCtrl1.SetPassData, AddressOf SetPassData
        AddHandler objCtrl2.ReLoadStaff, AddressOf ReLoadStaff
        AddHandler objCtrl2.GetAcmWordNum, AddressOf SetCtrlAcmWordNum
        AddHandler objCtrl2.GetAcmMarkDate, AddressOf SetAcmMarkDateForObj
        AddHandler objCtrl2.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
        ' From here on the controls are optional: a missing placeholder skips the control, and a
        ' failed load leaves its fields Nothing. Code that uses them must test for Nothing first,
        ' as SetObjCtrl5AcmNo does for objCtrl5.
        Dim myPlaceHolder As PlaceHolder = FindControl("PlaceHolder6")
        If Not myPlaceHolder Is Nothing Then
            Try
                objTmpCtrl6 = LoadControl("..\AppCtrls\CtrlsPay\UCPayName.ascx")
            Catch ex As Exception
                objTmpCtrl6 = Nothing
            End Try
            If Not objTmpCtrl6 Is Nothing Then
                objCtrl6 = CType(objTmpCtrl6, UCPayName)
                myPlaceHolder.Controls.Add(objCtrl6)
            End If
        End If
        ' LCase on both sides makes the match case-insensitive, so "OTHER" or "other" also loads
        ' the document control.
        If LCase(strDefKidNum) = LCase("Other") Then
            myPlaceHolder = FindControl("PlaceHolder7")
            If Not myPlaceHolder Is Nothing Then
                Try
                    objTmpCtrl7 = LoadControl("..\AppCtrlOfficial\UCActMainDoc.ascx")
                    objCtrl7 = objTmpCtrl7
                    If Not objCtrl7 Is Nothing Then
                        myPlaceHolder.Controls.Add(objCtrl7)
                    End If
                Catch ex As Exception
                    objTmpCtrl7 = Nothing
                    objCtrl7 = Nothing
                End Try
            End If
        End If
        myPlaceHolder = FindControl("PlaceHolder8")
        If Not myPlaceHolder Is Nothing Then
            Try
                objTmpCtrl8 = LoadControl("..\AppCtrlInformDep\UCInformDep.ascx")
                objCtrl8 = objTmpCtrl8
                If Not objCtrl8 Is Nothing Then
                    myPlaceHolder.Controls.Add(objCtrl8)
                End If
            Catch ex As Exception
                objTmpCtrl8 = Nothing
                objCtrl8 = Nothing
            End Try
        End If
        myPlaceHolder = FindControl("PlaceHolder9")
        If Not myPlaceHolder Is Nothing Then
            Try
                objTmpCtrl9 = LoadControl("..\AppCtrlGrpItem\CtrlPayGrpItemData.ascx")
                objCtrl9 = CType(objTmpCtrl9, CtrlPayGrpItemData)
                If Not objCtrl9 Is Nothing Then
                    myPlaceHolder.Controls.Add(objCtrl9)
                End If
            Catch ex As Exception
                objTmpCtrl9 = Nothing
                objCtrl9 = Nothing
            End Try
        End If
    End Sub
#End Region
#Region "def function"
#Region "子控件與 UCactmain 通訊"
    Private Sub SetCtrlAcmWordNum()
        ' Answers the visa control's request by copying the word number from the main control.
        objCtrl2.intCtrlAcmWordNum = objCtrl1.GetAcmWordNum
    End Sub
    Private Sub ReLoadStaff(ByVal parBgtDepCode As String)
        objCtrl1.LoadDDLStaff(parBgtDepCode)
    End Sub

    Private Sub SetObjCtrl5AcmNo()
        If Not objCtrl5 Is Nothing Then
            objCtrl5.intCtrlAcmNo = objCtrl1.GetAcmNo
        End If
    End Sub
    ''' <summary>
    ''' Restores the confirmation checkbox from stored values: "1" ticks it and any other value,
    ''' including empty, clears it.
    ''' </summary>
    Private Sub SetQuotFlag(ByRef parQuot As String, ByRef parUserName As String, ByRef parDateTime As String, ByRef parPassMemo As String, ByRef parPassMoney As Double)
        If parQuot = "1" Then
            CBSecrearyFlag.Checked = True
        Else
            CBSecrearyFlag.Checked = False
        End If
        ' The tooltip stores the approver of a confirmed record as user name, then the full-width
        ' "｜", then date and time. SetCBStatus splits it back apart on that separator; an
        ' unconfirmed record leaves it empty, so a tick stamps the login user and time.
        CBSecrearyFlag.ToolTip = IIf(parQuot = "1", parUserName & "｜" & parDateTime, "")
    End Sub
    ''' <summary>
    ''' Reverses SetQuotFlag when saving. A ticked box with tooltip "U｜T" returns user U and time T.
    ''' A ticked box with an empty tooltip stamps the login user and the current time. An unticked
    ''' box returns "0" with an empty user and time.
    ''' </summary>
    Private Sub SetCBStatus(ByRef parQuot As String, ByRef parUserName As String, ByRef parDateTime As String)
        If CBSecrearyFlag.Checked = True Then
            ' Inside this branch the box is ticked, so this always yields "1".
            parQuot = IIf(CBSecrearyFlag.Checked = True, "1", "0")
            If CBSecrearyFlag.ToolTip = "" Then
                parUserName = strLoginUserName
                parDateTime = CStr(Date.Now)
            Else
                Dim arr() As String = CBSecrearyFlag.ToolTip.Split("｜"c)
                parUserName = arr(0)
                parDateTime = arr(1)
            End If
        Else
            parQuot = "0"
            parUserName = ""
            parDateTime = ""
        End If
    End Sub
    ''' <summary>
    ''' Overload that updates only the flag and leaves any user or time values untouched.
    ''' </summary>
    Private Sub SetCBStatus(ByRef parQuot As String)
        parQuot = IIf(CBSecrearyFlag.Checked = True, "1", "0")
    End Sub
    ''' <summary>
    ''' Copies the four product-factory values from objCtrl4 into objCtrl3; both fields must already
    ''' be set when this runs.
    ''' </summary>
    Private Sub SetAllAcmProdFac()
        objCtrl3.strAcmProdFac1 = objCtrl4.GetAcmProdFac1
        objCtrl3.strAcmProdFac2 = objCtrl4.GetAcmProdFac2
        objCtrl3.strAcmProdFac3 = objCtrl4.GetAcmProdFac3
        objCtrl3.strAcmProdFac = objCtrl4.GetAcmProdFac
    End Sub
    ''' <summary>
    ''' ByRef output answering the visa control's request for the main control's mark date.
    ''' </summary>
    Private Sub SetAcmMarkDateForObj(ByRef parAcmMarkDate As String)
        parAcmMarkDate = objCtrl1.GetAcmMarkDate
    End Sub
    ''' <summary>
    ''' The three checkboxes declared on the page are set directly. The other five are looked up by
    ''' ID and skipped when the page has no such control.
    ''' </summary>
    Private Sub SetVisaTypeVal(ByVal parDocFlag As Boolean, ByVal parSeparateFlag As Boolean, ByVal parAllowanceFlag As Boolean, _
                                ByVal parSecrearyFlag As Boolean, ByVal parAccPassFlag As Boolean, ByVal parAcmUnitPassFlag As Boolean, ByVal parAcmEtcPaymentFlag As Boolean, _
                                ByVal parAcmAutoPrePayFlag As Boolean)
        Dim Obj As CheckBox
        CBAccPassFlag.Checked = parAccPassFlag
        CBSecrearyFlag.Checked = parSecrearyFlag
        CBAcmUnitPassFlag.Checked = parAcmUnitPassFlag
        Obj = FindControl("CBSeparateFlag")
        If Not Obj Is Nothing Then
            Obj.Checked = parSeparateFlag
        End If
        Obj = FindControl("CBAllowanceFlag")
        If Not Obj Is Nothing Then
            Obj.Checked = parAllowanceFlag
        End If
        Obj = FindControl("CBDocFlag")
        If Not Obj Is Nothing Then
            Obj.Checked = parDocFlag
        End If
        Obj = FindControl("CBEPayment")
        If Not Obj Is Nothing Then
            Obj.Checked = parAcmEtcPaymentFlag
        End If
        Obj = FindControl("CBAutoTempPay")
        If Not Obj Is Nothing Then
            Obj.Checked = parAcmAutoPrePayFlag
        End If
    End Sub
    ''' <summary>
    ''' Only ever disables buttons: a True flag turns its button off and False leaves it as it is.
    ''' Nothing here re-enables a button, and a call with no arguments changes nothing.
    ''' </summary>
    Private Sub SetBtnEnabledByVisaMoney(Optional ByVal parAddFlag As Boolean = False, Optional ByVal parEditFlag As Boolean = False, Optional ByVal parDelFlag As Boolean = False)
        If parAddFlag = True Then BtnAdd.Enabled = False
        If parEditFlag = True Then BtnEdit.Enabled = False
        If parDelFlag = True Then BtnDelete.Enabled = False
    End Sub
#End Region
#End Region
End Class
