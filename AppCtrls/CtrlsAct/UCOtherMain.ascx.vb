Namespace AppCtrls
    ''' <summary>
    ''' The main data of an other (代支) payment case (actMain) on FrmCysalinOther: the same form,
    ''' members and events as the payment case's UCActMain (Add draws the acmNo, Save the 動支編號;
    ''' it saves and deletes its row within the transaction the page hands it).
    ''' </summary>
    Public Class UCOtherMain
        Inherits UCActMain

        Public Sub New()
            ID = "UCOtherMain"
        End Sub
    End Class
End Namespace
