' Stamps PDF documents with visa, registry, received-invoice and certified-copy marks using
' iTextSharp, drawing an image plus rotated or horizontal text on every page through a PdfStamper
' over-content layer. SellarDocumento is the entry point for visas: a PDF goes straight to
' Selladopdf, while a ZIP is extracted, each of its PDFs is stamped in sorted order with a shared
' running page number, and the PDFs are packed into a new ZIP. Before stamping, Selladopdf may
' rebuild the PDF through temporary copies, dropping leading pages for an original record and
' pages from a bookmark marker onward, and inserting a report PDF in front.
' BuscaPaginasNoSellables and AumentaPaginasBookmark walk the bookmark tree returned by
' SimpleBookmark and rewrite its "Page" strings. The shared sCSV code is generated once from a
' cryptographic random source and then reused by later visa stamps in the process.
Imports System.Collections.Generic
Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Windows.Forms.Label
Imports System.Windows.Forms.ProgressBar
Imports System.Windows.Forms.Application
Imports System.Threading.Thread
Imports System.Math
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports PKICOAS
Imports ComponentAce.Compression.ZipForge
Imports ComponentAce.Compression.Archiver

''' <summary>
''' Every method is Shared and works on file paths or bytes handed in. The only state kept between
''' calls is the public sCSV string and the Static random generator inside RandomString.
''' </summary>
Public Class clSellado

#Region "Constantes y enumeraciones"
    ''' <summary>
    ''' Printed centred in italics at height 70 in the certified-copy footer by SellaCompulsa.
    ''' SellaRegistro and SellaFacturaRecibida take their legal text as a parameter instead.
    ''' </summary>
    Public Const PieNotaLegal As String = "Este documento incorpora firma electrónica conforme a la Ley 59/2003, de 19 de diciembre, de firma electrónica."
    ''' <summary>
    ''' Printed centred at height 6, the lowest footer line, by SellaCompulsa. The other footer
    ''' methods receive the same kind of text as a parameter.
    ''' </summary>
    Public Const Direccioncoas As String = "COEX. Calle Ejemplo, 1  -  00000 Ciudad Ejemplo  -  Tel 900 000 000 Fax 900 000 001    www.coex.example"
    Private Const Factor As Double = 2.834646


    'Enumeración Tipos de informe Urbanistico
    Public Enum TiposInformeUrbanistico
        ''' <summary>
        ''' The code only tells SIN_INFORME apart from the rest. Any other value makes Selladopdf
        ''' load the report PDF, copy it in front and add the verification line, and INFORMATIVO,
        ''' POSITIVO and NEGATIVO are handled the same way.
        ''' </summary>
        SIN_INFORME = 0
        INFORMATIVO = 1
        POSITIVO = 2
        NEGATIVO = 3
    End Enum

    'Enumeración de esquinas
    Public Enum Esquinas
        ''' <summary>
        ''' No explicit values, so these are 0 to 3 in order. DatosSellado.Esquina holds the same
        ''' numbers as an Integer and is passed where an Esquinas is expected.
        ''' </summary>
        INFERIOR_IZQUIERDA
        INFERIOR_DERECHA
        SUPERIOR_IZQUIERDA
        SUPERIOR_DERECHA
    End Enum
#End Region

#Region "Estructuras"
    ''' <summary>
    ''' Passed by value to Selladopdf, so the fields it rewrites there (NumeroExpedienteDocumento,
    ''' NumeroExpedienteSello) change only that call's copy and never the caller's structure.
    ''' </summary>
    Public Structure DatosSellado
        Dim FicheroSello As String
        ''' <summary>
        ''' Drives most of the visa layout. "99" means copy without stamping, a Val of 0 selects the
        ''' red type-0 layout, Int(Val) of 1 gives blue and anything else green. The value also
        ''' names the image resource, with dots turned into underscores.
        ''' </summary>
        Dim TipoSello As String
        Dim TipoSelloOriginal As String
        Dim HashFicheroSello As String
        Dim NumeroControl As String
        Dim NumeroExpedienteSello As String
        Dim FechaVisado As DateTime
        Dim FechaVisadoOriginal As DateTime
        Dim FechaRecepcion As DateTime
        Dim CodCer As String 'identificador del certificado con el que firma el usuario el sello
        Dim idDocumento As String
        Dim TipoDocumento As String
        Dim TipoDocumentoOriginal As String
        Dim NumeroExpedienteDocumento As String
        ''' <summary>
        ''' A non-empty value switches Selladopdf into original-record mode: leading pages are
        ''' dropped, the "C" image variant is used, and the original date and number are printed. It
        ''' must contain a space, because its second space-separated token is read.
        ''' </summary>
        Dim NumeroExpedienteDocumentoOriginal As String
        Dim DescripcionProyecto As String
        Dim NRAutores As String
        Dim NRUrl As String
        Dim ServidorTiempo As String
        Dim Login As String
        Dim EtiquetasPDF As ArrayList
        Dim FechaCreacionPdf As DateTime
        Dim AtributosFicheroFirmado As String()
        ''' <summary>
        ''' Selladopdf multiplies this by 0.35278 to place the mark, so 10 gives about 3.53. The
        ''' page-size check, however, uses the unscaled value.
        ''' </summary>
        Dim MargenX As Double 'En mm
        Dim MargenY As Double 'En mm
        Dim Esquina As Integer
        Dim Ancho As Double 'En mm
        Dim Alto As Double 'En mm
        Dim InformeUrbanistico As clSellado.TiposInformeUrbanistico
        Public posy1 As Double
        Public xa4 As Double
        Public ya4 As Double
        Public posx1 As Double
        Public posx2 As Double
        Public posy2 As Double
        ''' <summary>
        ''' Sets how many leading pages are dropped in original-record mode: Max(1, Int((n - 1) / 3)
        ''' + 1). So 1 to 3 signers drop 1 page, 4 to 6 drop 2, 7 drops 3, and 0 still drops 1
        ''' because Int(-1/3) is -1.
        ''' </summary>
        Public NumeroFirmantes As Integer
        Public TextoArriba As String
    End Structure
#End Region

#Region "Variables y objetos privados"
    Private Shared PB_progreso As ProgressBar
#End Region

#Region "Variables de uso publico"
    ''' <summary>
    ''' Filled with 12 random characters the first time a report page is stamped. It is then reused
    ''' by every later visa in the process until a caller clears it; SellaRegistro prints its own
    ''' parameter instead.
    ''' </summary>
    Public Shared sCSV As String = "" 'Codigo seguro de verificacion que se añade a los informes urbanisticos
#End Region

#Region "Funciones y metodos publicos"


    'Función para sellar los documentos
    Public Shared Function SellarDocumento(FicheroASellar As String, FicheroSellado As String, ds As DatosSellado, EtiquetaEstado As Label, BarraProgreso As ProgressBar,
                                           zFichero As ZipForge, RutaTmp As String, Optional IncluirNoSellables As Boolean = False) As String
        ' Any failure, including an unsupported extension, is rethrown as a new exception whose
        ' message appends the original stack trace, with the original kept as InnerException.
        Try
            ' The extension is compared lower-cased, so ".ZIP" and ".Pdf" are accepted as well.
            Select Case IO.Path.GetExtension(FicheroASellar).ToLower
                Case ".zip"

                    'Los pdf no sellables estaban metidos en los zip, ahora son la primera pagina de los propios pdf
                    Dim PaginaInicial As Integer = 0
                    'Descomprimimos el zip
                    Dim Ruta As String = IO.Path.GetDirectoryName(FicheroASellar) + "\" + IO.Path.GetFileNameWithoutExtension(FicheroASellar)
                    ' The ZIP is extracted into a folder beside it, named after it without the
                    ' extension: C:\a\lote.zip goes to C:\a\lote. DescomprimeZIP deletes that
                    ' folder first if it exists.
                    DescomprimeZIP(FicheroASellar, Ruta, zFichero, EtiquetaEstado)

                    ' Only PDFs are picked up, so any other file in the archive is left out of the
                    ' new ZIP.
                    Dim Ficheros As String() = IO.Directory.GetFiles(Ruta, "*.pdf")
                    ' The sort fixes the stamping order, which decides the running page numbers.
                    ' It also decides which file is Ficheros(0), the target of the report bookmark
                    ' in every file of the bundle.
                    Array.Sort(Ficheros)

                    Dim FicheroARevisar As String
                    Dim TotalPaginas As Integer
                    ' The total in "PAG n/total" counts the pages kept in all the files: those
                    ' before the "no sellables" marker, less those skipped for an original record.
                    For Each Fichero As String In Ficheros
                        ' Each file is opened here only to count the pages that will be stamped.
                        ' The marker search edits a bookmark list that is discarded afterwards.
                        Dim Lector As New Pdf.PdfReader(Fichero)
                        Dim PaginaSinSello As Integer
                        TotalPaginas += If(BuscaPaginasNoSellables(Pdf.SimpleBookmark.GetBookmark(Lector), PaginaSinSello, 0), PaginaSinSello - 1, Lector.NumberOfPages)
                        If ds.NumeroExpedienteDocumentoOriginal <> "" Then TotalPaginas -= Math.Max(1, Int((ds.NumeroFirmantes - 1) / 3) + 1)
                        Lector.Close()
                    Next
                    ' Files are stamped one after another because PaginaInicial is passed by
                    ' reference and grows by each file's page count, so the numbering continues.
                    ' With a 2-page report and 10 kept pages in the first file, PaginaInicial
                    ' becomes 12, and page 1 of the second file shows 13 - 2, that is PAG 0011.
                    For i As Integer = 0 To Ficheros.Length - 1
                        ' Each PDF is overwritten in place, since source and target are the same
                        ' path. Each one receives the fixed bundle total and the name of the first
                        ' file.
                        FicheroARevisar = Ficheros(i)
                        'Sellamos el pdf con su sello correspondiente

                        Selladopdf(FicheroARevisar, FicheroARevisar, ds, EtiquetaEstado, BarraProgreso, ds.Esquina, ds.InformeUrbanistico, RutaTmp, PaginaInicial, TotalPaginas, IO.Path.GetFileName(Ficheros(0)))

                    Next

                    'Se añaden los ficheros al zip
                    GeneraZIP(FicheroSellado, Ficheros, zFichero, EtiquetaEstado)

                    ' For a ZIP, the value returned is the path of the first stamped PDF in the
                    ' extraction folder. It is not the new ZIP, whose path the caller supplied.
                    FicheroSellado = Ficheros(0)

                Case ".pdf"


                    ' A single PDF starts at page 0 and passes no total, so Selladopdf uses its
                    ' own kept page count as the total in "PAG n/total".
                    Selladopdf(FicheroASellar, FicheroSellado, ds, EtiquetaEstado, BarraProgreso, ds.Esquina, ds.InformeUrbanistico, RutaTmp, 0)

                Case Else
                    ' Caught just below and wrapped again, so the caller sees this message
                    ' followed by a stack trace.
                    Throw New Exception("Extensión no válida: " + IO.Path.GetExtension(FicheroASellar))
            End Select

            Return FicheroSellado

        Catch ex As Exception
            Throw New Exception(ex.Message + vbCrLf + ex.StackTrace, ex)

        End Try
    End Function


    'Función para descomprimir un zip en una ruta
    Private Shared Sub DescomprimeZIP(Ficherozip As String, RutaDestino As String, Optional zFichero As ZipForge = Nothing, Optional Etiqueta As Label = Nothing)
        Try
            Dim FicheroDescomprimido As ArchiveItem
            ' A ZipForge is created when the caller passes none. When one is passed, it is reused
            ' and its FileName and BaseDir are overwritten.
            If IsNothing(zFichero) Then
                zFichero = New ZipForge
            End If

            'Abrimos el zip
            zFichero.FileName = Ficherozip
            ' The archive is opened before the destination folder is touched, so a missing or
            ' unreadable archive fails before anything is deleted.
            zFichero.OpenArchive()

            'Si existe la ruta de destino la eliminamos
            While True
                Try
                    ' The deletion is recursive. While it fails, the user is asked whether to
                    ' retry: Yes loops again, and No raises a TSException carrying the
                    ' user-cancelled code, which the outer Catch rewraps as a plain Exception.
                    If IO.Directory.Exists(RutaDestino) Then
                        IO.Directory.Delete(RutaDestino, True)
                    End If

                    Exit While
                Catch ex As Exception
                    If MsgBox("Atención, el directorio " + RutaDestino + " está en uso. Si desea reintentar, cierre la aplicación que lo tiene abierto primero. ¿Desea reintentar?)", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton1, "¡Atención") = MsgBoxResult.Yes Then

                    Else
                        Throw New TSException("El directorio " + RutaDestino + " está en uso", "PROCESO_CANCELADO.CANCELADO_POR_USUARIO", Nothing)
                    End If
                End Try
            End While

            'Creamos la ruta de destino
            IO.Directory.CreateDirectory(RutaDestino)

            'Descomprimimos el zip
            zFichero.BaseDir = RutaDestino
            ' FindFirst and FindNext fill this ArchiveItem in place. The loop therefore runs once
            ' per entry matching "*.*" and extracts each entry by its stored name under BaseDir.
            FicheroDescomprimido = New ArchiveItem

            If zFichero.FindFirst("*.*", FicheroDescomprimido) Then

                Do
                    If Not IsNothing(Etiqueta) Then
                        Etiqueta.Text = "Extrayendo fichero & " & IO.Path.GetFileName(FicheroDescomprimido.FileName) & " ..."
                        Etiqueta.Refresh()
                    End If
                    zFichero.ExtractFiles(FicheroDescomprimido.FileName)
                Loop While zFichero.FindNext(FicheroDescomprimido)
            End If

            zFichero.CloseArchive()
        Catch ex As Exception
            ' The archive is closed on failure as well. The exception is rewrapped with its
            ' message only, without the stack trace the other methods append.
            zFichero.CloseArchive()
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    'Funcion que comprime ficheros en un ZIP
    Private Shared Sub GeneraZIP(Ficherozip As String, FicherosAComprimir As String(), Optional zFichero As ZipForge = Nothing, Optional Etiqueta As Label = Nothing)
        Try
            If IsNothing(zFichero) Then
                zFichero = New ZipForge
            End If


            'Eliminamos el fichero comprimido
            While True
                Try
                    ' An existing ZIP at the target path is deleted first, with the same retry
                    ' prompt, so the archive is built from scratch rather than appended to.
                    If IO.File.Exists(Ficherozip) Then
                        IO.File.Delete(Ficherozip)
                    End If
                    Exit While
                Catch ex As Exception
                    If MsgBox("Atención, el fichero " + Ficherozip + " está en uso. Si desea reintentar, cierre la aplicación que lo tiene abierto primero. ¿Desea reintentar?)", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton1, "¡Atención") = MsgBoxResult.Yes Then
                    Else
                        Throw New TSException("El fichero " + Ficherozip + " está en uso", "PROCESO_CANCELADO.CANCELADO_POR_USUARIO", Nothing)
                    End If
                End Try
            End While


            'Abrimos el ZIP
            zFichero.FileName = Ficherozip
            ' FileMode.Create starts a new, empty archive at FileName.
            zFichero.OpenArchive(FileMode.Create)

            For i As Integer = 0 To FicherosAComprimir.Length - 1

                If Not IsNothing(Etiqueta) Then
                    Etiqueta.Text = "Comprimiendo fichero & " & IO.Path.GetFileName(FicherosAComprimir(i)) & " ..."
                    Etiqueta.Refresh()
                End If

                'Añadimos los nuevos pdf y los marcadores
                zFichero.BaseDir = IO.Path.GetDirectoryName(FicherosAComprimir(i))
                ' BaseDir is set to each file's own folder before it is added, so the path stored
                ' in the archive is relative to that folder.
                zFichero.AddFiles(FicherosAComprimir(i))
            Next

            ' Closing writes the archive. On failure it is not closed here, and the exception is
            ' wrapped with its stack trace.
            zFichero.CloseArchive()

        Catch ex As Exception
            Throw New Exception(ex.Message + vbCrLf + ex.StackTrace, ex)
        End Try

    End Sub

    'Funcion para generar un codigo seguro de verificacion aleatorio
    Private Shared Function RandomString(ByVal minCharacters As Integer, ByVal maxCharacters As Integer) As String

        ' 34 symbols: the letters without O and the digits without 0, so no generated code
        ' contains O or 0.
        Dim alphabet As String = "ABCDEFGHIJKLMNPQRSTUVWXYZ123456789"
        ' Static keeps one generator for the life of the process, shared by every call.
        Static generador As New System.Security.Cryptography.RNGCryptoServiceProvider
        ' The length is drawn from minCharacters up to, but not including, maxCharacters. When
        ' both are equal, as in every call here with 12 and 12, SiguienteAleatorio returns the
        ' minimum, so the code is always 12 characters long.
        Dim numberOfCharacters As Integer = SiguienteAleatorio(generador, minCharacters, maxCharacters)
        Dim resultado As New StringBuilder

        For i As Integer = 1 To numberOfCharacters

            ' The index runs from 0 to 33 because the upper bound is exclusive, so every symbol
            ' can be chosen.
            Dim randomCharacter As Integer = SiguienteAleatorio(generador, 0, alphabet.Length)

            resultado.Append(alphabet.Substring(randomCharacter, 1))
        Next
        Return resultado.ToString
    End Function

    'Devuelve un entero aleatorio criptograficamente seguro entre minimo (incluido) y maximo (excluido)
    Private Shared Function SiguienteAleatorio(generador As System.Security.Cryptography.RNGCryptoServiceProvider, minimo As Integer, maximo As Integer) As Integer
        ' An empty or inverted range returns minimo without drawing any bytes.
        If maximo <= minimo Then Return minimo
        Dim rango As UInteger = CUInt(maximo - minimo)
        ' Rejection sampling: limite is the largest multiple of rango that fits in 32 bits, and
        ' draws at or above it are retried, so every remainder is equally likely. With rango 34,
        ' MaxValue mod 34 is 17 and limite is 4294967278, so only the top 18 of the 2^32 values
        ' are rejected.
        Dim limite As UInteger = UInteger.MaxValue - (UInteger.MaxValue Mod rango)
        Dim bytes(3) As Byte
        Dim valor As UInteger
        Do
            generador.GetBytes(bytes)
            valor = BitConverter.ToUInt32(bytes, 0)
        Loop While valor >= limite
        ' valor Mod rango is below rango, so the result lies between minimo and maximo - 1.
        Return minimo + CInt(valor Mod rango)
    End Function

    'Para sellar un PDF con un sello
    Public Shared Sub Selladopdf(FicheroASellar As String, FicheroSellado As String, ds As DatosSellado, EtiquetaEstado As Label, BarraProgreso As ProgressBar,
                                 Esquina As clSellado.Esquinas, InformeUrbanistico As clSellado.TiposInformeUrbanistico, RutaTmp As String, Optional ByRef PaginaInicial As Integer = 0, Optional TotalPaginas As Integer = 0,
                                 Optional NombrePrimerFicheroMultiPdf As String = "")

        ' These are declared outside the Try so the Catch can close whatever was opened.
        ' MismoFichero records whether the source was moved aside.
        Dim pdfReader As Pdf.PdfReader = Nothing, pdfReaderIU As Pdf.PdfReader = Nothing, Salida As FileStream = Nothing, MismoFichero As Boolean
        Try
            Dim TotalPaginasFicherosCompulsados As Integer

            'Si el fichero a sellar es el mismo que el sellado, renombramos el fichero a sellar para poder trabajar con el
            EtiquetaEstado.Text = "Buscando páginas no sellables..."
            EtiquetaEstado.Refresh()
            ' When source and target are the same path, the source is renamed to path +
            ' ".tspdf.tmp.pdf". The stamped output can then be created at the original path while
            ' the renamed file is still being read.
            MismoFichero = (FicheroASellar = FicheroSellado)
            If MismoFichero Then
                FicheroASellar = FicheroASellar + ".tspdf.tmp.pdf"
                IO.File.Move(FicheroSellado, FicheroASellar)
            End If


            ' TipoSello "99" skips all stamping and only copies the file, in the Else branch at
            ' the end of the method.
            If ds.TipoSello <> "99" Then    'Si no es comunicacion informal o compulsa

                pdfReader = New Pdf.PdfReader(FicheroASellar) 'Abrimos el pdf original
                pdfReaderIU = Nothing 'Variable para coger el PDF con el informe urbanistico

                Dim TotalPaginasIU As Integer

                ' Cogemos el marcador
                Dim OriginalBookmark As IList(Of INullValueDictionary(Of String, Object)) = Pdf.SimpleBookmark.GetBookmark(pdfReader)

                ' Set to True when a "no sellables" or urgent-request bookmark marks the page
                ' where the dropped trailing pages begin.
                Dim ExisteCI As Boolean


                'Carga del CI y creación de un nuevo ficheroASellar
                If ds.NumeroExpedienteDocumentoOriginal <> "" Then

                    ' The number of leading pages dropped for an original record. The new document
                    ' takes the size of the first page that is kept.
                    TotalPaginasFicherosCompulsados = Math.Max(1, Int((ds.NumeroFirmantes - 1) / 3) + 1)

                    Dim doc As New iTextSharp.text.Document(pdfReader.GetPageSizeWithRotation(1 + TotalPaginasFicherosCompulsados))
                    ' The kept pages go to a temporary copy named target + ".tmpci.pdf". Closing
                    ' doc writes it, and the reader is then reopened on it so the remaining steps
                    ' see the trimmed file.
                    Dim w As New Pdf.PdfCopy(doc, New FileStream(FicheroSellado + ".tmpci.pdf", FileMode.Create))
                    doc.Open()

                    Dim data As Pdf.PdfImportedPage
                    Dim i As Integer
                    For i = 1 + TotalPaginasFicherosCompulsados To pdfReader.NumberOfPages
                        data = w.GetImportedPage(pdfReader, i)
                        w.AddPage(data)
                    Next

                    'Importamos los marcadores del PDF original al nuevo pdf temporal
                    If Not OriginalBookmark Is Nothing Then

                        Dim Mydic As New NullValueDictionary(Of String, Object)
                        Dim dic As New NullValueDictionary(Of String, Object)
                        Dim ExportDic As New List(Of INullValueDictionary(Of String, Object))
                        ' Each top-level entry is copied key by key into a new dictionary, so only
                        ' the new list carries the renumbered pages.
                        For Each Mydic In OriginalBookmark
                            dic = New NullValueDictionary(Of String, Object)
                            For Each k In Mydic
                                If k.Key.ToLower = "page" Then
                                    ' Page values are "number fit-type". Each top-level page
                                    ' number drops by the pages skipped and only the first two
                                    ' tokens are kept, so with one page skipped "5 Fit" becomes
                                    ' "4 Fit". Entries under Kids are copied unchanged.
                                    Dim numero As Integer = Integer.Parse(k.Value.ToString.Split(" ")(0)) - TotalPaginasFicherosCompulsados
                                    dic.Add(k.Key, numero.ToString + " " + k.Value.ToString.Split(" ")(1))
                                Else
                                    dic.Add(k.Key, k.Value)
                                End If
                            Next
                            ExportDic.Add(dic)
                        Next
                        ' Outlines is set before doc.Close, so PdfCopy writes the renumbered
                        ' bookmarks into the temporary file.
                        w.Outlines = ExportDic
                    End If


                    EtiquetaEstado.Text = "Guardando fichero temporal..."
                    EtiquetaEstado.Refresh()

                    doc.Close()

                    ' The first reader is closed here and replaced, so from now on pdfReader
                    ' refers to the trimmed copy.
                    pdfReader.Close()

                    'Ahora el pdf original es el temporal con el CI
                    pdfReader = New Pdf.PdfReader(FicheroSellado + ".tmpci.pdf")
                End If

                'Carga del informe urbanistico y sello
                If InformeUrbanistico <> TiposInformeUrbanistico.SIN_INFORME Then

                    'Cargamos el fichero del Informe Urbanistico
                    Dim FicheroIU As String
                    ' The report PDF must already exist in RutaTmp. Its name comes from the first
                    ' space-separated token of NumeroExpedienteDocumento with slashes turned into
                    ' hyphens: "45/7 B" gives iu-45-7.pdf.
                    FicheroIU = RutaTmp + "\iu-" + ds.NumeroExpedienteDocumento.Split(" ")(0).Replace("/", "-") + ".pdf"

                    Try
                        ' Any failure opening the report is replaced by a message asking the user
                        ' to regenerate it; the original error is not kept as the inner exception.
                        pdfReaderIU = New Pdf.PdfReader(FicheroIU) 'Se carga el PDF del informe urbanistico
                    Catch ex As Exception
                        Throw New Exception("Error al abrir el informe de visado. Generelo de nuevo y vuelva a intentarlo.")
                    End Try

                    TotalPaginasIU = pdfReaderIU.NumberOfPages

                Else
                    TotalPaginasIU = 0
                End If

                ' Buscamos las paginas no sellables
                OriginalBookmark = Pdf.SimpleBookmark.GetBookmark(pdfReader)
                Dim PaginaSinSello As Integer
                ' Bookmarks move by the report pages only where they are copied in front.
                ExisteCI = BuscaPaginasNoSellables(OriginalBookmark, PaginaSinSello, If(PaginaInicial = 0, TotalPaginasIU, 0))

                ' VB evaluates And before Or. The marker is rejected when it points at page 1,
                ' which would leave nothing to keep, or when it points past the last page. When no
                ' marker was matched, PaginaSinSello stays 0 and the check passes; a marker on
                ' page 6 of 10 keeps pages 1 to 5.
                If ExisteCI And Not PaginaSinSello >= 2 Or PaginaSinSello > pdfReader.NumberOfPages Then
                    Throw New Exception("Marcador de páginas no sellables incorrecto")
                Else
                    Dim PaginaFinal As Integer
                    Dim TotalPaginasIUyD As Integer
                    ' The file is rebuilt only when pages must be dropped or a report inserted;
                    ' otherwise the current reader is stamped as it is.
                    If ExisteCI Or InformeUrbanistico <> TiposInformeUrbanistico.SIN_INFORME Then
                        ' The rebuilt document takes the size of the current first page.
                        Dim documento As New Document(pdfReader.GetPageSizeWithRotation(1))

                        If ExisteCI Then
                            EtiquetaEstado.Text = "Eliminando páginas no sellables..."
                            EtiquetaEstado.Refresh()
                            'Copiamos las primeras paginas del pdf original
                            PaginaFinal = PaginaSinSello - 1
                        Else
                            ' Without a marker, PaginaSinSello is set one past the last page so
                            ' that every page is kept.
                            PaginaSinSello = pdfReader.NumberOfPages + 1
                            PaginaFinal = pdfReader.NumberOfPages
                        End If
                        ' TotalPaginasIUyD starts as the kept page count and gains the report
                        ' pages only when they are copied in front. It is the number of pages
                        ' stamped in the loop below.
                        TotalPaginasIUyD = PaginaFinal
                        ' The rebuilt file is target + ".tmp.pdf" and is deleted once stamping
                        ' ends.
                        Dim writer As New Pdf.PdfCopy(documento, New FileStream(FicheroSellado + ".tmp.pdf", FileMode.Create))
                        documento.Open()

                        Dim i As Integer
                        If InformeUrbanistico <> TiposInformeUrbanistico.SIN_INFORME Then

                            Dim data2 As Pdf.PdfImportedPage
                            'Copiamos el PDF con el informe urbanistico y el sello
                            If PaginaInicial = 0 Then

                                ' Report pages are copied only when PaginaInicial is 0. In a ZIP,
                                ' that means the report appears once, in front of the first sorted
                                ' PDF.
                                For i = 1 To pdfReaderIU.NumberOfPages
                                    data2 = writer.GetImportedPage(pdfReaderIU, i)
                                    writer.AddPage(data2)
                                Next

                            End If

                            ' Bookmark entry for the report. In a bundle, including the first file
                            ' itself, it is a GoToR action into the first file with page "0 Fit".
                            ' For a single PDF it is a GoTo to page 1.
                            Dim diccionario As New NullValueDictionary(Of String, Object)
                            'Creamos el elemento para incluir en los marcadores
                            diccionario.Add("Title", "INFORME DE VISADO")
                            diccionario.Add("Color", "0 0 0")
                            If NombrePrimerFicheroMultiPdf <> "" Then
                                diccionario.Add("Action", "GoToR")
                                diccionario.Add("File", NombrePrimerFicheroMultiPdf)
                                diccionario.Add("Page", "0 Fit")
                            Else
                                diccionario.Add("Page", "1 Fit")
                                diccionario.Add("Action", "GoTo")
                            End If

                            'Añadimos un marcador para el informe urbanistico
                            If Not OriginalBookmark Is Nothing Then

                                OriginalBookmark.Insert(0, diccionario)

                            End If

                            If PaginaInicial = 0 Then
                                TotalPaginasIUyD += pdfReaderIU.NumberOfPages
                            End If

                        End If
                        Dim dData As Pdf.PdfImportedPage

                        ' The kept pages follow the report, so in the rebuilt file the report
                        ' occupies pages 1 up to its own page count.
                        For i = 1 To PaginaFinal
                            dData = writer.GetImportedPage(pdfReader, i)
                            writer.AddPage(dData)
                        Next

                        ' The outline written is the list edited by BuscaPaginasNoSellables:
                        ' marker removed, entries shifted by the report pages when those were
                        ' copied in front, and the report entry added first.
                        writer.Outlines = OriginalBookmark

                        EtiquetaEstado.Text = "Guardando fichero temporal..."
                        EtiquetaEstado.Refresh()

                        documento.Close()
                        pdfReader.Close()
                        ' From here on, pdfReader points at the rebuilt file, whose page count
                        ' includes any report pages.
                        pdfReader = New Pdf.PdfReader(FicheroSellado + ".tmp.pdf") 'Reutilizamos la variable para el pdf temporal
                    Else
                        ' Nothing to drop or insert, so every page of the current reader is
                        ' stamped and counts towards the total.
                        TotalPaginasIUyD = pdfReader.NumberOfPages
                        PaginaFinal = pdfReader.NumberOfPages
                    End If

                    ' Salida is kept in a variable so the Catch can close it and delete the
                    ' half-written file.
                    Salida = New FileStream(FicheroSellado, FileMode.Create)
                    Dim pdfStamper As New Pdf.PdfStamper(pdfReader, Salida)
                    ' Bold Helvetica is used for the stamp texts and regular Helvetica for the
                    ' page footer, both with Windows-1252 encoding and not embedded.
                    Dim bf1 As BaseFont = BaseFont.CreateFont(Pdf.BaseFont.HELVETICA_BOLD, Pdf.BaseFont.CP1252, Pdf.BaseFont.NOT_EMBEDDED)
                    Dim bf2 As BaseFont = BaseFont.CreateFont(Pdf.BaseFont.HELVETICA, Pdf.BaseFont.CP1252, Pdf.BaseFont.NOT_EMBEDDED)


                    ' Every text, and for type 0 also the image, is drawn at 75% fill and stroke
                    ' opacity.
                    Dim gState As New Pdf.PdfGState
                    gState.FillOpacity = 0.75F
                    gState.StrokeOpacity = 0.75F

                    ' The bar's maximum is the page count of the file being stamped. Inside the
                    ' loop the value is clamped to it.
                    BarraProgreso.Maximum = pdfReader.NumberOfPages

                    ' Word-spacing target for the non-zero types. Type 0 overwrites it with 112 on
                    ' every page.
                    Dim margen As Single = 85.73401
                    ' Built from the day padded to two digits, the fourth space-separated token of
                    ' ToLongDateString and the year, then upper-cased. Which token is taken
                    ' depends on the current culture's long date pattern.
                    Dim fecha As String = ds.FechaVisado.Day.ToString.PadLeft(2, "0") + " " + ds.FechaVisado.ToLongDateString.Split(" ")(3) + " " + ds.FechaVisado.Year.ToString
                    fecha = fecha.ToUpper

                    Dim fechavisado As String = ""
                    Dim TextoFechaOriginal As String = ""
                    Dim ColorTextoCSV = BaseColor.BLACK
                    Dim ColorTextoSello As BaseColor
                    ' Int(Val(...)) makes "1.1" count as 1 and an empty or non-numeric type count
                    ' as 0. Type 0 is red, 1 is blue, and any other value is a green of RGB 0,
                    ' 129, 38.
                    Select Case Int(Val(ds.TipoSello))
                        Case 0
                            ColorTextoSello = BaseColor.RED
                        Case 1
                            ColorTextoSello = BaseColor.BLUE
                        Case Else
                            ColorTextoSello = New iTextSharp.text.BaseColor(0, 129, 38)
                    End Select

                    Dim ImagenSello As Byte()
                    ' In original-record mode the image resource name gets a trailing "C" ("3.2"
                    ' looks up sello_3_2C), and both visa dates are kept for printing.
                    If ds.NumeroExpedienteDocumentoOriginal.ToString <> "" Then
                        fechavisado = fecha
                        ImagenSello = My.Resources.ResourceManager.GetObject("sello_" + ds.TipoSello.Replace(".", "_") + "C")
                        If ImagenSello Is Nothing Then
                            Throw New Exception("sello_" + ds.TipoSello.Replace(".", "_") + "C" + " No encontrado. " + ds.TipoSello)
                        End If
                        ' From here on, fecha carries the date of FechaVisadoOriginal and
                        ' fechavisado the date of FechaVisado.
                        TextoFechaOriginal = ds.FechaVisadoOriginal.Day.ToString.PadLeft(2, "0") + " " + ds.FechaVisadoOriginal.ToLongDateString.Split(" ")(3) + " " + ds.FechaVisadoOriginal.Year.ToString
                        TextoFechaOriginal = TextoFechaOriginal.ToUpper
                        fecha = TextoFechaOriginal
                        ' ds is a ByVal structure copy, so these assignments affect only this
                        ' call.
                        ds.NumeroExpedienteDocumento = ds.NumeroExpedienteDocumentoOriginal
                        ' The printed number is the part of the original number before the first
                        ' hyphen, plus its second space-separated token: "AB12-3 X7" gives "AB12
                        ' X7". A value without a space throws IndexOutOfRangeException.
                        Dim NumeroSello As String = ds.NumeroExpedienteDocumentoOriginal.Split("-")(0) + " " + ds.NumeroExpedienteDocumentoOriginal.Split(" ")(1)
                        ds.NumeroExpedienteSello = NumeroSello
                    Else
                        ' Outside original mode the resource is named sello_ plus the type with
                        ' dots turned into underscores. A missing resource stops the stamp before
                        ' any page is drawn.
                        ImagenSello = My.Resources.ResourceManager.GetObject("sello_" + ds.TipoSello.Replace(".", "_"))
                        If ImagenSello Is Nothing Then
                            Throw New Exception("sello_" + ds.TipoSello.Replace(".", "_") + " No encontrado.")
                        End If
                    End If

                    Dim sello As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(ImagenSello)

                    ' 17.5 is subtracted from every x offset computed below.
                    ' MargenZona_V_UN_DIGITAL moves the non-zero-type texts 8 points left for
                    ' types "4" and "3.2".
                    Dim MargenSinPieNotaNydefecha As Single = 17.5
                    Dim MargenZona_V_UN_DIGITAL As Single = 8
                    Dim Textopie As String
                    Dim UsoMargen1 As Single
                    Dim EspacioMargen1 As Single
                    Dim UsoMargen2 As Single
                    Dim EspacioMargen2 As Single
                    ' When the caller passes 0, the total in "PAG n/total" is this file's page
                    ' count without the report. For a ZIP, SellarDocumento passes the pages kept in
                    ' all its files.
                    If TotalPaginas = 0 Then TotalPaginas = PaginaFinal

                    ' One pass per page of the file being stamped, with any copied report pages
                    ' coming first.
                    For i As Integer = 1 To TotalPaginasIUyD
                        If i = 56 Then
                            Debug.WriteLine("aqui")
                        End If
                        ' PaginaActual is the page's position across the whole bundle. Subtracting
                        ' the report's page count from it gives the number printed in the footer.
                        Dim PaginaActual As Integer = i + PaginaInicial
                        'Actualizando barra progreso
                        BarraProgreso.Value = Math.Min(i, BarraProgreso.Maximum)
                        BarraProgreso.Refresh()
                        EtiquetaEstado.Text = "Sellando página " & i & " de " & TotalPaginasIUyD
                        EtiquetaEstado.Refresh()

                        ' Placement is computed against the crop box, the visible area. Width and
                        ' height are swapped for pages rotated 90 or 270 degrees, so ancho and
                        ' alto are the dimensions as displayed.
                        Dim size_normal As Rectangle = pdfReader.GetPageSize(i)
                        Dim tamaño_visible As Rectangle = pdfReader.GetCropBox(i)
                        Dim cb As Pdf.PdfContentByte = pdfStamper.GetOverContent(i)

                        Dim alto As Single
                        Dim ancho As Single

                        Dim rotacion As Integer = pdfReader.GetPageRotation(i) Mod 360
                        Select Case rotacion
                            Case 0, 180
                                ancho = tamaño_visible.Width
                                alto = tamaño_visible.Height
                            Case Else
                                ancho = tamaño_visible.Height
                                alto = tamaño_visible.Width
                        End Select


                        ' The page must leave room for the stamp: displayed width minus MargenX
                        ' minus 62.8, and height minus MargenY minus 192.5, must not be negative,
                        ' using the unscaled margins. An A4 page of 595 by 842 passes for margins
                        ' up to about 532 by 649.
                        If ancho - ds.MargenX - 62.8F < 0 Or alto - ds.MargenY - 192.5 < 0 Then
                            Throw New Exception("El tamaño de la página " & i.ToString & " es demasiado pequeño para colocar el sello.")
                        End If

                        'Calculo de esquinas
                        Dim xCoor As Single
                        Dim yCoor As Single

                        ' Worked case: an A4 page with INFERIOR_DERECHA and margins of 10 gives x
                        ' = 595 - 62.8 - 3.53 - 17.5 = 511.17 and y = 3.53. An Esquina outside the
                        ' four values leaves both at 0.
                        Select Case Esquina
                            Case Esquinas.INFERIOR_IZQUIERDA
                                xCoor = ds.MargenX * 0.35277777910232544 - MargenSinPieNotaNydefecha
                                yCoor = ds.MargenY * 0.35277777910232544
                            Case Esquinas.INFERIOR_DERECHA
                                xCoor = ancho - 62.8F - ds.MargenX * 0.35277777910232544 - MargenSinPieNotaNydefecha
                                yCoor = ds.MargenY * 0.35277777910232544

                            Case Esquinas.SUPERIOR_IZQUIERDA
                                xCoor = ds.MargenX * 0.35277777910232544 - MargenSinPieNotaNydefecha
                                yCoor = alto - 192.5F - ds.MargenY * 0.35277777910232544
                            Case Esquinas.SUPERIOR_DERECHA
                                xCoor = ancho - 62.8F - ds.MargenX * 0.35277777910232544 - MargenSinPieNotaNydefecha
                                yCoor = alto - 192.5F - ds.MargenY * 0.35277777910232544
                        End Select
                        Dim x As Single
                        Dim y As Single

                        ' The corner offset is moved into page coordinates by adding crop-box
                        ' offsets chosen for each rotation; for rotation 0 these are the crop
                        ' box's left and bottom. Any other rotation value leaves x and y at 0.
                        Select Case rotacion
                            Case 0
                                x = xCoor + tamaño_visible.Left
                                y = yCoor + tamaño_visible.Bottom

                            Case 90  'llega
                                x = xCoor + tamaño_visible.Bottom
                                y = yCoor + (size_normal.Width - tamaño_visible.Right) + size_normal.Bottom

                            Case 180
                                x = xCoor + (size_normal.Width - tamaño_visible.Right) + size_normal.Left
                                y = yCoor + (size_normal.Height - tamaño_visible.Top) + size_normal.Bottom

                            Case 270

                                x = xCoor + (size_normal.Height - tamaño_visible.Top) + size_normal.Left
                                y = yCoor + tamaño_visible.Left 'llega

                        End Select

                        Dim MargenZona_V As Integer
                        ' When Val of the type is 0, the image is shifted 20 points right, scaled
                        ' to 12%, rotated a quarter turn (Image.Rotation is in radians) and drawn
                        ' at 75% opacity.
                        If Val(ds.TipoSello) = 0 Then
                            MargenZona_V = 20
                            margen = 112

                            sello.ScalePercent(12)
                            sello.SetAbsolutePosition(x + MargenZona_V, y)
                            sello.Rotation = 1.5707964F

                            cb.SetGState(gState)
                            cb.AddImage(sello)

                            If InformeUrbanistico <> TiposInformeUrbanistico.SIN_INFORME Then
                                ' The verification line goes on pages 1 up to the report's page
                                ' count, only where the report pages are copied in front
                                ' (PaginaInicial 0), not on the later files of a bundle.
                                If Not i > pdfReaderIU.NumberOfPages And PaginaInicial = 0 Then
                                    cb.SaveState()
                                    cb.SetGState(gState)
                                    cb.SetColorFill(ColorTextoCSV)
                                    cb.BeginText()
                                    cb.SetFontAndSize(bf1, 7)

                                    ' The code is created on first use and stored in the shared
                                    ' sCSV, so all report pages of this and later documents print
                                    ' the same code until it is cleared.
                                    If sCSV = "" Then
                                        sCSV = RandomString(12, 12)
                                    End If

                                    Dim cstexto As String = "Código Seguro de verificación: " + sCSV + " url: https://verificadocumento.coex.example"
                                    ' Drawn at fixed page coordinates (62, 45), not relative to
                                    ' the stamp's corner.
                                    cb.ShowTextAligned(0, cstexto, 62, 45, 0)
                                    cb.EndText()
                                    cb.RestoreState()
                                End If
                            End If

                            cb.SaveState()
                            cb.SetGState(gState)
                            cb.SetColorFill(ColorTextoSello)
                            cb.BeginText()
                            cb.SetFontAndSize(bf1, 11)
                            Dim NR As String = "Nº registro " + ds.NumeroExpedienteSello
                            ' Text widths are measured only when i is 1. Later pages reuse
                            ' whatever UsoMargen1 and UsoMargen2 hold after the last measurement
                            ' made on page 1.
                            If i = 1 Then
                                UsoMargen1 = cb.GetEffectiveStringWidth(NR, True) 'Ancho Texto n de registro
                                EspacioMargen1 = cb.GetEffectiveStringWidth(" ", True)
                            End If

                            ' Word spacing spreads the gaps to fill margen. With margen 112, a
                            ' text 80 wide and a space 3 wide, (112 - (80 - 6)) / 2 gives 19
                            ' points added per space.
                            cb.SetWordSpacing((margen - (UsoMargen1 - EspacioMargen1 * 2)) / 2)

                            ' Rotation 90 draws the text running upwards. x steps across the stamp
                            ' (27 here, 39 for the date, 15 for the receipt line), while y stays
                            ' 222 above the corner.
                            cb.ShowTextAligned(0, NR, 27 + x + MargenZona_V, 222 + y, 90)
                            cb.EndText()
                            cb.RestoreState()

                            cb.SaveState()
                            cb.SetGState(gState)
                            cb.SetColorFill(ColorTextoSello)
                            cb.BeginText()
                            cb.SetFontAndSize(bf1, 11)

                            If i = 1 Then
                                UsoMargen2 = cb.GetEffectiveStringWidth(fecha, True)
                                EspacioMargen2 = cb.GetEffectiveStringWidth(" ", True)
                            End If
                            cb.SetWordSpacing((margen - (UsoMargen2 - EspacioMargen2 * 2)) / 2)

                            cb.ShowTextAligned(0, fecha, 39 + x + MargenZona_V, 222 + y, 90)
                            cb.EndText()
                            cb.RestoreState()

                            margen = 118

                            ' Printed as "Recibido dd-MM-yyyy / HH:mm h." with a fixed word
                            ' spacing of -0.85 rather than a computed one.
                            Dim RC As String = "Recibido " + ds.FechaRecepcion.Day.ToString.PadLeft(2, "0") + "-" + ds.FechaRecepcion.Month.ToString.PadLeft(2, "0") + "-" + ds.FechaRecepcion.Year.ToString + " / " + ds.FechaRecepcion.Hour.ToString.PadLeft(2, "0") + ":" + ds.FechaRecepcion.Minute.ToString.PadLeft(2, "0") + " h."
                            cb.SaveState()
                            cb.SetGState(gState)
                            cb.SetColorFill(ColorTextoSello)
                            cb.BeginText()
                            cb.SetFontAndSize(bf1, 8.5)
                            If i = 1 Then
                                UsoMargen2 = cb.GetEffectiveStringWidth(RC, True)
                                EspacioMargen2 = cb.GetEffectiveStringWidth(" ", True)
                            End If
                            cb.SetWordSpacing(-0.85F)
                            cb.ShowTextAligned(0, RC, 15 + x + MargenZona_V, 222 + y, 90)
                            cb.EndText()
                            cb.RestoreState()


                            ' Report pages of the first file get an empty footer. Every other page
                            ' shows its bundle position minus the report pages, padded to four
                            ' digits: page 3 of a file with a 2-page report and a total of 10
                            ' reads "PAG 0001/0010".
                            If i > TotalPaginasIU Or PaginaInicial > 0 Then
                                Textopie = "PAG " + (PaginaActual - TotalPaginasIU).ToString.PadLeft(4, "0") + "/" + TotalPaginas.ToString.PadLeft(4, "0")
                            Else
                                Textopie = ""
                            End If


                            cb.SaveState()
                            cb.SetGState(gState)
                            cb.SetColorFill(ColorTextoSello)
                            cb.BeginText()
                            cb.SetFontAndSize(bf2, 6.7)
                            ' The footer is drawn horizontally, 350 points above the corner.
                            cb.ShowTextAligned(0, Textopie, 7 + x + MargenZona_V, 350 + y, 0)
                            cb.EndText()
                            cb.RestoreState()
                        Else


                            ' Non-zero types use a larger image at 17%. Their texts are placed
                            ' relative to the corner without the 20-point shift used by type 0.
                            If Val(ds.TipoSello) = 0 Then
                                sello.ScalePercent(12)
                            Else
                                sello.ScalePercent(17)
                            End If
                            sello.SetAbsolutePosition(x, y)
                            sello.Rotation = 1.5707964F

                            If Val(ds.TipoSello) = 0 Then
                                cb.SetGState(gState)
                            End If
                            cb.AddImage(sello)

                            If InformeUrbanistico <> TiposInformeUrbanistico.SIN_INFORME Then
                                If Not i > pdfReaderIU.NumberOfPages And PaginaInicial = 0 Then
                                    cb.SaveState()
                                    cb.SetGState(gState)
                                    cb.SetColorFill(ColorTextoCSV)
                                    cb.BeginText()
                                    cb.SetFontAndSize(bf1, 7)

                                    If sCSV = "" Then
                                        sCSV = RandomString(12, 12)
                                    End If

                                    Dim cstexto As String = "Código Seguro de verificación: " + sCSV + " url: https://verificadocumento.coex.example"
                                    cb.ShowTextAligned(0, cstexto, 62, 45, 0)
                                    cb.EndText()
                                    cb.RestoreState()
                                End If
                            End If

                            'Texto Superior aqui
                            cb.SaveState()
                            cb.SetGState(gState)
                            cb.SetColorFill(ColorTextoSello)
                            cb.BeginText()

                            'Ajustamos el margen del texto entre palabras para ajustarlo al elemento de la imagen
                            cb.SetFontAndSize(bf1, 11)
                            If i = 1 Then
                                UsoMargen1 = cb.GetEffectiveStringWidth(ds.NumeroExpedienteSello, True) 'Ancho Texto n de registro
                                EspacioMargen1 = cb.GetEffectiveStringWidth(" ", True)
                            End If

                            cb.SetWordSpacing((margen - (UsoMargen1 - EspacioMargen1 * 2)) / 2)
                            ' Every text in this branch is moved 8 points left for types "4" and
                            ' "3.2"; other types are not moved.
                            cb.ShowTextAligned(0, ds.NumeroExpedienteSello, 30 + x + MargenZona_V_UN_DIGITAL * If(ds.TipoSello = "4" Or ds.TipoSello = "3.2", -1, 0), 86 + y, 90)
                            cb.EndText()
                            cb.RestoreState()

                            'Coger el texto superior
                            cb.SaveState()
                            cb.SetGState(gState)
                            cb.SetColorFill(ColorTextoSello)
                            cb.BeginText()
                            cb.SetFontAndSize(bf1, 8)

                            If i = 1 Then
                                UsoMargen2 = cb.GetEffectiveStringWidth(fecha, True)
                                EspacioMargen2 = cb.GetEffectiveStringWidth(" ", True)
                            End If
                            cb.SetWordSpacing((margen - (UsoMargen2 - EspacioMargen2 * 2)) / 2)
                            cb.ShowTextAligned(0, fecha, 65 + x + MargenZona_V_UN_DIGITAL * If(ds.TipoSello = "4" Or ds.TipoSello = "3.2", -1, 0), 86 + y, 90)
                            cb.EndText()
                            cb.RestoreState()


                            ' Both dates appear only in original-record mode: the original visa
                            ' date at x + 61 and the new visa date at x + 15. They sit 328 points
                            ' up, or 228 for types 1, 1.1, 2, 3 and 4.
                            If TextoFechaOriginal <> "" Then 'imprimimos la fecha del documento original
                                cb.SaveState()
                                cb.SetGState(gState)
                                cb.SetColorFill(ColorTextoSello)
                                cb.BeginText()
                                cb.SetFontAndSize(bf1, 8)
                                Dim Sumabajar As Integer
                                If ds.TipoSello = "1" Or ds.TipoSello = "1.1" Or ds.TipoSello = "2" Or ds.TipoSello = "3" Or ds.TipoSello = "4" Then Sumabajar = 100
                                If i = 1 Then
                                    UsoMargen2 = cb.GetEffectiveStringWidth(TextoFechaOriginal, True)
                                    EspacioMargen2 = cb.GetEffectiveStringWidth(" ", True)
                                End If
                                cb.SetWordSpacing((margen - (UsoMargen2 - EspacioMargen2 * 2)) / 2)
                                cb.ShowTextAligned(0, TextoFechaOriginal, 61 + x + MargenZona_V_UN_DIGITAL * If(ds.TipoSello = "4" Or ds.TipoSello = "3.2", -1, 0), 328 + y - Sumabajar, 90)
                                cb.EndText()
                                cb.RestoreState()
                            End If

                            If fechavisado <> "" Then
                                cb.SaveState()
                                cb.SetGState(gState)
                                cb.SetColorFill(ColorTextoSello)
                                cb.BeginText()
                                cb.SetFontAndSize(bf1, 8)
                                Dim Sumabajar As Integer
                                If ds.TipoSello = "1" Or ds.TipoSello = "1.1" Or ds.TipoSello = "2" Or ds.TipoSello = "3" Or ds.TipoSello = "4" Then Sumabajar = 100

                                If i = 1 Then
                                    UsoMargen2 = cb.GetEffectiveStringWidth(fechavisado, True)
                                    EspacioMargen2 = cb.GetEffectiveStringWidth(" ", True)
                                End If
                                cb.SetWordSpacing((margen - (UsoMargen2 - EspacioMargen2 * 2)) / 2)
                                cb.ShowTextAligned(0, fechavisado, 15 + x + MargenZona_V_UN_DIGITAL * If(ds.TipoSello = "4" Or ds.TipoSello = "3.2", -1, 0), 328 + y - Sumabajar, 90)
                                cb.EndText()
                                cb.RestoreState()
                            End If

                            ' The original number is printed for every original-record type except
                            ' "1.1". It sits 341 points up, or 241 for types 1, 2, 3 and 4, and no
                            ' word spacing is set for it.
                            If TextoFechaOriginal <> "" And Not ds.TipoSello = "1.1" Then
                                Dim NumeroSelloOriginal As String = "Nº " + ds.NumeroExpedienteDocumentoOriginal.Split("-")(0) + " " + ds.NumeroExpedienteDocumentoOriginal.Split(" ")(1)
                                cb.SaveState()
                                cb.SetGState(gState)
                                cb.SetColorFill(ColorTextoSello)
                                cb.BeginText()
                                cb.SetFontAndSize(bf1, 8)
                                Dim Sumabajar As Integer
                                If ds.TipoSello = "1" Or ds.TipoSello = "2" Or ds.TipoSello = "3" Or ds.TipoSello = "4" Then Sumabajar = 100
                                If i = 1 Then
                                    UsoMargen2 = cb.GetEffectiveStringWidth(NumeroSelloOriginal, True)
                                    EspacioMargen2 = cb.GetEffectiveStringWidth(" ", True)
                                End If

                                cb.ShowTextAligned(0, NumeroSelloOriginal, 73 + x + MargenZona_V_UN_DIGITAL * If(ds.TipoSello = "4" Or ds.TipoSello = "3.2", -1, 0), 341 + y - Sumabajar, 90)
                                cb.EndText()
                                cb.RestoreState()
                            End If

                            If i > TotalPaginasIU Or PaginaInicial > 0 Then
                                'Pie: todas las paginas salvo el informe urbanistico
                                Textopie = "PAG " + (PaginaActual - TotalPaginasIU).ToString.PadLeft(4, "0") + "/" + TotalPaginas.ToString.PadLeft(4, "0")
                            Else
                                Textopie = ""
                            End If

                            cb.SaveState()
                            cb.SetGState(gState)
                            cb.SetColorFill(ColorTextoSello)
                            cb.BeginText()
                            cb.SetFontAndSize(bf2, 6.7)
                            ' Horizontal footer, 20 points right of the corner (12 for types "4"
                            ' and "3.2") and 185 points above it.
                            cb.ShowTextAligned(0, Textopie, 20 + x + MargenZona_V_UN_DIGITAL * If(ds.TipoSello = "4" Or ds.TipoSello = "3.2", -1, 0), 185 + y, 0)
                            cb.EndText()
                            cb.RestoreState()
                        End If
                    Next

                    ' Reported back to the caller through ByRef. The count includes report pages
                    ' when they were copied, which matches the subtraction made when the footer
                    ' number is computed.
                    PaginaInicial = PaginaInicial + pdfReader.NumberOfPages

                    EtiquetaEstado.Text = "Guardando Fichero Sellado..."
                    EtiquetaEstado.Refresh()
                    ' Closing the stamper writes the stamped PDF to Salida. The readers are closed
                    ' only afterwards, because the stamper reads its pages from pdfReader.
                    pdfStamper.Close()


                    EtiquetaEstado.Text = "Fichero Sellado Guardado..."
                    EtiquetaEstado.Refresh()
                    pdfReader.Close()
                    pdfReader.Dispose()
                    If pdfReaderIU IsNot Nothing Then pdfReaderIU.Close()

                    ' File.Delete does not fail when the file is absent, so this also runs when no
                    ' rebuild took place. The .tmpci.pdf copy is removed with any error ignored.
                    IO.File.Delete(FicheroSellado + ".tmp.pdf")
                    If MismoFichero Then
                        IO.File.Delete(FicheroASellar)
                    End If
                    Try
                        If IO.File.Exists(FicheroSellado + ".tmpci.pdf") Then IO.File.Delete(FicheroSellado + ".tmpci.pdf")
                    Catch ex As Exception

                    End Try
                End If

            Else
                'Si es un sello de tipo comunicacion informal no se sella, simplemente se copia
                IO.File.Copy(FicheroASellar, FicheroSellado, True)

                ' With the same path, the copy has already put the content back under the original
                ' name, so the renamed source is deleted.
                If MismoFichero Then
                    IO.File.Delete(FicheroASellar)
                End If

            End If

        Catch ex As Exception
            ' On failure the output stream and the readers are closed, the unfinished output is
            ' deleted, and a source moved aside is put back in its place.
            If pdfReader IsNot Nothing Then pdfReader.Close()
            If pdfReaderIU IsNot Nothing Then pdfReaderIU.Close()
            If Salida IsNot Nothing Then
                Salida.Close()
                IO.File.Delete(FicheroSellado)
            End If
            If MismoFichero AndAlso IO.File.Exists(FicheroASellar) Then IO.File.Move(FicheroASellar, FicheroSellado)
            Throw New Exception(ex.Message + vbCrLf + ex.StackTrace, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Walks the bookmark tree depth-first for the first entry whose title, trimmed and
    ''' lower-cased, ends with "no sellables" or equals "solicitud visado urgente". On a match it
    ''' returns True, puts that entry's page in Pagina, removes the entry from its list and stops
    ''' walking that list. Entries whose turn completes are shifted by NumeroASumar, and any
    ''' exception makes the result False, even after a match.
    ''' </summary>
    Public Shared Function BuscaPaginasNoSellables(ByRef Bookmark As IList(Of INullValueDictionary(Of String, Object)), ByRef Pagina As Integer, ByVal NumeroASumar As Integer) As Boolean

        Dim i As Integer = 0
        Dim Encontrado As Boolean = False

        Try
            For Each dic In Bookmark

                Dim Titulo As String
                Dim Pg As String

                Try
                    ' A lookup that throws, such as for a missing key, is treated as an empty
                    ' title; the same applies to the page and the Kids list below.
                    Titulo = dic("Title")
                Catch ex As Exception
                    Titulo = ""
                End Try

                Try
                    Pg = dic("Page")
                Catch ex As Exception
                    Pg = ""
                End Try

                If Titulo.ToLower.Trim.EndsWith("no sellables") Or Titulo.ToLower.Trim = "solicitud visado urgente" Then

                    Encontrado = True
                    ' Val reads the leading number of the Page string: "6 Fit" gives 6 and an
                    ' empty string gives 0. The value is the page as numbered before any shift.
                    Pagina = Val(Pg.Split(" ")(0))
                    ' The entry is removed from the caller's list object itself, and the loop
                    ' exits right after, so the enumeration never resumes on the changed list.
                    Bookmark.RemoveAt(i)
                    Exit For

                Else
                    Dim kid As IList(Of INullValueDictionary(Of String, Object))

                    Try
                        kid = dic("Kids")
                    Catch ex As Exception
                        kid = Nothing
                    End Try

                    If Not IsNothing(kid) Then

                        ' The loop goes on after a match found inside Kids, and a later Kids list
                        ' without a match keeps Encontrado True. Or always runs the child search,
                        ' so later pages are still shifted. Pagina is ByRef and is only written
                        ' on a match.
                        Encontrado = BuscaPaginasNoSellables(kid, Pagina, NumeroASumar) Or Encontrado

                    End If
                End If
                ' After the shift, a Page string keeps only its first two tokens: with
                ' NumeroASumar 2, "3 XYZ 10 20" becomes "5 XYZ". Entries without a usable Page are
                ' left as they are.
                If NumeroASumar > 0 Then
                    Try
                        dic("Page") = (Val(dic("Page").ToString.Split(" ")(0)) + NumeroASumar).ToString + " " + dic("Page").ToString.Split(" ")(1)
                    Catch

                    End Try
                End If
                i = i + 1
            Next

        Catch ex As Exception
            Encontrado = False
        End Try

        Return Encontrado

    End Function

    ''' <summary>
    ''' Shifts the Page of every bookmark by NumeroASumar, children before their parent, using the
    ''' same two-token rewrite as BuscaPaginasNoSellables. Zero or a negative amount changes
    ''' nothing, and entries whose Page is missing or not in "number fit" form are skipped.
    ''' </summary>
    Public Shared Sub AumentaPaginasBookmark(ByRef Bookmark As IList(Of INullValueDictionary(Of String, Object)), ByVal NumeroASumar As Integer)

        For Each dic In Bookmark

            Dim kid As IList(Of INullValueDictionary(Of String, Object))

            Try
                kid = dic("Kids")
            Catch ex As Exception
                kid = Nothing
            End Try

            If Not IsNothing(kid) Then

                AumentaPaginasBookmark(kid, NumeroASumar)

            End If

            If NumeroASumar > 0 Then
                Try
                    dic("Page") = (Val(dic("Page").ToString.Split(" ")(0)) + NumeroASumar).ToString + " " + dic("Page").ToString.Split(" ")(1)
                Catch

                End Try
            End If
        Next

    End Sub

    'Para sellar un registro
    'CodigoSeguroVerificacion Se usa para inscribir codigo seguro de verificacion en el documento
    Public Shared Sub SellaRegistro(FicheroASellar As String, FicheroDestino As String, Sello As Byte(), Fecha As DateTime, NumeroRegistro As String, FechaRegistroOriginal As DateTime?, NumeroRegistroOriginal As String, MargenX As Integer, MargenY As Integer, Esquina As clSellado.Esquinas, Optional AvisoLegalPieFirma As String = "", Optional FechaPieFirma As String = "", Optional FirmantesPieFirma As String() = Nothing, Optional DireccionCOAS As String = "", Optional CodigoSeguroVerificacion As String = "")
        Dim Fichero As Byte()

        ' The whole file is read into memory, so the source is not held open while the byte
        ' overload writes FicheroDestino.
        Fichero = IO.File.ReadAllBytes(FicheroASellar)
        SellaRegistro(Fichero, FicheroDestino, Sello, Fecha, NumeroRegistro, FechaRegistroOriginal, NumeroRegistroOriginal, MargenX, MargenY, Esquina, AvisoLegalPieFirma, FechaPieFirma, FirmantesPieFirma, DireccionCOAS, CodigoSeguroVerificacion)
    End Sub

    'Para sellar un registro
    'CodigoSeguroVerificacion Se usa para inscribir codigo seguro de verificacion en el documento
    Public Shared Sub SellaRegistro(FicheroASellar As Byte(), FicheroDestino As String, Sello As Byte(), Fecha As DateTime, NumeroRegistro As String, FechaRegistroOriginal As DateTime?, NumeroRegistroOriginal As String, MargenX As Integer, MargenY As Integer, Esquina As clSellado.Esquinas, Optional AvisoLegalPieFirma As String = "", Optional FechaPieFirma As String = "", Optional FirmantesPieFirma As String() = Nothing, Optional DireccionCOAS As String = "", Optional CodigoSeguroVerificacion As String = "")

        ' Salida is declared outside the Try so the Catch can close the output stream.
        Dim Salida As FileStream = Nothing
        Try
            ' The prefix also ends up in the metadata title: number 77 gives "Nº: 77" on the page
            ' and the title "Registro Nº: 77".
            NumeroRegistro = "Nº: " + NumeroRegistro
            If NumeroRegistroOriginal <> "" Then
                ' FechaRegistroOriginal must have a value whenever NumeroRegistroOriginal is not
                ' empty, because .Value on an empty Nullable throws. The result reads "(Modifica a
                ' Nº X Fecha: dd/MM/yyyy)".
                NumeroRegistroOriginal = "(Modifica a Nº " + NumeroRegistroOriginal + " Fecha: " + FechaRegistroOriginal.Value.ToString("dd/MM/yyyy") + ")"
            End If
            Dim pdfReader As New Pdf.PdfReader(FicheroASellar)
            Dim totalPaginas = pdfReader.NumberOfPages
            Salida = New FileStream(FicheroDestino, FileMode.Create)
            Dim pdfStamper As New Pdf.PdfStamper(pdfReader, Salida)
            Dim bf1 As BaseFont = BaseFont.CreateFont(Pdf.BaseFont.HELVETICA_BOLD, Pdf.BaseFont.CP1252, Pdf.BaseFont.NOT_EMBEDDED)
            Dim bf2 As BaseFont = BaseFont.CreateFont(Pdf.BaseFont.HELVETICA_OBLIQUE, Pdf.BaseFont.CP1252, Pdf.BaseFont.NOT_EMBEDDED)
            Dim bf3 As BaseFont = BaseFont.CreateFont(Pdf.BaseFont.HELVETICA, Pdf.BaseFont.CP1252, Pdf.BaseFont.NOT_EMBEDDED)

            Dim gState As New Pdf.PdfGState
            gState.FillOpacity = 0.75F
            gState.StrokeOpacity = 0.75F
            ' Same construction as the visa date in Selladopdf: padded day, fourth token of the
            ' culture's long date string and year, upper-cased.
            Dim TextoFecha As String = Fecha.Day.ToString.PadLeft(2, "0") + " " + Fecha.ToLongDateString.Split(" ")(3) + " " + Fecha.Year.ToString
            TextoFecha = TextoFecha.ToUpper
            Dim ColorTexto As BaseColor = BaseColor.BLUE
            Dim ColorPie As BaseColor = BaseColor.BLACK
            Dim imgSello As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(Sello)
            Dim imgPie As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(My.Resources.piers)
            ' A quarter of the image's size, matching the 25% scale applied below, so the corner
            ' arithmetic uses the drawn size: a 640-point-wide image counts as 160.
            Dim AltoImagen As Single = imgSello.Height / 4
            Dim AnchoImagen As Single = imgSello.Width / 4
            For i = 1 To totalPaginas

                Dim size_normal As Rectangle = pdfReader.GetPageSize(i)
                Dim tamaño_visible As Rectangle = pdfReader.GetCropBox(i)
                Dim cb As Pdf.PdfContentByte = pdfStamper.GetOverContent(i)

                Dim alto As Single
                Dim ancho As Single

                Dim rotacion As Integer = pdfReader.GetPageRotation(i) Mod 360
                Select Case rotacion
                    Case 0, 180
                        ancho = tamaño_visible.Width
                        alto = tamaño_visible.Height
                    Case Else
                        ancho = tamaño_visible.Height
                        alto = tamaño_visible.Width
                End Select


                'Calculo de esquinas
                Dim xCoor As Single
                Dim yCoor As Single

                ' MillimetersToPoints converts the margins, so 10 mm is about 28.35 points. On an
                ' A4 page 595 wide with that 160-point image, INFERIOR_DERECHA puts x at 595 - 160
                ' - 28.35 = 406.65.
                Select Case Esquina
                    Case Esquinas.INFERIOR_IZQUIERDA
                        xCoor = iTextSharp.text.Utilities.MillimetersToPoints(MargenX)
                        yCoor = iTextSharp.text.Utilities.MillimetersToPoints(MargenY)
                    Case Esquinas.INFERIOR_DERECHA
                        xCoor = ancho - AnchoImagen - iTextSharp.text.Utilities.MillimetersToPoints(MargenX)
                        yCoor = iTextSharp.text.Utilities.MillimetersToPoints(MargenY)

                    Case Esquinas.SUPERIOR_IZQUIERDA
                        xCoor = iTextSharp.text.Utilities.MillimetersToPoints(MargenX)
                        yCoor = alto - AltoImagen - iTextSharp.text.Utilities.MillimetersToPoints(MargenY)
                    Case Esquinas.SUPERIOR_DERECHA
                        xCoor = ancho - AnchoImagen - iTextSharp.text.Utilities.MillimetersToPoints(MargenX)
                        yCoor = alto - AltoImagen - iTextSharp.text.Utilities.MillimetersToPoints(MargenY)
                End Select
                Dim x As Single
                Dim y As Single
                ' Same crop-box adjustment per rotation as in Selladopdf; any other rotation value
                ' leaves x and y at 0.
                Select Case rotacion
                    Case 0
                        x = xCoor + tamaño_visible.Left
                        y = yCoor + tamaño_visible.Bottom
                    Case 90  'llega
                        x = xCoor + tamaño_visible.Bottom
                        y = yCoor + (size_normal.Width - tamaño_visible.Right) + size_normal.Bottom
                    Case 180
                        x = xCoor + (size_normal.Width - tamaño_visible.Right) + size_normal.Left
                        y = yCoor + (size_normal.Height - tamaño_visible.Top) + size_normal.Bottom
                    Case 270
                        x = xCoor + (size_normal.Height - tamaño_visible.Top) + size_normal.Left
                        y = yCoor + tamaño_visible.Left 'llega

                End Select
                imgSello.ScalePercent(25)
                imgSello.SetAbsolutePosition(x, y)

                cb.AddImage(imgSello)

                'COD PIE
                Dim origenX As Double = (ancho - imgPie.Width * 0.75) / 2
                ' The signature footer is drawn only when AvisoLegalPieFirma is not empty. In that
                ' case FirmantesPieFirma must not be Nothing, and each entry needs at least three
                ' "|"-separated fields, read as name, role and certificate id.
                If AvisoLegalPieFirma <> "" Then
                    imgPie.ScalePercent(75)
                    ' origenX centres the 75%-scaled footer image on the displayed width. The
                    ' CARGO, NOMBRE and CERTID columns start 5, 110 and 330 points to its right.
                    imgPie.SetAbsolutePosition(origenX, 15)

                    cb.AddImage(imgPie)
                    cb.SaveState()
                    cb.SetGState(gState)
                    cb.SetColorFill(ColorPie)
                    cb.BeginText()
                    cb.SetFontAndSize(bf2, 7)
                    Dim ancho_texto As Single = cb.GetEffectiveStringWidth(AvisoLegalPieFirma, True)
                    cb.ShowTextAligned(0, AvisoLegalPieFirma, (ancho - ancho_texto) / 2, 70, 0)
                    cb.EndText()
                    cb.RestoreState()

                    cb.SaveState()
                    cb.SetGState(gState)
                    cb.SetColorFill(ColorPie)
                    cb.BeginText()
                    cb.SetFontAndSize(bf1, 7)
                    Dim ancho_texto2 As Single = cb.GetEffectiveStringWidth(FechaPieFirma, True)
                    cb.ShowTextAligned(0, FechaPieFirma, (ancho - ancho_texto2) / 2, 60, 0)
                    cb.EndText()
                    cb.RestoreState()
                    Dim numerofirmante As Integer = 0

                    cb.SaveState()
                    cb.SetGState(gState)
                    cb.SetColorFill(ColorPie)
                    cb.BeginText()
                    cb.SetFontAndSize(bf1, 7)
                    cb.ShowTextAligned(0, "CARGO", origenX + 5, 50, 0)
                    cb.ShowTextAligned(0, "NOMBRE", origenX + 110, 50, 0)
                    cb.ShowTextAligned(0, "CERTID", origenX + 330, 50, 0)

                    cb.EndText()
                    cb.RestoreState()
                    ' Signer rows go down 10 points each from the header at height 50, so the
                    ' first is at 40 and the second at 30.
                    For Each Firmante As String In FirmantesPieFirma
                        numerofirmante += 1
                        cb.SaveState()
                        cb.SetGState(gState)
                        cb.SetColorFill(ColorPie)
                        cb.BeginText()
                        cb.SetFontAndSize(bf3, 7)
                        Dim Nombre As String = Firmante.Split("|")(0)
                        Dim Cargo As String = Firmante.Split("|")(1)
                        Dim idcertid As String = Firmante.Split("|")(2)

                        cb.ShowTextAligned(0, Cargo, origenX + 5, 50 - 10 * numerofirmante, 0)
                        cb.ShowTextAligned(0, Nombre, origenX + 110, 50 - 10 * numerofirmante, 0)
                        cb.ShowTextAligned(0, idcertid, origenX + 330, 50 - 10 * numerofirmante, 0)
                        cb.EndText()
                        cb.RestoreState()
                    Next

                    cb.SaveState()
                    cb.SetGState(gState)
                    cb.SetColorFill(ColorPie)
                    cb.BeginText()
                    cb.SetFontAndSize(bf2, 7)
                    Dim ancho_direccioncoas As Single = cb.GetEffectiveStringWidth(DireccionCOAS, True)
                    cb.ShowTextAligned(0, DireccionCOAS, (ancho - ancho_direccioncoas) / 2, 6, 0)
                    cb.EndText()
                    cb.RestoreState()
                End If


                cb.SaveState()
                cb.SetGState(gState)
                cb.SetColorFill(ColorTexto)
                cb.BeginText()
                ' An original number changes the layout. The new number shrinks from 12 to 8
                ' points and moves to x + 50, y + 30, and the date moves from y + 50 to y + 40,
                ' leaving room for the "(Modifica ...)" line at y + 55.
                If NumeroRegistroOriginal = "" Then
                    cb.SetFontAndSize(bf1, 12)
                    cb.ShowTextAligned(0, NumeroRegistro, x + 20 + 14, y + 35, 0)
                Else
                    cb.SetFontAndSize(bf1, 8)
                    cb.ShowTextAligned(0, NumeroRegistro, x + 36 + 14, y + 30, 0)
                End If

                cb.EndText()
                cb.RestoreState()
                If NumeroRegistroOriginal <> "" Then
                    cb.SaveState()
                    cb.SetGState(gState)
                    cb.SetColorFill(ColorTexto)
                    cb.BeginText()
                    cb.SetFontAndSize(bf2, 7)
                    cb.ShowTextAligned(0, NumeroRegistroOriginal, x + 7, y + 55, 0)
                    cb.EndText()
                    cb.RestoreState()
                End If
                cb.SaveState()
                cb.SetGState(gState)
                cb.SetColorFill(ColorTexto)
                cb.BeginText()
                If NumeroRegistroOriginal = "" Then
                    cb.SetFontAndSize(bf1, 9)
                    cb.ShowTextAligned(0, TextoFecha, x + 52, y + 50, 0)
                Else
                    cb.SetFontAndSize(bf1, 9)
                    cb.ShowTextAligned(0, TextoFecha, x + 52, y + 40, 0)
                End If

                cb.EndText()
                cb.RestoreState()
                cb.SaveState()
                cb.SetGState(gState)
                cb.SetColorFill(ColorTexto)
                cb.BeginText()
                Dim textopie As String
                ' Right-aligned so that its end sits 160 points right of the corner, 10 points
                ' below it.
                textopie = "Página " + i.ToString + " de " + totalPaginas.ToString
                cb.SetFontAndSize(bf1, 9)

                Dim ancho_Pagi As Single = cb.GetEffectiveStringWidth(textopie, True)
                cb.ShowTextAligned(0, textopie, x + 160 - ancho_Pagi, y - 10, 0)
                cb.EndText()
                cb.RestoreState()

                'codigo seguro
                If CodigoSeguroVerificacion <> "" Then


                    cb.SaveState()
                    cb.SetGState(gState)
                    cb.SetColorFill(ColorPie)
                    cb.BeginText()
                    cb.SetFontAndSize(bf1, 7)

                    If sCSV = "" Then
                        sCSV = RandomString(12, 12)
                    End If

                    ' The code printed is the parameter, centred at height 81; the shared sCSV is
                    ' not printed here.
                    Dim cstexto As String = "Código Seguro de Verificación: " + CodigoSeguroVerificacion + " url: https://verificadocumento.coex.example"
                    Dim tamtexto As Single = cb.GetEffectiveStringWidth(cstexto, True)
                    cb.ShowTextAligned(0, cstexto, (ancho - tamtexto) / 2, 81, 0)
                    cb.EndText()
                    cb.RestoreState()
                End If
            Next
            'Datos meta datos del PDF
            Dim Metadatos As New NullValueDictionary(Of String, String)
            ' MoreInfo sets the PDF's Title from the already prefixed number.
            Metadatos.Add("Title", "Registro " + NumeroRegistro)

            pdfStamper.MoreInfo = Metadatos
            ' Closing the stamper writes the output; the reader over the byte array is closed
            ' after it.
            pdfStamper.Close()
            pdfReader.Close()
            pdfReader.Dispose()


        Catch ex As Exception
            ' The reader holds only bytes, so closing the output stream frees the file.
            If Salida IsNot Nothing Then Salida.Close()
            Throw New Exception(ex.Message + vbCrLf + ex.StackTrace, ex)
        End Try
    End Sub

    'Para sellar una factura recibida
    Public Shared Sub SellaFacturaRecibida(FicheroASellar As String, FicheroDestino As String, VBAdministrativo As String, FechaVBAdministrativo As DateTime, FirmadoPor As String, FechaFirma As DateTime, CodigoFactura As String, AvisolegalPieFirma As String, DireccionCoas As String)
        Try

            ' AllowOpenWithFullPermissions is a static flag on PdfReader that lets PDFs whose permissions
            ' forbid changes be opened for stamping. Once set, it applies to every later PdfReader
            ' in the process, including those in the other methods of this class.
            iTextSharp.text.pdf.PdfReader.AllowOpenWithFullPermissions = True
            Dim pdfReader As New Pdf.PdfReader(FicheroASellar)
            Dim totalPaginas = pdfReader.NumberOfPages
            Dim pdfStamper As New Pdf.PdfStamper(pdfReader, New FileStream(FicheroDestino, FileMode.Create))
            Dim bf1 As BaseFont = BaseFont.CreateFont(Pdf.BaseFont.HELVETICA_BOLD, Pdf.BaseFont.CP1252, Pdf.BaseFont.NOT_EMBEDDED)
            Dim bf2 As BaseFont = BaseFont.CreateFont(Pdf.BaseFont.HELVETICA_OBLIQUE, Pdf.BaseFont.CP1252, Pdf.BaseFont.NOT_EMBEDDED)
            Dim gState As New Pdf.PdfGState
            Dim ColorTexto = BaseColor.BLUE
            gState.FillOpacity = 0.75F
            gState.StrokeOpacity = 0.75F
            ' The footer image is scaled to 65% and centred on the displayed width, with origenX =
            ' (ancho - width × 0.65) / 2.
            Dim imgPie As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(My.Resources.PieFirmaFR)
            For i = 1 To totalPaginas


                Dim size_normal As Rectangle = pdfReader.GetPageSize(i)
                Dim tamaño_visible As Rectangle = pdfReader.GetCropBox(i)
                Dim cb As Pdf.PdfContentByte = pdfStamper.GetOverContent(i)

                Dim alto As Single
                Dim ancho As Single

                Dim rotacion As Integer = pdfReader.GetPageRotation(i) Mod 360
                Select Case rotacion
                    Case 0, 180
                        ancho = tamaño_visible.Width
                        alto = tamaño_visible.Height
                    Case Else
                        ancho = tamaño_visible.Height
                        alto = tamaño_visible.Width
                End Select

                'COD PIE

                Dim origenX As Double = (ancho - imgPie.Width * 0.65) / 2
                imgPie.ScalePercent(65)
                imgPie.SetAbsolutePosition(origenX, 15)
                cb.AddImage(imgPie)
                'Datos
                cb.SaveState()
                cb.SetGState(gState)
                cb.SetColorFill(ColorTexto)
                cb.BeginText()
                cb.SetFontAndSize(bf1, 9)
                ' Labels sit at x 85 or 220 and values at 220 or 420, in three rows at heights 77,
                ' 58 and 38. These are fixed page coordinates, not adjusted for the crop box or
                ' rotation.
                cb.ShowTextAligned(0, "Factura Registrada en el COEX con el Nº:", 220, 77, 0)
                cb.EndText()
                cb.RestoreState()

                cb.SaveState()
                cb.SetGState(gState)
                cb.SetColorFill(ColorTexto)
                cb.BeginText()
                cb.SetFontAndSize(bf1, 9)
                cb.ShowTextAligned(0, CodigoFactura, 420, 77, 0)
                cb.EndText()
                cb.RestoreState()

                cb.SaveState()
                cb.SetGState(gState)
                cb.SetColorFill(ColorTexto)
                cb.BeginText()
                cb.SetFontAndSize(bf1, 9)
                cb.ShowTextAligned(0, "Vº Bº Administrativo:", 85, 58, 0)
                cb.EndText()
                cb.RestoreState()

                cb.SaveState()
                cb.SetGState(gState)
                cb.SetColorFill(ColorTexto)
                cb.BeginText()
                cb.SetFontAndSize(bf1, 9)
                ' Both dates print as dd/MM/yyyy HH:mm, independent of culture.
                cb.ShowTextAligned(0, FechaVBAdministrativo.ToString("dd/MM/yyyy HH:mm"), 420, 58, 0)
                cb.EndText()
                cb.RestoreState()

                cb.SaveState()
                cb.SetGState(gState)
                cb.SetColorFill(ColorTexto)
                cb.BeginText()
                cb.SetFontAndSize(bf1, 9)
                cb.ShowTextAligned(0, VBAdministrativo, 220, 58, 0)
                cb.EndText()
                cb.RestoreState()


                cb.SaveState()
                cb.SetGState(gState)
                cb.SetColorFill(ColorTexto)
                cb.BeginText()
                cb.SetFontAndSize(bf1, 9)
                cb.ShowTextAligned(0, "Firmado Por:", 85, 38, 0)
                cb.EndText()
                cb.RestoreState()

                cb.SaveState()
                cb.SetGState(gState)
                cb.SetColorFill(ColorTexto)
                cb.BeginText()
                cb.SetFontAndSize(bf1, 9)
                cb.ShowTextAligned(0, FechaFirma.ToString("dd/MM/yyyy HH:mm"), 420, 38, 0)
                cb.EndText()
                cb.RestoreState()

                cb.SaveState()
                cb.SetGState(gState)
                cb.SetColorFill(ColorTexto)
                cb.BeginText()
                cb.SetFontAndSize(bf1, 9)
                cb.ShowTextAligned(0, FirmadoPor, 220, 38, 0)
                cb.EndText()
                cb.RestoreState()


                cb.SaveState()
                cb.SetGState(gState)
                cb.SetColorFill(ColorTexto)
                cb.BeginText()
                cb.SetFontAndSize(bf2, 7)
                Dim ancho_texto As Single = cb.GetEffectiveStringWidth(AvisolegalPieFirma, True)
                ' The legal text and the address are centred on the displayed width at heights 23
                ' and 6.
                cb.ShowTextAligned(0, AvisolegalPieFirma, (ancho - ancho_texto) / 2, 23, 0)
                cb.EndText()
                cb.RestoreState()
                cb.SaveState()
                cb.SetGState(gState)
                cb.SetColorFill(ColorTexto)
                cb.BeginText()
                cb.SetFontAndSize(bf2, 7)
                Dim ancho_direccioncoas As Single = cb.GetEffectiveStringWidth(DireccionCoas, True)
                cb.ShowTextAligned(0, DireccionCoas, (ancho - ancho_direccioncoas) / 2, 6, 0)
                cb.EndText()
                cb.RestoreState()
            Next
            'Datos meta datos del PDF
            Dim Metadatos As New NullValueDictionary(Of String, String)
            ' The title combines a fixed prefix with CodigoFactura.
            Metadatos.Add("Title", "Fra. Recibida " + CodigoFactura)

            pdfStamper.MoreInfo = Metadatos
            pdfStamper.Close()
            pdfReader.Close()
            pdfReader.Dispose()


        Catch ex As Exception
            Throw New Exception(ex.Message + vbCrLf + ex.StackTrace, ex)
        End Try
    End Sub

    'Para sellar una compulsa
    'Login lo usamos aqui para inscribir el colegiado que firma el sello en el documento
    'Ojo esto mantiene la costumbre de poner el colegiado y no el usuario que firma, si se pone el usuario no aparece en los listados 
    'ya que buscan por idcolegiado que es el del colegiado no el del usuario
    Public Shared Sub SellaCompulsa(FicheroASellar As String, FicheroDestino As String, Sello As Byte(), FechaCompulsa As DateTime, NumeroCompulsa As Integer, Esquina As clSellado.Esquinas, Usuario As String, Colegiado As String, FirmadoPor As String, Cargo As String, idCertificado As String)
        Try


            Dim pdfReader As New Pdf.PdfReader(FicheroASellar)
            Dim totalPaginas = pdfReader.NumberOfPages
            Dim pdfStamper As New Pdf.PdfStamper(pdfReader, New FileStream(FicheroDestino, FileMode.Create))
            Dim bf1 As BaseFont = BaseFont.CreateFont(Pdf.BaseFont.HELVETICA_BOLD, Pdf.BaseFont.CP1252, Pdf.BaseFont.NOT_EMBEDDED)
            Dim bf2 As BaseFont = BaseFont.CreateFont(Pdf.BaseFont.HELVETICA_OBLIQUE, Pdf.BaseFont.CP1252, Pdf.BaseFont.NOT_EMBEDDED)
            Dim bf3 As BaseFont = BaseFont.CreateFont(Pdf.BaseFont.HELVETICA, Pdf.BaseFont.CP1252, Pdf.BaseFont.NOT_EMBEDDED)
            Dim gState As New Pdf.PdfGState
            Dim gStateImagen As New Pdf.PdfGState
            Dim ColorTexto = New BaseColor(1, 144, 118)
            gState.FillOpacity = 0.75F
            gState.StrokeOpacity = 0.75F
            gStateImagen.FillOpacity = 0.15F
            gStateImagen.StrokeOpacity = 0.15F

            ' Fixed margins of 20 mm across and 55 mm up or down; the caller chooses only the
            ' corner.
            Dim margen As Integer = 20
            Dim MargenV As Integer = 55
            Dim imgSello As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(Sello)

            ' A quarter of the image size, matching the 25% scale used below.
            Dim AltoImagen As Single = imgSello.Height / 4
            Dim AnchoImagen As Single = imgSello.Width / 4
            For i = 1 To totalPaginas

                Dim size_normal As Rectangle = pdfReader.GetPageSize(i)
                Dim tamaño_visible As Rectangle = pdfReader.GetCropBox(i)
                Dim cb As Pdf.PdfContentByte = pdfStamper.GetOverContent(i)

                Dim rotacion As Integer = pdfReader.GetPageRotation(i) Mod 360
                Dim alto As Single
                Dim ancho As Single
                Select Case rotacion
                    Case 0, 180
                        ancho = tamaño_visible.Width
                        alto = tamaño_visible.Height
                    Case Else
                        ancho = tamaño_visible.Height
                        alto = tamaño_visible.Width
                End Select

                'Calcula el angulo en el que se va a escribir el sello
                Dim hipotenusa As Double
                Dim Angulo As Double
                ' The watermark angle follows the page diagonal. For A4 (595 by 842) the
                ' hypotenuse is about 1031, asin(0.577) is about 35.25 degrees, and the text is
                ' drawn at 90 - 35.25 = 54.75 degrees.
                hipotenusa = Sqrt(ancho ^ 2 + alto ^ 2)
                Angulo = Math.Asin(ancho / hipotenusa) * 180 / Math.PI

                'Calculo de esquinas 
                Dim xCoor As Single
                Dim yCoor As Single

                Dim y As Single
                Dim x As Single
                ' Here x and y hold the corner offset and xCoor and yCoor the page coordinates,
                ' the reverse of how the names are used in the other methods.
                Select Case Esquina
                    Case Esquinas.INFERIOR_IZQUIERDA
                        x = iTextSharp.text.Utilities.MillimetersToPoints(margen)
                        y = iTextSharp.text.Utilities.MillimetersToPoints(MargenV)
                    Case Esquinas.INFERIOR_DERECHA
                        x = ancho - AnchoImagen - iTextSharp.text.Utilities.MillimetersToPoints(margen)
                        y = iTextSharp.text.Utilities.MillimetersToPoints(MargenV)
                    Case Esquinas.SUPERIOR_IZQUIERDA
                        x = iTextSharp.text.Utilities.MillimetersToPoints(margen)
                        y = alto - AltoImagen - iTextSharp.text.Utilities.MillimetersToPoints(MargenV)
                    Case Esquinas.SUPERIOR_DERECHA
                        x = ancho - AnchoImagen - iTextSharp.text.Utilities.MillimetersToPoints(margen)
                        y = alto - AltoImagen - iTextSharp.text.Utilities.MillimetersToPoints(MargenV)
                End Select

                Select Case rotacion
                    Case 0
                        xCoor = x + tamaño_visible.Left
                        yCoor = y + tamaño_visible.Bottom
                    Case 90  'llega
                        xCoor = x + tamaño_visible.Bottom
                        yCoor = y + (size_normal.Width - tamaño_visible.Right) + size_normal.Bottom
                    Case 180
                        xCoor = x + (size_normal.Width - tamaño_visible.Right) + size_normal.Left
                        yCoor = y + (size_normal.Height - tamaño_visible.Top) + size_normal.Bottom
                    Case 270
                        xCoor = x + (size_normal.Height - tamaño_visible.Top) + size_normal.Left
                        yCoor = y + tamaño_visible.Left 'llega

                End Select

                imgSello.ScalePercent(25)
                imgSello.SetAbsolutePosition(xCoor, yCoor)

                cb.AddImage(imgSello)

                cb.SaveState()
                cb.SetGState(gState)
                cb.SetColorFill(ColorTexto)
                cb.BeginText()
                cb.SetFontAndSize(bf1, 19)
                ' The date is drawn at 19 points, 100 right of and 40 above the image's corner.
                cb.ShowTextAligned(0, FechaCompulsa.ToString("dd/MM/yyyy"), xCoor + 100, yCoor + 40, 0)
                cb.EndText()
                cb.RestoreState()

                cb.SaveState()
                cb.SetGState(gStateImagen)
                cb.SetColorFill(ColorTexto)
                cb.BeginText()
                cb.SetFontAndSize(bf1, 62)
                ' Alignment 1 centres the watermark on the displayed page centre, and gStateImagen
                ' draws it at 15% opacity.
                cb.ShowTextAligned(1, "COMPULSA", ancho / 2, alto / 2, 90 - Angulo)

                cb.EndText()
                cb.RestoreState()

                'COD PIE
                Dim imgPie As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(My.Resources.piers)
                Dim origenX As Double = (ancho - imgPie.Width * 0.75) / 2
                Dim ColorPie As BaseColor = BaseColor.BLACK
                imgPie.ScalePercent(75)
                imgPie.SetAbsolutePosition(origenX, 15)

                cb.AddImage(imgPie)
                cb.SaveState()
                cb.SetGState(gState)
                cb.SetColorFill(ColorPie)
                cb.BeginText()
                cb.SetFontAndSize(bf2, 7)
                Dim ancho_texto As Single = cb.GetEffectiveStringWidth(PieNotaLegal, True)
                cb.ShowTextAligned(0, PieNotaLegal, (ancho - ancho_texto) / 2, 70, 0)
                cb.EndText()
                cb.RestoreState()

                cb.SaveState()
                cb.SetGState(gState)
                cb.SetColorFill(ColorPie)
                cb.BeginText()
                cb.SetFontAndSize(bf1, 7)
                ' CStr formats the date and time with the current culture, unlike the fixed
                ' dd/MM/yyyy used in the stamp.
                Dim ancho_texto2 As Single = cb.GetEffectiveStringWidth(CStr(FechaCompulsa), True)
                cb.ShowTextAligned(0, CStr(FechaCompulsa), (ancho - ancho_texto2) / 2, 60, 0)
                cb.EndText()
                cb.RestoreState()
                ' A single signer row at height 40, just below the header at 50.
                Dim numerofirmante As Integer = 1

                cb.SaveState()
                cb.SetGState(gState)
                cb.SetColorFill(ColorPie)
                cb.BeginText()
                cb.SetFontAndSize(bf1, 7)
                cb.ShowTextAligned(0, "CARGO", origenX + 5, 50, 0)
                cb.ShowTextAligned(0, "NOMBRE", origenX + 110, 50, 0)
                cb.ShowTextAligned(0, "CERTID", origenX + 330, 50, 0)

                cb.EndText()
                cb.RestoreState()

                cb.SaveState()
                cb.SetGState(gState)
                cb.SetColorFill(ColorPie)
                cb.BeginText()
                cb.SetFontAndSize(bf3, 7)
                cb.ShowTextAligned(0, Cargo, origenX + 5, 50 - 10 * numerofirmante, 0)
                cb.ShowTextAligned(0, FirmadoPor, origenX + 110, 50 - 10 * numerofirmante, 0)
                cb.ShowTextAligned(0, idCertificado, origenX + 330, 50 - 10 * numerofirmante, 0)
                cb.EndText()
                cb.RestoreState()

                cb.SaveState()
                cb.SetGState(gState)
                cb.SetColorFill(ColorPie)
                cb.BeginText()
                cb.SetFontAndSize(bf2, 7)
                Dim ancho_direccioncoas As Single = cb.GetEffectiveStringWidth(Direccioncoas, True)
                cb.ShowTextAligned(0, Direccioncoas, (ancho - ancho_direccioncoas) / 2, 6, 0)
                cb.EndText()
                cb.RestoreState()
            Next

            'Datos meta datos del PDF
            Dim Metadatos As New NullValueDictionary(Of String, String)
            Metadatos.Add("Title", "Compulsa COEX " & NumeroCompulsa.ToString)

            'Estos datos no se usan: Están puestos para saber como inscribirlos
            Metadatos.Add("COMPULSA.IDCOMPULSA", NumeroCompulsa)
            Metadatos.Add("COMPULSA.COLEGIADO", Colegiado)
            Metadatos.Add("COMPULSA.USUARIO", Usuario)
            Metadatos.Add("COMPULSA.FECHACOMPULSA", FechaCompulsa.ToString("yyyy-MM-dd HH:mm:ss"))
            ' FECHALOCALEQUIPO records this machine's clock at the time of stamping.
            Metadatos.Add("COMPULSA.FECHALOCALEQUIPO", Now.ToString("yyyy-MM-dd HH:mm:ss"))
            Dim ipHostEntry As IPHostEntry
            ipHostEntry = Dns.GetHostEntry(Dns.GetHostName)
            Dim sistemaOperativo As String
            Dim direccionIP As String

            sistemaOperativo = My.Computer.Info.OSFullName


            ' IndexOf > 0 matches "Vista" anywhere after the first character. In that case the
            ' second address of the host entry is used, otherwise the first, and the list must
            ' hold that many addresses or the indexing throws.
            If sistemaOperativo.IndexOf("Vista") > 0 Then
                direccionIP = ipHostEntry.AddressList(1).ToString
            Else
                direccionIP = ipHostEntry.AddressList(0).ToString
            End If
            Metadatos.Add("COMPULSA.IP", direccionIP)
            Metadatos.Add("COMPULSA.NOMBREEQUIPO", My.Computer.Name)


            ' MoreInfo writes these keys into the PDF's info dictionary, including the custom
            ' COMPULSA keys.
            pdfStamper.MoreInfo = Metadatos
            pdfStamper.Close()
            pdfReader.Close()
            pdfReader.Dispose()


        Catch ex As Exception
            Throw New Exception(ex.Message + vbCrLf + ex.StackTrace, ex)
        End Try
    End Sub
#End Region

End Class
