Imports System.Globalization
Imports System.Web.UI.WebControls
Imports ToolsFun

Namespace DB.Base.BIZ
    ''' <summary>Dates of the business rules: ROC display, accounting period, locked periods.</summary>
    Public Module BaseBiz

        ''' <summary>A western date (text, with or without a time) as ROC "yyy/MM/dd"; "" when it is no date.</summary>
        Public Function WDateToCDate(ByVal strDate As String) As String
            Dim d As Date
            If Not Date.TryParse(strDate & "", CultureInfo.InvariantCulture, DateTimeStyles.None, d) AndAlso Not Date.TryParse(strDate & "", d) Then Return ""
            Return (d.Year - 1911) & "/" & d.ToString("MM/dd", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The accounting month and day of a mark date (ROC text) within the year intYear: the date's
        ''' own month and day in that year, 1/1 for an earlier year, 12/31 for a later one; without
        ''' a valid date, intMonth and 1.
        ''' </summary>
        Public Sub GetAccountDate(ByVal strMarkDate As String, ByVal intYear As Integer, ByVal intMonth As Integer, _
                                  ByRef intAccMonth As Integer, ByRef intAccDay As Integer, Optional ByVal objP6 As Object = Nothing)
            Dim strDate As String = WebDateFun.StrToDate(strMarkDate)
            If strDate Is Nothing Then
                intAccMonth = intMonth : intAccDay = 1
                Return
            End If
            Dim d As Date = Date.ParseExact(strDate, "yyyy/MM/dd", CultureInfo.InvariantCulture)
            If d.Year - 1911 < intYear Then
                intAccMonth = 1 : intAccDay = 1
            ElseIf d.Year - 1911 > intYear Then
                intAccMonth = 12 : intAccDay = 31
            Else
                intAccMonth = d.Month : intAccDay = d.Day
            End If
        End Sub

        ''' <summary>
        ''' Turns the edit and delete buttons off when the mark date (ROC) lies on or before the lock
        ''' date (western) of the user's unit; users of level 2 and below are not bound by it.
        ''' </summary>
        Public Sub CheckLockDate(ByVal strLevel As String, ByVal strMarkDate As String, ByVal strLockDate As String, _
                                 ByVal btnEdit As WebControl, ByVal btnDelete As WebControl)
            If strLevel & "" <> "" AndAlso Val(strLevel) <= 2 Then Return
            Dim strDate As String = WebDateFun.StrToDate(strMarkDate)
            Dim dLock As Date
            If strDate Is Nothing OrElse Not Date.TryParse(strLockDate & "", CultureInfo.InvariantCulture, DateTimeStyles.None, dLock) Then Return
            If Date.ParseExact(strDate, "yyyy/MM/dd", CultureInfo.InvariantCulture) <= dLock Then
                btnEdit.Enabled = False
                btnDelete.Enabled = False
            End If
        End Sub

        ''' <summary>The date code lists are valid on for the year and month: the month's first day, "yyyy/MM/dd".</summary>
        Public Function GetBasicDataStopDate(ByVal intYear As Integer, ByVal intMonth As Integer) As String
            Return New Date(intYear + 1911, Math.Max(1, intMonth), 1).ToString("yyyy/MM/dd", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The whole text of a file (UTF-8).</summary>
        Public Function ReadFromTextFile(ByVal strPath As String) As String
            Return System.IO.File.ReadAllText(strPath, System.Text.Encoding.UTF8)
        End Function
    End Module
End Namespace
