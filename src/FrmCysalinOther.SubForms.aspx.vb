' Builds the page's tabs at InitComplete by loading user controls into placeholders and wiring
' their events to handlers here. The first control is the main record editor. The second raises
' requests that the page answers by reading from or calling into the first: staff reload, word
' number and mark date. Both controls can disable the Add, Edit and Delete buttons. Optional tabs
' are added only when their placeholder exists, and a failed load leaves the field Nothing. The
' secretary check box keeps the confirmer and time in its ToolTip: SetQuotFlag writes them there
' and SetCBStatus reads them back.
Imports ToolsFun
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports DB.Base.BIZ
Imports DB.BaseSql.DAT
Imports DB.BasicData.DAT
Imports DB.LSBAct.DAT
Imports DB.SystemData.DAT
Imports DB.sysMenu.DAT
Imports DB.AttItems.DAT

Partial Class FrmCysalinOther
    Inherits System.Web.UI.Page


    '在此處放置使用者程式碼以初始化網頁
    Private Sub FrmCysalinOther_InitComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.InitComplete

        '每一個 Tab 要先在 Aspx 放置 Place Holder 然後程式才能 Add Control
        objTmpCtrl1 = Me.LoadControl("..\AppCtrls\CtrlsAct\UCOtherMain.ascx") '一般出差
        ' Controls added during InitComplete are in the tree before view state and postback data
        ' are processed, so they must be reloaded on every request to keep their state.
        objTmpCtrl2 = Me.LoadControl("..\AppCtrls\CtrlsPay\UCOtherVisa.ascx") '其他-代支

        '傳型別 Casting
        objCtrl1 = objTmpCtrl1
        ' Assigning to the typed fields exposes each control's own members and events; unlike the
        ' optional tabs below, these loads sit outside any Try, so a failure ends the request.
        objCtrl2 = objTmpCtrl2

        '動態增加控制項於 Place Holder 中
        PlaceHolder1.Controls.Add(objCtrl1)
        PlaceHolder2.Controls.Add(objCtrl2)

        ' Event handlers are not persisted between requests, so they are attached again on every
        ' load, before the controls can raise them later in the page cycle.
        AddHandler objCtrl1.GetAllSessionData_Even, AddressOf GetAllSaveData ' 把 Session 的資料全部 Save 
        AddHandler objCtrl1.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney ' 根據代墊款剩餘金額來判斷是否可以新增/刪除
        AddHandler objCtrl1.SetVisaTypeVal, AddressOf SetVisaTypeVal ' 設定是否為代墊款、加班計費、暫付款...等
        AddHandler objCtrl1.AutoSetBgtDepData, AddressOf AutoSetBgtDepData ' 自動設定部門別資料 "00"->"1"
        AddHandler objCtrl1.SetPassData, AddressOf SetPassData ' 結案日期改變時重新設定所有簽核通過一併 Save

        ' These are requests from the second control that the page answers with data held by the
        ' first control.
        AddHandler objCtrl2.ReLoadStaff, AddressOf ReLoadStaff '慰問金是以死者部門重新載入員工編號
        AddHandler objCtrl2.GetAcmWordNum, AddressOf SetCtrlAcmWordNum '2007/11/16 複製一份出來,讓慰問金自己放,不然會有讀取前一次的資料
        AddHandler objCtrl2.GetAcmMarkDate, AddressOf SetAcmMarkDateForObj ' 出差單標記發放日(檢查可否更改), Call by Ref
        ' Both controls share one handler, so either one can disable the page buttons.
        AddHandler objCtrl2.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney ' 根據代墊款剩餘金額來判斷是否可以新增/刪除
        '===============================================================================
        '會計業務請款部分:[其他-代支]
        Dim myPlaceHolder As PlaceHolder
        ' FindControl returns Nothing when the markup has no such placeholder, which makes this
        ' tab optional.
        myPlaceHolder = FindControl("PlaceHolder6")

        If Not myPlaceHolder Is Nothing Then
            Try
                objTmpCtrl6 = Me.LoadControl("..\AppCtrls\CtrlsPay\UCPayName.ascx")
            Catch ex As Exception
                ' On a failed load the field stays Nothing, and every later use of objCtrl6 must
                ' check for that.
                objTmpCtrl6 = Nothing
            End Try

            If Not objTmpCtrl6 Is Nothing Then
                objCtrl6 = objTmpCtrl6
                myPlaceHolder.Controls.Add(objCtrl6)
            End If
        End If

        '===============================================================================
        '會計業務附件 UCUpload：
        '註：一般出差沒有附件

        If LCase(strDefKidNum) = LCase("TOther") Then
            ' Reached only when strDefKidNum equals TOther, compared case-insensitively.
            myPlaceHolder = FindControl("PlaceHolder7")

            If Not myPlaceHolder Is Nothing Then
                Try
                    ' The Try covers both the load and the cast, so a control of the wrong type
                    ' also leaves both fields Nothing.
                    objTmpCtrl7 = Me.LoadControl("..\AppCtrlOfficial\UCActMainDoc.ascx") '會計業務附件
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

        '===============================================================================
        '通知部門：
        myPlaceHolder = FindControl("PlaceHolder8")

        If Not myPlaceHolder Is Nothing Then
            Try
                ' Same optional pattern as above: add the control only when both the placeholder
                ' and the loaded control exist.
                objTmpCtrl8 = Me.LoadControl("..\AppCtrlInformDep\UCInformDep.ascx")
                objCtrl8 = objTmpCtrl8

                If Not objCtrl8 Is Nothing Then
                    myPlaceHolder.Controls.Add(objCtrl8)
                End If
            Catch ex As Exception
                objTmpCtrl8 = Nothing
                objCtrl8 = Nothing
            End Try
        End If

        '=======================================================================
        '群組：
        myPlaceHolder = FindControl("PlaceHolder9")

        If Not myPlaceHolder Is Nothing Then
            Try
                objTmpCtrl9 = Me.LoadControl("..\AppCtrlGrpItem\CtrlPayGrpItemData.ascx")
                objCtrl9 = objTmpCtrl9

                If Not objCtrl9 Is Nothing Then
                    myPlaceHolder.Controls.Add(objCtrl9)
                End If
            Catch ex As Exception
                objTmpCtrl9 = Nothing
                objCtrl9 = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Raised by the second control; it copies the first control's word number into the second
    ''' control's property instead of returning a value.
    ''' </summary>
    Private Sub SetCtrlAcmWordNum() '2007/11/16 回傳公文字號
        objCtrl2.intCtrlAcmWordNum = objCtrl1.GetAcmWordNum
    End Sub

    ''' <summary>
    ''' Raised by the second control with a department code; the first control reloads its staff
    ''' list for that department.
    ''' </summary>
    Private Sub ReLoadStaff(ByVal parBgtDepCode As String) ' 慰問金是以死者部門重新載入員工編號
        objCtrl1.LoadDDLStaff(parBgtDepCode)
    End Sub

    ''' <summary>
    ''' Does nothing when objCtrl5 was not created, so the link number is copied only when that
    ''' control exists.
    ''' </summary>
    Private Sub SetObjCtrl5AcmNo() ' 請款單與出差單的連結
        If Not objCtrl5 Is Nothing Then
            objCtrl5.intCtrlAcmNo = objCtrl1.GetAcmNo
        End If
    End Sub

    ''' <summary>
    ''' For example, with parQuot "1", user U and time T, the box is ticked and its ToolTip becomes
    ''' "U｜T"; any other parQuot unticks the box and clears the ToolTip.
    ''' </summary>
    Private Sub SetQuotFlag(ByRef parQuot As String, ByRef parUserName As String, ByRef parDateTime As String, ByRef parPassMemo As String, ByRef parPassMoney As Double)
        ' 給核章的 CheckBox 
        ' 設定顯示狀態
        If parQuot = "1" Then ' 確認過
            CBSecrearyFlag.Checked = True
        Else
            CBSecrearyFlag.Checked = False
        End If

        ' The approver and time of a confirmed record are kept in the ToolTip so SetCBStatus can read
        ' them back on save; an unconfirmed record leaves it empty, so a tick stamps the login user.
        CBSecrearyFlag.ToolTip = IIf(parQuot = "1", parUserName & "｜" & parDateTime, "")
    End Sub

    ''' <summary>
    ''' Returns the flag, user and time through ByRef parameters. Ticked with an empty ToolTip gives
    ''' "1", the login user and the current time. Ticked with "U｜T" gives "1", U and T. Unticked
    ''' gives "0" and two empty strings.
    ''' </summary>
    Private Sub SetCBStatus(ByRef parQuot As String, ByRef parUserName As String, ByRef parDateTime As String)
        Dim arrStr() As String

        If CBSecrearyFlag.Checked = True Then
            ' Inside this branch the box is ticked, so this always yields "1".
            parQuot = IIf(CBSecrearyFlag.Checked, "1", "0")
            If CBSecrearyFlag.ToolTip = "" Then
                parUserName = strLoginUserName
                ' The DateTime is stored in a String parameter, so it is converted to text in the
                ' current culture's format.
                parDateTime = DateTime.Now
            Else
                ' Expects the user｜time shape written by SetQuotFlag, split on the full-width bar.
                arrStr = CBSecrearyFlag.ToolTip.Split(New Char() {"｜"c})
                parUserName = arrStr(0)
                parDateTime = arrStr(1)
            End If
        Else
            parQuot = "0"
            parUserName = ""
            parDateTime = ""
        End If
    End Sub

    ''' <summary>
    ''' This overload sets only the flag and leaves any user and time values untouched.
    ''' </summary>
    Private Sub SetCBStatus(ByRef parQuot As String)
        parQuot = IIf(CBSecrearyFlag.Checked, "1", "0")
    End Sub

    ''' <summary>
    ''' Copies four values from objCtrl4 to objCtrl3 with no Nothing check, so both controls must
    ''' exist before the call.
    ''' </summary>
    Private Sub SetAllAcmProdFac()
        ' From UI to Parameter 
        objCtrl3.strAcmProdFac1 = objCtrl4.GetAcmProdFac1
        objCtrl3.strAcmProdFac2 = objCtrl4.GetAcmProdFac2
        objCtrl3.strAcmProdFac3 = objCtrl4.GetAcmProdFac3
        objCtrl3.strAcmProdFac = objCtrl4.GetAcmProdFac
    End Sub

    ''' <summary>
    ''' Raised by the second control; the mark date is returned through the caller's ByRef variable.
    ''' </summary>
    Private Sub SetAcmMarkDateForObj(ByRef parAcmMarkDate As String) ' 出差單標記發放日(檢查可否更改), Call by Ref
        parAcmMarkDate = objCtrl1.GetAcmMarkDate
    End Sub

    Private Sub SetVisaTypeVal(ByVal parDocFlag As Boolean, ByVal parSeparateFlag As Boolean, _
    ByVal parAllowanceFlag As Boolean, ByVal parSecrearyFlag As Boolean, _
    ByVal parAccPassFlag As Boolean, ByVal parAcmUnitPassFlag As Boolean, _
    ByVal parAcmEtcPaymentFlag As Boolean, ByVal parAcmAutoPrePayFlag As Boolean)
        ' 設定差旅處理方式的初制值
        CBAccPassFlag.Checked = parAccPassFlag
        ' These three check boxes are referenced directly, so they must exist in the markup.
        CBSecrearyFlag.Checked = parSecrearyFlag
        CBAcmUnitPassFlag.Checked = parAcmUnitPassFlag

        Dim TmpCheckBox As System.Web.UI.WebControls.CheckBox

        ' The other five boxes are looked up by ID and skipped when absent.
        TmpCheckBox = CType(FindControl("CBSeparateFlag"), System.Web.UI.WebControls.CheckBox)
        If Not TmpCheckBox Is Nothing Then
            TmpCheckBox.Checked = parSeparateFlag
        End If

        TmpCheckBox = CType(FindControl("CBAllowanceFlag"), System.Web.UI.WebControls.CheckBox)
        If Not TmpCheckBox Is Nothing Then
            TmpCheckBox.Checked = parAllowanceFlag
        End If

        TmpCheckBox = CType(FindControl("CBDocFlag"), System.Web.UI.WebControls.CheckBox)
        If Not TmpCheckBox Is Nothing Then
            TmpCheckBox.Checked = parDocFlag
        End If

        TmpCheckBox = CType(FindControl("CBEPayment"), System.Web.UI.WebControls.CheckBox)
        If Not TmpCheckBox Is Nothing Then
            TmpCheckBox.Checked = parAcmEtcPaymentFlag
        End If

        TmpCheckBox = CType(FindControl("CBAutoTempPay"), System.Web.UI.WebControls.CheckBox)
        If Not TmpCheckBox Is Nothing Then
            TmpCheckBox.Checked = parAcmAutoPrePayFlag
        End If

    End Sub

    ''' <summary>
    ''' Each True flag disables its button; False leaves the button as it is and never re-enables
    ''' it, so a call with all defaults changes nothing.
    ''' </summary>
    Private Sub SetBtnEnabledByVisaMoney(Optional ByVal parAddFlag As Boolean = False, _
    Optional ByVal parEditFlag As Boolean = False, Optional ByVal parDelFlag As Boolean = False)

        ' 根據代墊款剩餘金額來判斷是否可以新增/刪除
        If parAddFlag Then
            BtnAdd.Enabled = False
        End If

        If parEditFlag Then
            BtnEdit.Enabled = False
        End If

        If parDelFlag Then
            BtnDelete.Enabled = False
        End If

    End Sub
End Class
