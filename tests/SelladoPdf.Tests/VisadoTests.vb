Public Class VisadoTests
    Implements IClassFixture(Of Comun)

    Private ReadOnly c As Comun

    Public Sub New(c As Comun)
        Me.c = c
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
    End Sub

    Private Function Datos(Tipo As String) As clSellado.DatosSellado
        Dim ds As New clSellado.DatosSellado
        ds.TipoSello = Tipo
        ds.NumeroExpedienteDocumento = "123/45 X"
        ds.NumeroExpedienteSello = "123/45 X"
        ds.NumeroExpedienteDocumentoOriginal = ""
        ds.FechaVisado = New DateTime(2026, 12, 15, 10, 30, 0)
        ds.FechaRecepcion = ds.FechaVisado
        ds.Esquina = clSellado.Esquinas.INFERIOR_DERECHA
        ds.MargenX = 10
        ds.MargenY = 10
        Return ds
    End Function

    <Fact>
    Public Sub VisadoDeUnPdfQuitaLasPaginasNoSellablesYSellaLasDemas()
        Dim entrada = c.CrearPdf("uno.pdf", 4, "Memoria|1", "Documentos no sellables|4")
        Dim salida = c.Ruta("uno-sellado.pdf")

        Dim r = clSellado.SellarDocumento(entrada, salida, Datos("1"), c.Etiqueta, c.Barra, Nothing, c.Carpeta)

        Assert.Equal(salida, r)
        Dim t = Comun.Textos(salida)
        Assert.Equal(3, t.Length)
        For n As Integer = 1 To 3
            Assert.Contains("(123/45 X)Tj", t(n - 1))
            Assert.Contains("(15 DICIEMBRE 2026)Tj", t(n - 1))
            Assert.Contains("(PAG 000" & n & "/0003)Tj", t(n - 1))
        Next
    End Sub
End Class
