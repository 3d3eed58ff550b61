Namespace AppCtrls
    ''' <summary>
    ''' What the sub-forms the pages set up through SetWorkStatus / SetDefYear / ... share: the work
    ''' status ("add" and "edit" open the form), the year, month and case (acmNo) they work on, and
    ''' the page's calls that open (EditData, BtnAddStatus) or close (CancelData) the form's inputs.
    ''' </summary>
    Public MustInherit Class UCSubForm
        Inherits System.Web.UI.UserControl

        Protected strWorkStatus As String = ""
        Protected intDefYear, intDefMonth, intDefAcmNo As Integer

        Public WriteOnly Property SetWorkStatus As String
            Set(ByVal value As String)
                strWorkStatus = value & ""
            End Set
        End Property
        Public WriteOnly Property SetDefYear As Integer
            Set(ByVal value As Integer)
                intDefYear = value
            End Set
        End Property
        Public WriteOnly Property SetDefMonth As Integer
            Set(ByVal value As Integer)
                intDefMonth = value
            End Set
        End Property
        Public WriteOnly Property SetDefAcmNo As Integer
            Set(ByVal value As Integer)
                intDefAcmNo = value
            End Set
        End Property

        Protected Function IsEditing() As Boolean
            Return strWorkStatus = "add" OrElse strWorkStatus = "edit"
        End Function

        ' Opens (True) or closes the form's inputs.
        Protected MustOverride Sub SetEnabled(ByVal bolEnabled As Boolean)

        Public Overridable Sub EditData()
            SetEnabled(True)
        End Sub

        Public Overridable Sub CancelData()
            SetEnabled(False)
        End Sub

        Public Sub BtnAddStatus()
            SetEnabled(True)
        End Sub
    End Class
End Namespace
