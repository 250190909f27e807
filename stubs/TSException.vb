' Stand-in for PKICOAS.TSException, from the college's PKICOAS library, which is not published.
' Only the constructor that clSellado calls: an Exception that keeps its code.
Namespace PKICOAS
    Public Class TSException
        Inherits Exception

        Public ReadOnly Codigo As String

        Public Sub New(mensaje As String, codigo As String, inner As Exception)
            MyBase.New(mensaje, inner)
            Me.Codigo = codigo
        End Sub
    End Class
End Namespace
