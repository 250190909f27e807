' Stand-in for ComponentAce ZipForge, a commercial ZIP component that is not published in a
' registry. Only the members that clSellado calls, doing the work through System.IO.Compression.

Namespace ComponentAce.Compression.Archiver
    Public Class ArchiveItem
        Public FileName As String
    End Class
End Namespace

Namespace ComponentAce.Compression.ZipForge
    Public Class ZipForge
        Public FileName As String
        Public BaseDir As String
        Private Archivo As ZipArchive
        Private Mascara As Regex
        Private Siguiente As Integer

        'Abre el zip de FileName para leerlo; FileMode.Create empieza uno vacio
        Public Sub OpenArchive(Optional Modo As FileMode = FileMode.Open)
            If Modo = FileMode.Create Then
                Archivo = New ZipArchive(New FileStream(FileName, Modo), ZipArchiveMode.Create)
            Else
                Archivo = New ZipArchive(New FileStream(FileName, Modo, FileAccess.Read), ZipArchiveMode.Read)
            End If
        End Sub

        Public Function FindFirst(Mascara As String, Item As ArchiveItem) As Boolean
            Me.Mascara = ExpresionMascara(Mascara)
            Siguiente = 0
            Return FindNext(Item)
        End Function

        Public Function FindNext(Item As ArchiveItem) As Boolean
            While Siguiente < Archivo.Entries.Count
                Dim Entrada As ZipArchiveEntry = Archivo.Entries(Siguiente)
                Siguiente += 1
                If Entrada.Name <> "" And Mascara.IsMatch(Entrada.FullName) Then
                    Item.FileName = Entrada.FullName
                    Return True
                End If
            End While
            Return False
        End Function

        'Extrae en BaseDir las entradas que casan con la mascara, con su ruta relativa
        Public Sub ExtractFiles(Mascara As String)
            Dim Expresion As Regex = ExpresionMascara(Mascara)
            For Each Entrada As ZipArchiveEntry In Archivo.Entries
                If Entrada.Name <> "" And Expresion.IsMatch(Entrada.FullName) Then
                    Dim Destino As String = Path.Combine(BaseDir, Entrada.FullName)
                    Directory.CreateDirectory(Path.GetDirectoryName(Destino))
                    Entrada.ExtractToFile(Destino, True)
                End If
            Next
        End Sub

        'Añade el fichero con su nombre relativo a BaseDir
        Public Sub AddFiles(Fichero As String)
            Dim Nombre As String = Path.GetFileName(Fichero)
            If BaseDir <> "" And Fichero.StartsWith(BaseDir) Then Nombre = Fichero.Substring(BaseDir.Length).TrimStart("\"c, "/"c)
            Archivo.CreateEntryFromFile(Fichero, Nombre.Replace("\", "/"))
        End Sub

        Public Sub CloseArchive()
            If Archivo IsNot Nothing Then Archivo.Dispose()
            Archivo = Nothing
        End Sub

        ' * y ? como comodines; "*.*" casa con todo
        Private Shared Function ExpresionMascara(Mascara As String) As Regex
            If Mascara = "*.*" Then Mascara = "*"
            Return New Regex("^" + Regex.Escape(Mascara).Replace("\*", ".*").Replace("\?", ".") + "$", RegexOptions.IgnoreCase)
        End Function
    End Class
End Namespace
