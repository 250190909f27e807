''' <summary>
''' Tests clSellado's bookmark helpers on bookmark trees built in memory with Comun.Marcador,
''' without any PDF. Paginas turns a whole tree into one "Title:Page[children]" string, so each
''' assertion checks every level at once.
''' </summary>
Public Class MarcadoresTests
    Private Shared Function Paginas(m As IEnumerable(Of INullValueDictionary(Of String, Object))) As String
        ' Children are rendered recursively, so an empty Kids list shows as "[]"; that is how the
        ' test sees a child that has been removed.
        Return String.Join(",", m.Select(Function(d) d("Title") & ":" & d("Page") & If(d("Kids") Is Nothing, "", "[" & Paginas(d("Kids")) & "]")))
    End Function

    <Fact>
    Public Sub BuscaPaginasNoSellablesQuitaLaMarcaYDesplazaLoAnterior()
        Dim m As IList(Of INullValueDictionary(Of String, Object)) = New List(Of INullValueDictionary(Of String, Object)) From {
            Comun.Marcador("A", "1 Fit"), Comun.Marcador("B", "2 Fit", Comun.Marcador("C", "3 Fit")),
            Comun.Marcador("Documentos NO sellables ", "5 Fit"), Comun.Marcador("D", "6 Fit")}
        Dim pagina As Integer

        ' With offset 2, the marker's own page "5 Fit" comes back unshifted as 5 and the marker is
        ' removed. Entries before it move by 2 (A 1→3, B 2→4, C 3→5), while D, which follows the
        ' marker, keeps 6.
        Assert.True(clSellado.BuscaPaginasNoSellables(m, pagina, 2))

        Assert.Equal(5, pagina)
        Assert.Equal("A:3 Fit,B:4 Fit[C:5 Fit],D:6 Fit", Paginas(m))

        ' Un hermano posterior con hijos sin marca no anula lo encontrado
        m = New List(Of INullValueDictionary(Of String, Object)) From {Comun.Marcador("E", "1 Fit", Comun.Marcador(" Solicitud visado urgente", "4 Fit")), Comun.Marcador("F", "2 Fit", Comun.Marcador("G", "3 Fit"))}
        ' Here the marker is a child of E and the offset is 0. E is left with an empty child list,
        ' and the later sibling F, whose children carry no marker, does not reset the page that
        ' was found.
        Assert.True(clSellado.BuscaPaginasNoSellables(m, pagina, 0))
        Assert.Equal(4, pagina)
        Assert.Equal("E:1 Fit[],F:2 Fit[G:3 Fit]", Paginas(m))

        pagina = 0
        ' Once the marker is gone, the search returns False and leaves pagina as the caller set
        ' it.
        Assert.False(clSellado.BuscaPaginasNoSellables(m, pagina, 0))
        Assert.Equal(0, pagina)
    End Sub

    <Fact>
    Public Sub AumentaPaginasBookmarkMueveTodasLasPaginas()
        Dim m As IList(Of INullValueDictionary(Of String, Object)) = New List(Of INullValueDictionary(Of String, Object)) From {
            Comun.Marcador("A", "1 Fit", Comun.Marcador("B", "2 Fit", Comun.Marcador("C", "3 XYZ 10 20"))), Comun.Marcador("D", "4 Fit")}

        ' An offset of 0 changes nothing, and the XYZ destination keeps its coordinates.
        clSellado.AumentaPaginasBookmark(m, 0)
        Assert.Equal("A:1 Fit[B:2 Fit[C:3 XYZ 10 20]],D:4 Fit", Paginas(m))

        ' A non-zero offset reaches every level of nesting. The XYZ destination is rewritten with
        ' only its page and type, and its coordinates are dropped.
        clSellado.AumentaPaginasBookmark(m, 3)
        Assert.Equal("A:4 Fit[B:5 Fit[C:6 XYZ]],D:7 Fit", Paginas(m))
    End Sub
End Class
