' Ejemplo de uso de SelladoPdf desde la linea de ordenes: un verbo por cada sello, llamando a
' clSellado como lo hace el programa de Windows Forms, con su Label y su ProgressBar.
Module Ejemplo
    Private Const Uso As String = "Uso: Ejemplo visado ENTRADA SALIDA TIPO EXPEDIENTE [INFORME [ORIGINAL FIRMANTES]] | registro ENTRADA SALIDA SELLO.png NUMERO [FIRMANTE ...] | factura ENTRADA SALIDA CODIGO VBADMINISTRATIVO FIRMADOPOR | compulsa ENTRADA SALIDA SELLO.png NUMERO FIRMANTE CARGO CERTID"

    Function Main(args As String()) As Integer
        ' Minimum argument count for each verb, counting the verb itself: for example "factura"
        ' needs 6 (verb, input, output, code, administrative approval, signer).
        Dim Minimos As New Dictionary(Of String, Integer) From {{"visado", 5}, {"registro", 5}, {"factura", 6}, {"compulsa", 8}}
        ' OrElse short-circuits, so an unknown verb never reaches the dictionary lookup, which
        ' would throw; bad usage exits with 1.
        If args.Length = 0 OrElse Not Minimos.ContainsKey(args(0)) OrElse args.Length < Minimos(args(0)) Then
            Console.WriteLine(Uso)
            Return 1
        End If
        ' Sets es-ES on this thread so that the CInt conversions and the date formatting below
        ' follow Spanish conventions.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
        ' The Label and ProgressBar are not placed on any form; they exist only because the
        ' clSellado methods take them.
        Dim Etiqueta As New Label
        Dim Barra As New ProgressBar
        ' Full paths resolve relative arguments against the current directory, so
        ' GetDirectoryName(Entrada) yields a real folder.
        Dim Entrada As String = Path.GetFullPath(args(1))
        Dim Salida As String = Path.GetFullPath(args(2))
        Try
            Select Case args(0)
                Case "visado"
                    Dim ds As New clSellado.DatosSellado
                    ds.TipoSello = args(3)
                    ds.NumeroExpedienteDocumento = args(4)
                    ds.NumeroExpedienteSello = args(4)
                    ' Missing optional arguments default to 0 or an empty string; non-numeric text
                    ' makes CInt throw, which ends in exit code 2.
                    ds.InformeUrbanistico = If(args.Length > 5, CInt(args(5)), 0)
                    ds.NumeroExpedienteDocumentoOriginal = If(args.Length > 6, args(6), "")
                    ds.NumeroFirmantes = If(args.Length > 7, CInt(args(7)), 0)
                    ds.FechaVisado = Now
                    ds.FechaVisadoOriginal = Now
                    ds.FechaRecepcion = Now
                    ds.Esquina = clSellado.Esquinas.INFERIOR_DERECHA
                    ds.MargenX = 10
                    ds.MargenY = 10
                    ' Only this verb replaces Salida with the returned path, so the path printed
                    ' afterwards can differ from the one requested.
                    Salida = clSellado.SellarDocumento(Entrada, Salida, ds, Etiqueta, Barra, New ComponentAce.Compression.ZipForge.ZipForge, Path.GetDirectoryName(Entrada))
                Case "registro"
                    Dim Firmantes As String() = args.Skip(5).ToArray
                    ' With no signers, the legal note and the signed-date text are passed as empty
                    ' strings.
                    Dim ConFirma As Boolean = Firmantes.Length > 0
                    clSellado.SellaRegistro(Entrada, Salida, File.ReadAllBytes(Path.GetFullPath(args(3))), Now, args(4), Nothing, "", 10, 20, clSellado.Esquinas.SUPERIOR_IZQUIERDA,
                                            If(ConFirma, clSellado.PieNotaLegal, ""), If(ConFirma, "Firmado el " + Now.ToString("dd/MM/yyyy HH:mm"), ""), Firmantes, clSellado.Direccioncoas)
                Case "factura"
                    clSellado.SellaFacturaRecibida(Entrada, Salida, args(4), Now, args(5), Now, args(3), clSellado.PieNotaLegal, clSellado.Direccioncoas)
                Case "compulsa"
                    clSellado.SellaCompulsa(Entrada, Salida, File.ReadAllBytes(Path.GetFullPath(args(3))), Now, CInt(args(4)), clSellado.Esquinas.SUPERIOR_IZQUIERDA, Environment.UserName, "", args(5), args(6), args(7))
            End Select
            Console.WriteLine(Salida)
            Return 0
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return 2
        End Try
    End Function
End Module
