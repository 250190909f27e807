''' <summary>
''' Checks the register, received-invoice and certified-copy stamps by reading back the text
''' operators and document info that clSellado writes. Each test builds its input with CrearPdf in
''' the temporary folder set up by Comun and uses one fixed timestamp.
''' </summary>
Public Class OtrosSellosTests
    Inherits Comun

    ''' <summary>
    ''' One timestamp serves all the tests, and its parts appear in several formats: long date,
    ''' dd/MM/yyyy HH:mm, and yyyy-MM-dd HH:mm:ss in metadata.
    ''' </summary>
    Private ReadOnly Fecha As New DateTime(2026, 12, 15, 9, 5, 0)

    <Fact>
    Public Sub RegistroSellaCadaPaginaConSuNumero()
        Dim salida = Ruta("registro.pdf")

        ' Without signers or a footer, each page still gets the number, the long date and a
        ' "Página n de total" counter.
        clSellado.SellaRegistro(CrearPdf("uno.pdf", 2), salida, Convert.FromBase64String(Sello), Fecha, "2026/77", Nothing, "", 10, 10, clSellado.Esquinas.SUPERIOR_IZQUIERDA)

        Dim t = Textos(salida)
        For n As Integer = 1 To 2
            Assert.Contains("(Nº: 2026/77)Tj", t(n - 1))
            Assert.Contains("(15 DICIEMBRE 2026)Tj", t(n - 1))
            Assert.Contains("(Página " & n & " de 2)Tj", t(n - 1))
        Next
        Assert.Equal("Registro Nº: 2026/77", Info(salida)("Title"))
    End Sub

    <Fact>
    Public Sub RegistroConOriginalFirmantesYCodigoSeguro()
        Dim salida = Ruta("registro.pdf")

        ' The original date and number add a "Modifica a" line. Each signer is given as
        ' "name|post|code" and appears as three separate texts, and the last argument is the
        ' verification code.
        clSellado.SellaRegistro(CrearPdf("uno.pdf", 1), salida, Convert.FromBase64String(Sello), Fecha, "2026/78", New DateTime(2025, 3, 2), "2025/1", 10, 10, clSellado.Esquinas.INFERIOR_DERECHA,
                                clSellado.PieNotaLegal, "Firmado el 15/12/2026", {"Ana Pérez|Secretaria|C-1", "Luis Gil|Decano|C-2"}, clSellado.Direccioncoas, "ABC123")

        Dim t = Textos(salida)(0)
        ' The parentheses are escaped with backslashes because they sit inside a PDF string
        ' literal.
        Assert.Contains("(\(Modifica a Nº 2025/1 Fecha: 02/03/2025\))Tj", t)
        Assert.Contains("(" + clSellado.PieNotaLegal + ")Tj", t)
        Assert.Contains("(Firmado el 15/12/2026)Tj", t)
        Assert.Contains("(Luis Gil)Tj", t)
        Assert.Contains("(Decano)Tj", t)
        Assert.Contains("(C-2)Tj", t)
        Assert.Contains("(" + clSellado.Direccioncoas + ")Tj", t)
        Assert.Contains("(Código Seguro de Verificación: ABC123 url:", t)
    End Sub

    <Fact>
    Public Sub FacturaRecibidaAunConPermisosRestringidos()
        ' An owner password makes CrearPdf encrypt the input with printing as the only permission,
        ' so stamping must still work on a restricted file.
        ClavePropietario = "dueño"
        Dim salida = Ruta("factura.pdf")

        clSellado.SellaFacturaRecibida(CrearPdf("fra.pdf", 2), salida, "Ana Pérez", Fecha, "Luis Gil", Fecha, "FR-2026-9", clSellado.PieNotaLegal, clSellado.Direccioncoas)

        For Each t In Textos(salida)
            Assert.Contains("(Factura Registrada en el COEX con el Nº:)Tj", t)
            Assert.Contains("(FR-2026-9)Tj", t)
            Assert.Contains("(Vº Bº Administrativo:)Tj", t)
            Assert.Contains("(Ana Pérez)Tj", t)
            Assert.Contains("(Firmado Por:)Tj", t)
            ' Both dates in the invoice stamp use the dd/MM/yyyy HH:mm format.
            Assert.Contains("(15/12/2026 09:05)Tj", t)
        Next
        Assert.Equal("Fra. Recibida FR-2026-9", Info(salida)("Title"))
    End Sub

    <Fact>
    Public Sub CompulsaLlevaMarcaDeAguaYSusMetadatos()
        Dim salida = Ruta("compulsa.pdf")

        clSellado.SellaCompulsa(CrearPdf("uno.pdf", 2), salida, Convert.FromBase64String(Sello), Fecha, 12, clSellado.Esquinas.SUPERIOR_IZQUIERDA, "usuario1", "4321", "Ana Pérez", "Secretaria", "C-1")

        For Each t In Textos(salida)
            Assert.Contains("(COMPULSA)Tj", t)
            Assert.Contains("(15/12/2026)Tj", t)
            Assert.Contains("(Ana Pérez)Tj", t)
        Next
        Dim i = Info(salida)
        Assert.Equal("Compulsa COEX 12", i("Title"))
        Assert.Equal("12", i("COMPULSA.IDCOMPULSA"))
        Assert.Equal("4321", i("COMPULSA.COLEGIADO"))
        Assert.Equal("usuario1", i("COMPULSA.USUARIO"))
        ' The compulsa metadata stores its date as yyyy-MM-dd HH:mm:ss.
        Assert.Equal("2026-12-15 09:05:00", i("COMPULSA.FECHACOMPULSA"))
        ' The IP depends on the machine, so only its presence is checked.
        Assert.NotEmpty(i("COMPULSA.IP"))
        Assert.Equal(My.Computer.Name, i("COMPULSA.NOMBREEQUIPO"))
    End Sub
End Class
