' Stand-in for the face of the maker's ad service, which is not rebuilt here. It shows nothing,
' keeps the dates that WindowMain hands it, and never has an ad come back (adback stays False).

Namespace DrasaRix
Public Class UserControlTextAD
    Inherits System.Windows.Controls.UserControl

    Friend LastadBackDate As Date
    Friend LastUpdateDate As Date
    Friend adback As Boolean = False

    ''' <summary>
    ''' The real control loads the ad text for this version; the stand-in loads none.
    ''' </summary>
    Friend Sub OnADTextLoaded(ByVal version As String)
    End Sub

End Class
End Namespace
