''' <summary>
''' Covers SellarDocumento's visado path end to end: page removal driven by bookmarks, zip batches,
''' the report placed in front, original-expedient stamps, special stamp types and error handling.
''' Datos supplies a baseline that each test adjusts, and Sellar gives every call its own output
''' file in the per-test folder. Pages are checked through the "PAG n/total" text.
''' </summary>
Public Class VisadoTests
    Inherits Comun

    ''' <summary>
    ''' Baseline data: the same number serves document and stamp, there is no original expedient,
    ''' and the stamp goes in the bottom-right corner with 10-point margins.
    ''' </summary>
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

    Private Llamadas As Integer

    ' Cada llamada escribe su propia salida.
    Private Function Sellar(Entrada As String, ds As clSellado.DatosSellado) As String
        ' The counter names each output salidaN with the input's extension, so repeated calls
        ' never overwrite each other. ErroresDelVisado reads it to find the last output name.
        Llamadas += 1
        Return clSellado.SellarDocumento(Entrada, Ruta("salida" & Llamadas & Path.GetExtension(Entrada)), ds, Etiqueta, Barra, New ComponentAce.Compression.ZipForge.ZipForge, Carpeta)
    End Function

    Private Function ErrorDe(Entrada As String, ds As clSellado.DatosSellado) As String
        ' ThrowsAny accepts any exception type, so only the message text is compared.
        Return Assert.ThrowsAny(Of Exception)(Sub() Sellar(Entrada, ds)).Message
    End Function

    <Fact>
    Public Sub VisadoDeUnPdfQuitaLasPaginasNoSellablesYSellaLasDemas()
        Dim entrada = CrearPdf("uno.pdf", 4, "Memoria|1", "Documentos no sellables|4")

        ' The page under "Documentos no sellables" (page 4) is dropped and three pages remain,
        ' numbered PAG 0001/0003 to 0003/0003 with four zero-padded digits.
        Dim r = Sellar(entrada, Datos("1"))

        Assert.Equal(Ruta("salida1.pdf"), r)
        Dim t = Textos(r)
        Assert.Equal(3, t.Length)
        For n As Integer = 1 To 3
            Assert.Contains("(123/45 X)Tj", t(n - 1))
            Assert.Contains("(15 DICIEMBRE 2026)Tj", t(n - 1))
            Assert.Contains("(PAG 000" & n & "/0003)Tj", t(n - 1))
        Next
    End Sub

    <Fact>
    Public Sub VisadoDeUnZipSellaSusPdfYSigueLaNumeracion()
        Using z = ZipFile.Open(Ruta("lote.zip"), ZipArchiveMode.Create)
            z.CreateEntryFromFile(CrearPdf("a.pdf", 2), "a.pdf")
            z.CreateEntryFromFile(CrearPdf("b.pdf", 4, "Anexos no sellables|4"), "b.pdf")
            z.CreateEntryFromFile(CrearPdf("notas.txt", 1), "notas.txt")
        End Using
        ' Lo que quede de otra vez en la carpeta del zip no se vuelve a sellar
        Directory.CreateDirectory(Ruta("lote"))
        ' A PDF already in the folder the zip is extracted to must not end up in the output zip.
        CrearPdf("lote/viejo.pdf", 1)

        Dim r = Sellar(Ruta("lote.zip"), Datos("1"))

        ' For a zip, the returned path is the first PDF extracted into a folder named after the
        ' zip, not the output zip.
        Assert.Equal(Path.GetFullPath(Ruta("lote/a.pdf")), Path.GetFullPath(r))
        ZipFile.ExtractToDirectory(Ruta("salida1.zip"), Ruta("fuera"))
        ' The output zip holds only the stamped PDFs; notas.txt, although it is PDF content, is
        ' left out.
        Assert.Equal({"a.pdf", "b.pdf"}, Directory.GetFiles(Ruta("fuera")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Dim a = Textos(Ruta("fuera/a.pdf")), b = Textos(Ruta("fuera/b.pdf"))
        Assert.Equal(3, b.Length)
        ' Numbering runs across the whole batch: a has 2 pages and b has 3 after its last page is
        ' removed, so there are 5 in total, and b starts at 0003.
        Assert.Contains("(PAG 0002/0005)Tj", a(1))
        Assert.Contains("(PAG 0003/0005)Tj", b(0))
        Assert.Contains("(PAG 0005/0005)Tj", b(2))
        Assert.Contains("(Contenido b.pdf 1)Tj", b(0))
    End Sub

    <Fact>
    Public Sub InformeUrbanisticoVaDelanteConSuMarcadorYSuCodigo()
        ' A two-page report file with this name is placed in the working folder for the expedient
        ' used in Datos.
        CrearPdf("iu-123-45.pdf", 2)
        Dim ds = Datos("1")
        ds.InformeUrbanistico = clSellado.TiposInformeUrbanistico.POSITIVO

        Dim r = Sellar(CrearPdf("uno.pdf", 3, "Memoria|1", "Planos|3"), ds)

        Dim t = Textos(r)
        ' Two report pages plus three document pages make 5.
        Assert.Equal(5, t.Length)
        Assert.Contains("(Contenido iu-123-45.pdf 2)Tj", t(1))
        Assert.Contains("(Contenido uno.pdf 1)Tj", t(2))
        For n As Integer = 0 To 4
            ' The verification-code text appears only on the two report pages.
            Assert.Equal(n < 2, t(n).Contains("(Código Seguro de verificación: " + clSellado.sCSV + " url:"))
        Next
        Assert.Contains("()Tj", t(1))
        ' Report pages are not counted, so the document pages at indexes 2 to 4 are numbered 0001
        ' to 0003 out of 3.
        Assert.Contains("(PAG 0001/0003)Tj", t(2))
        Assert.Contains("(PAG 0003/0003)Tj", t(4))
        Dim m = SimpleBookmark.GetBookmark(New PdfReader(r))
        ' A new first bookmark points at the report, and the existing bookmarks are shifted by its
        ' two pages (1→3, 3→5).
        Assert.Equal({"INFORME DE VISADO|1", "Memoria|3", "Planos|5"}, m.Select(Function(d) d("Title") + "|" + d("Page").ToString.Split(" ")(0)))

        File.Delete(Ruta("iu-123-45.pdf"))
        ' Once the report file is deleted, the same call fails.
        Assert.StartsWith("Error al abrir el informe de visado", ErrorDe(Ruta("uno.pdf"), ds))
    End Sub

    <Fact>
    Public Sub ConExpedienteOriginalQuitaLasPaginasDeFirmaYLlevaSusDatos()
        Dim ds = Datos("2")
        ds.NumeroExpedienteDocumentoOriginal = "0123-2 ABC"
        ds.NumeroFirmantes = 4
        ds.FechaVisadoOriginal = New DateTime(2025, 3, 2)

        ' With an original expedient and 4 signers, the 5-page input loses its first two pages,
        ' leaving pages 3 to 5.
        Dim t = Textos(Sellar(CrearPdf("uno.pdf", 5), ds))

        Assert.Equal(3, t.Length)
        Assert.Contains("(Contenido uno.pdf 3)Tj", t(0))
        ' The stamp shows the original number as "0123 ABC", without its "-2" part.
        Assert.Contains("(0123 ABC)Tj", t(0))
        Assert.Contains("(Nº 0123 ABC)Tj", t(0))
        Assert.Contains("(02 MARZO 2025)Tj", t(0))
        Assert.Contains("(15 DICIEMBRE 2026)Tj", t(0))

        ds.TipoSello = "7"
        ' With an original expedient, type 7 looks for the stamp resource with a C suffix.
        Assert.Contains("sello_7C No encontrado. 7", ErrorDe(Ruta("uno.pdf"), ds))
    End Sub

    <Fact>
    Public Sub Tipo99CopiaSinSellarYTipo0TieneSuPropioSello()
        Dim entrada = CrearPdf("uno.pdf", 2)

        ' Type 99 produces a byte-for-byte copy of the input.
        Assert.Equal(File.ReadAllBytes(entrada), File.ReadAllBytes(Sellar(entrada, Datos("99"))))

        Dim t = Textos(Sellar(entrada, Datos("0")))
        Assert.Contains("(Nº registro 123/45 X)Tj", t(1))
        ' The type 0 stamp uses its own dd-MM-yyyy / HH:mm h. format.
        Assert.Contains("(Recibido 15-12-2026 / 10:30 h.)Tj", t(1))
        Assert.Contains("(PAG 0002/0002)Tj", t(1))
    End Sub

    <Fact>
    Public Sub ErroresDelVisado()
        Assert.StartsWith("Extensión no válida: .txt", ErrorDe(CrearPdf("uno.txt", 1), Datos("1")))
        Assert.StartsWith("Marcador de páginas no sellables incorrecto", ErrorDe(CrearPdf("marca.pdf", 2, "Documentos no sellables|1"), Datos("1")))
        Assert.StartsWith("sello_7 No encontrado.", ErrorDe(CrearPdf("uno.pdf", 1), Datos("7")))
        ' A 200×200 page is below the size the stamp needs.
        Tamaño = New Rectangle(200, 200)
        Dim chico = CrearPdf("chico.pdf", 1), original = File.ReadAllBytes(chico)
        Assert.StartsWith("El tamaño de la página 1 es demasiado pequeño", ErrorDe(chico, Datos("1")))
        ' A failed call leaves no output file behind.
        Assert.False(File.Exists(Ruta("salida" & Llamadas & ".pdf")))
        ' Con la misma ruta de entrada y salida, el original vuelve a su sitio
        Assert.ThrowsAny(Of Exception)(Sub() clSellado.SellarDocumento(chico, chico, Datos("1"), Etiqueta, Barra, Nothing, Carpeta))
        Assert.Equal(original, File.ReadAllBytes(chico))
    End Sub
End Class
