' Stand-in for the vendor's update site (www.vendor.example), which cannot be had here.
' Uso: mono SitioActualizaciones.exe <puerto> <carpeta>; PriteFen reaches it through http_proxy.
' /updates/?Programa=N answers the FileVersion of <carpeta>/N.exe, or "NoExiste" when there is none;
' /descargas/N.exe sends that file with its length, or 404.

Module SitioActualizaciones

    Sub Main(ByVal args() As String)
        Dim Carpeta As String = args(1)
        Dim Servidor As New HttpListener()
        Servidor.Prefixes.Add("http://*:" + args(0) + "/")
        Servidor.Start()
        While True
            Dim Contexto As HttpListenerContext = Servidor.GetContext()
            Dim Ruta As String = Contexto.Request.Url.LocalPath
            Dim Respuesta As Byte() = Nothing
            If Ruta.StartsWith("/updates/") Then
                Dim Archivo As String = Path.Combine(Carpeta, Contexto.Request.QueryString("Programa") + ".exe")
                Dim Version As String = "NoExiste"
                If File.Exists(Archivo) Then Version = FileVersionInfo.GetVersionInfo(Archivo).FileVersion
                Respuesta = Text.Encoding.UTF8.GetBytes(Version)
            ElseIf Ruta.StartsWith("/descargas/") AndAlso File.Exists(Path.Combine(Carpeta, Path.GetFileName(Ruta))) Then
                Respuesta = File.ReadAllBytes(Path.Combine(Carpeta, Path.GetFileName(Ruta)))
            End If
            If Respuesta Is Nothing Then
                Contexto.Response.StatusCode = 404
            Else
                Contexto.Response.ContentLength64 = Respuesta.Length
                Contexto.Response.OutputStream.Write(Respuesta, 0, Respuesta.Length)
            End If
            Contexto.Response.Close()
        End While
    End Sub

End Module
