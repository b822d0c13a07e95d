' Stand-in for the maker's ad control, which can't be had: it loads no ads, so adback stays empty.
' It holds only the members that Window_Main uses.
Public Class UserControlTextAD
    Inherits UserControl
    Public LastadBackDate As Date
    Public LastUpdateDate As Date
    Public adback As String = ""

    Public Sub OnADTextLoaded(ByVal version As String)
    End Sub
End Class
