Namespace AppCtrls
    ''' <summary>
    ''' The payment (actPay) and budget lines (actPayVisa) of an other (代支) payment case on
    ''' FrmCysalinOther: the same form, members and events as UCActPayVisa, the page choosing the
    ''' budget unit by code (SetBgtDep(name) = code).
    ''' </summary>
    Public Class UCOtherVisa
        Inherits UCActPayVisa

        Public Sub New()
            ID = "UCOtherVisa"
        End Sub

        ''' <summary>Chooses the budget unit by code, listing it under the name when it is not listed.</summary>
        Public Overloads WriteOnly Property SetBgtDep(ByVal strDepName As String) As String
            Set(ByVal value As String)
                SetBgtDepCode(value, strDepName)
            End Set
        End Property
    End Class
End Namespace
