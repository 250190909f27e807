' Base de las pruebas: una carpeta temporal por prueba, la cultura es-ES, la Label y la
' ProgressBar que pasa el programa, PDFs hechos con iTextSharp y la lectura de lo estampado.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public MustInherit Class Comun
    Implements IDisposable

    Public Const Sello As String = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAIAAACQd1PeAAAADElEQVR42mP4//8/AAX+Av4zEpUUAAAAAElFTkSuQmCC"
    Public ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "sellado-" + Guid.NewGuid().ToString("N"))
    Public ReadOnly Etiqueta As New Label
    Public ReadOnly Barra As New ProgressBar
    Public Tamaño As Rectangle = PageSize.A4
    Public ClavePropietario As String = Nothing

    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
        Directory.CreateDirectory(Carpeta)
    End Sub

    Public Function Ruta(Nombre As String) As String
        Return Path.Combine(Carpeta, Nombre)
    End Function

    ' Un PDF de Paginas paginas, cada una con "Contenido Nombre n", y marcadores "Titulo|pagina".
    Public Function CrearPdf(Nombre As String, Paginas As Integer, ParamArray Marcadores As String()) As String
        Dim Fichero As String = Ruta(Nombre)
        Dim doc As New Document(Tamaño, 5, 5, 5, 5)
        Dim w As PdfWriter = PdfWriter.GetInstance(doc, New FileStream(Fichero, FileMode.Create))
        If ClavePropietario IsNot Nothing Then w.SetEncryption(True, "", ClavePropietario, PdfWriter.AllowPrinting)
        doc.Open()
        For i As Integer = 1 To Paginas
            If i > 1 Then doc.NewPage()
            doc.Add(New Paragraph("Contenido " & Nombre & " " & i))
        Next
        If Marcadores.Length > 0 Then w.Outlines = Marcadores.Select(Function(m) Marcador(m.Split("|")(0), m.Split("|")(1) + " Fit")).ToList()
        doc.Close()
        Return Fichero
    End Function

    Public Shared Function Marcador(Titulo As String, Pagina As String, ParamArray Kids As INullValueDictionary(Of String, Object)()) As INullValueDictionary(Of String, Object)
        Dim m As New NullValueDictionary(Of String, Object)
        m.Add("Title", Titulo)
        m.Add("Action", "GoTo")
        m.Add("Page", Pagina)
        If Kids.Length > 0 Then m.Add("Kids", Kids.ToList())
        Return m
    End Function

    ' Los textos de cada pagina, tal como quedan en el contenido: "(texto)Tj".
    Public Shared Function Textos(Fichero As String) As String()
        Dim r As New PdfReader(Fichero)
        Dim t = Enumerable.Range(1, r.NumberOfPages).Select(Function(n) Text.Encoding.GetEncoding(28591).GetString(r.GetPageContent(n))).ToArray()
        r.Close()
        Return t
    End Function

    Public Shared Function Info(Fichero As String) As INullValueDictionary(Of String, String)
        Dim r As New PdfReader(Fichero)
        Info = r.Info
        r.Close()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Etiqueta.Dispose()
        Barra.Dispose()
        Directory.Delete(Carpeta, True)
    End Sub
End Class
