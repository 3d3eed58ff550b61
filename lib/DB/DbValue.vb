Imports System.Globalization

Namespace DB
    ''' <summary>Parameter values for the data layer's own SQL.</summary>
    Friend Module DbValue

        ''' <summary>Nothing (NULL) for Nothing, DBNull or an empty text; else the value.</summary>
        Friend Function DbText(ByVal objVal As Object) As Object
            If objVal Is Nothing OrElse IsDBNull(objVal) OrElse objVal.ToString() = "" Then Return Nothing
            Return objVal
        End Function

        ''' <summary>A Date as it is; a text read as a date (the page's culture, then invariant); else Nothing (NULL).</summary>
        Friend Function DbDate(ByVal objVal As Object) As Object
            If TypeOf objVal Is Date Then Return objVal
            Dim d As Date
            If Date.TryParse(objVal & "", d) OrElse Date.TryParse(objVal & "", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            Return Nothing
        End Function
    End Module
End Namespace
