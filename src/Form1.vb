Imports Microsoft.Win32
Imports System.Net

Public Class Form1
    ''' <summary>
    ''' Last download percentage, written by client_ProgressChanged and read by
    ''' client_DownloadCompleted, which installs the file only when this reached exactly 100.
    ''' </summary>
    Dim Porcentaje As Double

    ''' <summary>
    ''' Full path of the executable to replace; the completion handler deletes it and moves the new
    ''' copy into its place.
    ''' </summary>
    Dim RutaProg As String
    Dim Temp As String = Environment.GetEnvironmentVariable("temp")
    Dim NombProg As String
    ''' <summary>
    ''' Set only when the form starts a download from a URL argument; together with MostrarM it
    ''' decides whether the form closes silently after updating.
    ''' </summary>
    Dim AutoAct As Boolean
    ''' <summary>
    ''' True when a second command-line argument is present; it forces the completion dialog even
    ''' for updates started from a URL argument.
    ''' </summary>
    Dim MostrarM As Boolean

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = Application.ProductName & " " & Application.ProductVersion
        Dim args() As String
        ' Sizes the array to at least three slots, so args(0) and args(1) can be read with no
        ' arguments given; unfilled slots stay Nothing, which IsNullOrEmpty treats as empty.
        ReDim args(Math.Max(2, My.Application.CommandLineArgs.Count - 1))
        For i = 0 To My.Application.CommandLineArgs.Count - 1
            args(i) = My.Application.CommandLineArgs(i)
        Next
        If Not String.IsNullOrEmpty(args(1)) Then
            MostrarM = True
        End If

        ' Records this executable's own path under its product name, so ObtenerProgramas lists
        ' this program beside the others registered under the same parent key.
        WriteSubKeyValue(Registry.CurrentUser, "SOFTWARE\Alrara Soft\" + Application.ProductName, "Ruta", Application.ExecutablePath, RegistryValueKind.String)
        ListView1.View = View.Details
        ListView1.MultiSelect = False
        ListView1.FullRowSelect = True
        ListView1.HideSelection = False
        ListView1.Columns.Add("Nombre de Programa", 160, HorizontalAlignment.Left)
        ListView1.Columns.Add("Version Instalada", 100, HorizontalAlignment.Left)
        ListView1.Columns.Add("Version Disponible", 100, HorizontalAlignment.Left)

        ObtenerProgramas()

        ' This argument runs an update check against the list that ObtenerProgramas just filled.
        If args(0) = "-buscaractualizaciones" Then
            BuscarActualizacion_Click(sender, e)
        End If

        If Not String.IsNullOrEmpty(args(0)) Then
            If args(0).Contains("http") Then
                LabelStatus.Text = "Conectando..."
                ' The program name comes from the last URL segment: "Mi%20Prog.exe" becomes "Mi
                ' Prog", which must match a registry subkey name for the path lookup below.
                NombProg = args(0).Substring(args(0).LastIndexOf("/") + 1)
                NombProg = NombProg.Replace(".exe", "")
                NombProg = NombProg.Replace("%20", " ")

                ' ReadRegistryValue returns an empty string when the key or value is missing, so
                ' File.Exists fails and the update stops.
                RutaProg = ReadRegistryValue(Registry.CurrentUser, "Software\Alrara Soft\" + NombProg, "Ruta", Nothing)

                If Not System.IO.File.Exists(RutaProg) Then
                    MsgBox("El Programa que intenta actualizar no existe", MsgBoxStyle.Exclamation)
                    Exit Sub
                End If

                AutoAct = True

                Application.DoEvents()
                Dim client As New WebClient()
                AddHandler client.DownloadProgressChanged, AddressOf client_ProgressChanged
                AddHandler client.DownloadFileCompleted, AddressOf client_DownloadCompleted
                ' The download runs asynchronously; the buttons stay disabled until
                ' client_DownloadCompleted turns them back on.
                client.DownloadFileAsync(New Uri(args(0)), Temp + "\" + NombProg + ".exe")

                btnStartDownload.Text = "Descarga en Progreso"
                btnStartDownload.Enabled = False
                ButtonBuscarAct.Enabled = False

            End If

        End If

    End Sub

    ''' <summary>
    ''' Opens the subkey for writing, creating it when it is absent, then stores the value. Returns
    ''' True on success; on any exception it shows the message and returns False.
    ''' </summary>
    Public Function WriteSubKeyValue(ByVal MainKey As RegistryKey, ByVal sKey As String, ByVal sKeyName As String, _
    ByVal oNameValue As Object, ByVal RegType As RegistryValueKind) As Boolean
        Try
            Dim oRegkey As RegistryKey
            oRegkey = MainKey.OpenSubKey(sKey, True)
            If oRegkey Is Nothing Then
                oRegkey = MainKey.CreateSubKey(sKey, RegistryKeyPermissionCheck.Default)
            End If
            oRegkey.SetValue(sKeyName, oNameValue, RegType)
            oRegkey.Close()

            WriteSubKeyValue = True
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error: No se puede escribir el registro", _
                        MessageBoxButtons.OK, MessageBoxIcon.Error)
            WriteSubKeyValue = False
        End Try
    End Function
    ''' <summary>
    ''' Returns the value as text, or an empty string if the key or value is missing or any step
    ''' throws. oNameValue also receives the raw value; callers here pass Nothing.
    ''' </summary>
    Public Function ReadRegistryValue(ByVal MainKey As RegistryKey, ByVal sKey As String, ByVal sKeyName As String, _
        ByRef oNameValue As Object) As String
        Dim sTemp1 As String = ""
        Dim oRegKey As RegistryKey
        Try
            oRegKey = MainKey.OpenSubKey(sKey, True)
            oNameValue = oRegKey.GetValue(sKeyName)
            oRegKey.Close()
            sTemp1 = oNameValue.ToString
        Catch ex As Exception

        End Try
        Return sTemp1

    End Function

    Sub ObtenerProgramas()
        Dim rkParent As Microsoft.Win32.RegistryKey
        Dim itmListViewRow As ListViewItem

        ' Each subkey under this parent is one registered program whose "Ruta" value gives its
        ' executable path.
        rkParent = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Alrara Soft")

        For Each skName As String In rkParent.GetSubKeyNames()

            Dim Ruta As String
            Dim NombrePrograma As String

            'Intenta obtener version especificada o la predeterminada
            On Error Resume Next

            NombrePrograma = skName

            Ruta = ReadRegistryValue(Registry.CurrentUser, "Software\Alrara Soft\" + NombrePrograma, "Ruta", Nothing)

            Dim myFileVersionInfo As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(Ruta)
            If Err.Number <> 0 Then Continue For
            ' The row shows the file description, installed version, an empty "available" cell and
            ' the full file name. With only three columns, the fourth cell is hidden, but
            ' btnStartDownload reads it as the path.
            itmListViewRow = Me.ListView1.Items.Add(myFileVersionInfo.FileDescription)
            itmListViewRow.SubItems.Add(myFileVersionInfo.FileVersion)
            itmListViewRow.SubItems.Add("")
            itmListViewRow.SubItems.Add(myFileVersionInfo.FileName)

        Next
        rkParent.Close()


    End Sub

    Private Sub client_ProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)
        Dim bytesIn As Double = e.BytesReceived
        Dim bytesTotal As Double = e.TotalBytesToReceive
        ' When the server sends no length, TotalBytesToReceive is negative; using the received
        ' count as total makes the percentage 100.
        If bytesTotal < 0 Then bytesTotal = bytesIn
        ' For example, 512 of 2048 bytes gives 25, shown as "25%(0 KB/2 KB)" and set on the
        ' progress bar.
        Porcentaje = bytesIn / bytesTotal * 100

        LabelStatus.Text = Math.Truncate(Porcentaje) & "%(" & Math.Truncate(bytesIn / 1024) & " KB/" & bytesTotal / 1024 & " KB)"
        ProgressBar1.Value = Math.Truncate(Porcentaje)
    End Sub

    Private Sub btnStartDownload_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStartDownload.Click
        If ListView1.SelectedItems.Count = 0 Then
            MsgBox("Selecciona el programa a Actualizar")
            Exit Sub
        End If
        Dim index As Integer = ListView1.SelectedIndices(0)
        If (index < 0) Then
            MsgBox("Error")
        End If

        ' BuscarActualizacion_Click writes "NoDisponible" here for programs the server reports as
        ' not available.
        If ListView1.Items(index).SubItems(2).Text = "NoDisponible" Then
            MsgBox("Este programa aun no es posible actualizar", MsgBoxStyle.Information)
            Exit Sub
        End If

        RutaProg = ListView1.Items(index).SubItems(3).Text
        ' The row text is the file description, and the download URL and temp file name are built
        ' from it.
        NombProg = ListView1.Items(index).Text
        Porcentaje = 0
        LabelStatus.Text = "Conectando..."
        Application.DoEvents()

        Dim client As New WebClient()
        AddHandler client.DownloadProgressChanged, AddressOf client_ProgressChanged
        AddHandler client.DownloadFileCompleted, AddressOf client_DownloadCompleted
        client.DownloadFileAsync(New Uri("http://www.vendor.example/descargas/" + NombProg + ".exe"), Temp + "\" + NombProg + ".exe")

        btnStartDownload.Text = "Descarga en Progreso"
        btnStartDownload.Enabled = False
        ButtonBuscarAct.Enabled = False

    End Sub

    Private Sub client_DownloadCompleted(ByVal sender As Object, ByVal e As ComponentModel.AsyncCompletedEventArgs)
        ' Installs only if the last progress event reached 100% and the download reported no
        ' error; otherwise the failure branch resets the buttons.
        If Porcentaje = 100 And e.Error Is Nothing Then
            Try
                LabelStatus.Text = "Actualizando Programa..."
                btnStartDownload.Text = "Actualizando Programa..."
                Application.DoEvents()

                Dim ArrayProc As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcesses()
                Dim Proceso As System.Diagnostics.Process
                ' Process names carry no ".exe", so this matches running copies of the program and
                ' ends them to release the executable file.
                For Each Proceso In ArrayProc
                    If Proceso.ProcessName = NombProg Then
                        Proceso.Kill()
                    End If
                Next

                ' The download is first copied beside the target as ".nuevo", so the target is
                ' removed only after the new file is in place.
                System.IO.File.Copy(Temp + "\" + NombProg + ".exe", RutaProg + ".nuevo", True)

                ' A just-killed process may still hold the file, so deletion is retried every 100
                ' ms; on the 50th failure (about 5 seconds) the exception goes to the outer Catch.
                Dim Intentos As Integer = 0
                While True
                    Try
                        System.IO.File.Delete(RutaProg)
                        Exit While
                    Catch ex As Exception
                        Intentos += 1
                        If Intentos = 50 Then Throw
                        Threading.Thread.Sleep(100)
                    End Try
                End While

                System.IO.File.Move(RutaProg + ".nuevo", RutaProg)

                Intentos = 0
                ' Removing the temp download is retried the same way, but giving up after 50 tries
                ' is silent.
                While Intentos < 50
                    Try
                        System.IO.File.Delete(Temp + "\" + NombProg + ".exe")
                        Exit While
                    Catch ex As Exception
                        Intentos += 1
                        Threading.Thread.Sleep(100)
                    End Try
                End While

                LabelStatus.Text = "Actualizado"
                btnStartDownload.Text = "Actualizar Seleccionado"
                btnStartDownload.Enabled = True
                ButtonBuscarAct.Enabled = True
                ListView1.Items.Clear()
                ' Rebuilds the list so the installed version column shows the new file's version.
                ObtenerProgramas()

                ' An update started from a URL argument closes the form without asking, unless a
                ' second argument asked for the message.
                If AutoAct And Not MostrarM Then
                    Close()
                Else

                    Dim myresult As DialogResult = MessageBox.Show("La actualizacion ha finalizado exitosamente" + vbCrLf + vbCrLf + "¿Desesas Ejecutar el programa?", "Terminado", MessageBoxButtons.YesNo)
                    If myresult = Windows.Forms.DialogResult.Yes Then
                        Process.Start(RutaProg)
                        Close()
                    End If
                End If


            Catch ex As Exception
                LabelStatus.Text = ex.Message
                btnStartDownload.Enabled = True
                ButtonBuscarAct.Enabled = True
                btnStartDownload.Text = "Actualizar Seleccionado"
            End Try
        Else
            MsgBox("Descarga Fallida", MsgBoxStyle.Exclamation)
            LabelStatus.Text = "Descarga Fallida"
            btnStartDownload.Text = "Actualizar Seleccionado(s)"
            btnStartDownload.Enabled = True
            ButtonBuscarAct.Enabled = True
        End If

    End Sub

    Private Sub BuscarActualizacion_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonBuscarAct.Click
        LabelStatus.Text = "Buscando Actualizaciones..."
        Application.DoEvents()
        ListView1.Items.Clear()
        ObtenerProgramas()


        Dim Respuesta As String
        Dim Instalada As Version = Nothing
        Dim Disponible As Version = Nothing

        For Each Programa As ListViewItem In Me.ListView1.Items
            Respuesta = Nothing
            On Error Resume Next
            ' Asks the server for the latest version of each program by its listed name; with
            ' errors resumed, a failed request leaves the reply Nothing and the loop continues.
            Respuesta = getPageSource("http://www.vendor.example/updates/?Programa=" + Programa.Text)
            ' An exact text match means up to date; "NoExiste" and "1" both mark the program as
            ' not available.
            If Programa.SubItems(1).Text = Respuesta Then
                Programa.ForeColor = Color.Green
                Programa.SubItems(2).Text = "Actualizado"
            Else
                If Respuesta = "NoExiste" Then
                    Programa.ForeColor = Color.Orange
                    Programa.SubItems(2).Text = "NoDisponible"
                Else
                    If Respuesta = "1" Then
                        Programa.ForeColor = Color.Orange
                        Programa.SubItems(2).Text = "NoDisponible"
                    Else
                        If Version.TryParse(Programa.SubItems(1).Text, Instalada) AndAlso Version.TryParse(Respuesta, Disponible) AndAlso Instalada < Disponible Then
                            Programa.ForeColor = Color.Red
                            Programa.SubItems(2).Text = Respuesta
                            btnStartDownload.Enabled = True
                            ButtonBuscarAct.Enabled = True
                        End If
                    End If
                End If
            End If

        Next
        LabelStatus.Text = "Terminado"
    End Sub

    ''' <summary>
    ''' Downloads the whole reply as a string synchronously, so the interface waits for each
    ''' request; any exception reaches the caller.
    ''' </summary>
    Private Function getPageSource(ByVal URL As String) As String
        Dim wc As New WebClient
        getPageSource = wc.DownloadString(URL)
        wc.Dispose()
    End Function

    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click

    End Sub


    Private Sub LinkLabel1_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        ' The link label's text is handed to the shell, which opens it with its default handler.
        System.Diagnostics.Process.Start(LinkLabel1.Text)
    End Sub

End Class
