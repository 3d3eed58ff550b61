Imports System.Globalization

Namespace ToolsFun
    ''' <summary>Dates typed by the user.</summary>
    Public Module WebDateFun

        ''' <summary>
        ''' A date typed as ROC "yyy/MM/dd" (e.g. "99/01/01") or western "yyyy/MM/dd", as the western
        ''' "yyyy/MM/dd" the database takes; Nothing when the text is no valid date.
        ''' </summary>
        Public Function StrToDate(ByVal strDate As String, Optional ByVal intMode As Integer = 0) As String
            Dim strParts() As String = (strDate & "").Trim().Split("/"c, "-"c, "."c)
            Dim intY, intM, intD As Integer
            If strParts.Length <> 3 OrElse Not Integer.TryParse(strParts(0), intY) OrElse Not Integer.TryParse(strParts(1), intM) _
               OrElse Not Integer.TryParse(strParts(2), intD) Then Return Nothing
            If intY < 1000 Then intY += 1911
            If intY < 1912 OrElse intY > 9999 OrElse intM < 1 OrElse intM > 12 OrElse intD < 1 OrElse intD > Date.DaysInMonth(intY, intM) Then Return Nothing
            Return New Date(intY, intM, intD).ToString("yyyy/MM/dd", CultureInfo.InvariantCulture)
        End Function
    End Module
End Namespace
