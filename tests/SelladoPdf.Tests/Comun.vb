' Lo que comparten las pruebas: una carpeta temporal, PDFs hechos con iTextSharp y la lectura
' de los textos estampados.
Public Class Comun
    Implements IDisposable

    Public ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "sellado-" + Guid.NewGuid().ToString("N"))
    Public ReadOnly Etiqueta As New Label
    Public ReadOnly Barra As New ProgressBar

    Public Sub New()
        Directory.CreateDirectory(Carpeta)
    End Sub

    Public Function Ruta(Nombre As String) As String
        Return Path.Combine(Carpeta, Nombre)
    End Function

    ' Un PDF A4 de Paginas paginas, cada una con su numero, y marcadores "Titulo|pagina".
    Public Function CrearPdf(Nombre As String, Paginas As Integer, ParamArray Marcadores As String()) As String
        Dim Fichero As String = Ruta(Nombre)
        Dim doc As New Document(PageSize.A4)
        Dim w As PdfWriter = PdfWriter.GetInstance(doc, New FileStream(Fichero, FileMode.Create))
        doc.Open()
        For i As Integer = 1 To Paginas
            If i > 1 Then doc.NewPage()
            doc.Add(New Paragraph("Contenido " & i))
        Next
        If Marcadores.Length > 0 Then w.Outlines = Marcadores.Select(Function(m) Marcador(m.Split("|")(0), m.Split("|")(1) + " Fit")).ToList()
        doc.Close()
        Return Fichero
    End Function

    Public Shared Function Marcador(Titulo As String, Pagina As String, ParamArray Kids As INullValueDictionary(Of String, Object)()) As INullValueDictionary(Of String, Object)
        Dim m As New NullValueDictionary(Of String, Object)
        m.Add("Title", Titulo)
        m.Add("Action", "GoTo")
        If Pagina <> "" Then m.Add("Page", Pagina)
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

    Public Sub Dispose() Implements IDisposable.Dispose
        Etiqueta.Dispose()
        Barra.Dispose()
        Directory.Delete(Carpeta, True)
    End Sub
End Class
