' Each job of Form1 against the update-site stand-in that ./probar starts on the folder $SITIO.
Public Class Form1Pruebas
    Implements IDisposable

    Private ReadOnly Sitio As String = Environment.GetEnvironmentVariable("SITIO")
    Private ReadOnly Instalados As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly Mensajes As New List(Of String)
    ''' <summary>
    ''' Ticks only while messages are pumped, which here means inside the DoEvents calls in Abrir
    ''' and Esperar, or inside the message loop a modal box runs while it is open; that loop is what
    ''' lets a box shown from a click get answered instead of blocking the test.
    ''' </summary>
    Private WithEvents Contestador As New Timer With {.Interval = 100}

    Public Sub New()
        ' With throwOnMissing set to False, removing the whole tree does nothing when the key is
        ' absent, so each test starts with no registered programs.
        Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\Alrara Soft", False)
        ' Emptying the served folder means only the programs a test creates with CrearPrograma are
        ' published.
        For Each Archivo As String In Directory.GetFiles(Sitio)
            File.Delete(Archivo)
        Next
        Contestador.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Contestador.Dispose()
    End Sub

    ' Answers every message box with No, keeping its text.
    Private Sub Contestador_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Contestador.Tick
        ' ToList takes a snapshot first, because answering a box closes it and changes OpenForms
        ' during the loop; any open form other than Form1 is treated as a message box.
        For Each Mensaje As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) Not TypeOf f Is PriteFen.Form1).ToList()
            ' The text is read by reflection from a private field named msgbox_text; a form
            ' without that field makes GetField return Nothing and this line throw.
            Mensajes.Add(Mensaje.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Mensaje))
            ' Setting DialogResult on a modal form closes it, and ShowDialog returns No to the
            ' code in Form1 that opened it.
            Mensaje.DialogResult = DialogResult.No
        Next
    End Sub

    ' Writes an empty program whose FileDescription is its name, with the given FileVersion.
    Private Shared Function CrearPrograma(ByVal Carpeta As String, ByVal Nombre As String, ByVal Version As String) As String
        ' With Save access and Carpeta given here, Save writes the file straight into that folder.
        Dim Ensamblado As AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName(Nombre), AssemblyBuilderAccess.Save, Carpeta)
        Ensamblado.SetCustomAttribute(New CustomAttributeBuilder(GetType(AssemblyTitleAttribute).GetConstructor({GetType(String)}), {Nombre}))
        Ensamblado.SetCustomAttribute(New CustomAttributeBuilder(GetType(AssemblyFileVersionAttribute).GetConstructor({GetType(String)}), {Version}))
        Ensamblado.DefineDynamicModule(Nombre, Nombre + ".exe")
        ' Builds the version resource from the two attributes set above, so they must be set
        ' first; FileVersionInfo reads FileVersion from this resource, both here and on the site.
        Ensamblado.DefineVersionInfoResource()
        Ensamblado.Save(Nombre + ".exe")
        Return Path.Combine(Carpeta, Nombre + ".exe")
    End Function

    Private Function Registrar(ByVal Nombre As String, ByVal Version As String) As String
        Dim Clave As RegistryKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\Alrara Soft\" + Nombre)
        Clave.SetValue("Ruta", CrearPrograma(Instalados, Nombre, Version))
        ' Flush writes the value out before the form, or a separate mono process, opens the key.
        Clave.Flush()
        Return Path.Combine(Instalados, Nombre + ".exe")
    End Function

    Private Shared Function Abrir() As PriteFen.Form1
        Dim Ventana As New PriteFen.Form1()
        Ventana.Show()
        ' Lets the form's opening messages run, and lets Contestador answer any box shown on
        ' opening, before the test continues.
        Application.DoEvents()
        Return Ventana
    End Function

    Private Shared Function Filas(ByVal Ventana As Form) As String()
        Return CType(Ventana.Controls("ListView1"), ListView).Items.Cast(Of ListViewItem)().Select(Function(i) String.Join("|", i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Take(3).Select(Function(s) s.Text)) + "|" + i.ForeColor.Name).ToArray()
    End Function

    Private Shared Sub Pulsar(ByVal Ventana As Form, ByVal Boton As String)
        ' PerformClick runs the Click handlers before returning, but work they start in the
        ' background may still be running, which is why the tests call Esperar.
        CType(Ventana.Controls(Boton), Button).PerformClick()
    End Sub

    Private Shared Sub Seleccionar(ByVal Ventana As Form, ByVal Programa As String)
        ' First throws when no row's text equals Programa.
        CType(Ventana.Controls("ListView1"), ListView).Items.Cast(Of ListViewItem)().First(Function(i) i.Text = Programa).Selected = True
    End Sub

    Private Shared Sub Esperar(ByVal Condicion As Func(Of Boolean))
        Dim Limite As Date = Date.Now.AddSeconds(30)
        ' Gives up after 30 seconds without failing, leaving the following asserts to report the
        ' problem; each pass pumps messages so the form and Contestador can run.
        While Not Condicion() AndAlso Date.Now < Limite
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    Private Shared Function Ejecutar(ByVal Argumento As String) As Process
        ' Quoting keeps a base directory that contains spaces as one argument.
        Return Process.Start("mono", """" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PriteFen.exe") + """ " + Argumento)
    End Function

    Private Shared Function Version(ByVal Archivo As String) As String
        Return FileVersionInfo.GetVersionInfo(Archivo).FileVersion
    End Function

    <Fact>
    Public Sub Inicio_RegistraPriteFenYListaLosProgramas()
        Registrar("Demo", "1.0.0.0")
        Using Ventana As PriteFen.Form1 = Abrir()
            Assert.Equal(Application.ExecutablePath, Registry.CurrentUser.OpenSubKey("SOFTWARE\Alrara Soft\PriteFen").GetValue("Ruta"))
            ' Two rows are expected: Demo and PriteFen's own entry, which opening the form
            ' registers.
            Assert.Equal(2, Filas(Ventana).Length)
            Assert.Contains("Demo|1.0.0.0||WindowText", Filas(Ventana))
        End Using
    End Sub

    <Fact>
    Public Sub BuscarActualizaciones_ComparaConElSitio()
        Registrar("Demo", "1.0.0.0")
        CrearPrograma(Sitio, "Demo", "2.0.0.0")
        Registrar("Igual", "1.0.0.0")
        CrearPrograma(Sitio, "Igual", "1.0.0.0")
        Registrar("Ausente", "1.0.0.0")
        Registrar("Diez", "9.0.0.0")
        CrearPrograma(Sitio, "Diez", "10.0.0.0")
        Using Ventana As PriteFen.Form1 = Abrir()
            Pulsar(Ventana, "ButtonBuscarAct")
            Assert.Contains("Demo|1.0.0.0|2.0.0.0|Red", Filas(Ventana))
            Assert.Contains("Igual|1.0.0.0|Actualizado|Green", Filas(Ventana))
            Assert.Contains("Ausente|1.0.0.0|NoDisponible|Orange", Filas(Ventana))
            Assert.Contains("Diez|9.0.0.0|10.0.0.0|Red", Filas(Ventana))
        End Using
    End Sub

    <Fact>
    Public Sub ActualizarSeleccionado_ReemplazaElPrograma()
        Dim Instalado As String = Registrar("Demo", "1.0.0.0")
        CrearPrograma(Sitio, "Demo", "2.0.0.0")
        Using Ventana As PriteFen.Form1 = Abrir()
            Pulsar(Ventana, "ButtonBuscarAct")
            Seleccionar(Ventana, "Demo")
            Pulsar(Ventana, "btnStartDownload")
            Esperar(Function() Mensajes.Count > 0)
            Assert.StartsWith("La actualizacion ha finalizado exitosamente", Mensajes.Single())
            Assert.Equal("Actualizado", Ventana.Controls("LabelStatus").Text)
            Assert.Equal("2.0.0.0", Version(Instalado))
            Assert.Contains("Demo|2.0.0.0||WindowText", Filas(Ventana))
        End Using
    End Sub

    <Fact>
    Public Sub ActualizarSeleccionado_AvisaDeLosErrores()
        Dim Demo As String = Registrar("Demo", "1.0.0.0")
        CrearPrograma(Sitio, "Demo", "2.0.0.0")
        Dim Otro As String = Registrar("Otro", "1.0.0.0")
        CrearPrograma(Sitio, "Otro", "2.0.0.0")
        Registrar("Ausente", "1.0.0.0")
        Using Ventana As PriteFen.Form1 = Abrir()
            ' Nothing is selected yet, which gives the first expected message; Ausente below gives
            ' the second, and the Demo update gives the third.
            Pulsar(Ventana, "btnStartDownload")
            Pulsar(Ventana, "ButtonBuscarAct")
            Seleccionar(Ventana, "Ausente")
            Pulsar(Ventana, "btnStartDownload")
            Seleccionar(Ventana, "Demo")
            Pulsar(Ventana, "btnStartDownload")
            Esperar(Function() Mensajes.Count = 3)
            ' A download that fails after a successful one must not install anything.
            File.Delete(Path.Combine(Sitio, "Otro.exe"))
            Seleccionar(Ventana, "Otro")
            Pulsar(Ventana, "btnStartDownload")
            Esperar(Function() Mensajes.Count = 4)
            Assert.Equal({"Selecciona el programa a Actualizar", "Este programa aun no es posible actualizar"}, Mensajes.Take(2))
            Assert.Equal("Descarga Fallida", Mensajes(3))
            Assert.Equal("1.0.0.0", Version(Otro))
            ' A program file that can't be deleted is kept, and the error shown.
            Process.Start("chattr", "+i " + Demo).WaitForExit()
            Seleccionar(Ventana, "Demo")
            Pulsar(Ventana, "btnStartDownload")
            ' No new box is counted for this attempt, so the button being enabled again marks its
            ' end.
            Esperar(Function() Ventana.Controls("btnStartDownload").Enabled)
            Process.Start("chattr", "-i " + Demo).WaitForExit()
            Assert.NotEqual("Actualizado", Ventana.Controls("LabelStatus").Text)
            Assert.True(File.Exists(Demo))
        End Using
    End Sub

    <Fact>
    Public Sub LineaDeComandos_ActualizaElProgramaYSeCierra()
        Dim Instalado As String = Registrar("Demo", "1.0.0.0")
        CrearPrograma(Sitio, "Demo", "2.0.0.0")
        ' Given a download address as its argument, PriteFen must update the registered Demo and
        ' exit on its own within 60 seconds.
        Using Programa As Process = Ejecutar("http://www.vendor.example/descargas/Demo.exe")
            Assert.True(Programa.WaitForExit(60000))
        End Using
        Assert.Equal("2.0.0.0", Version(Instalado))
    End Sub

    <Fact>
    Public Sub LineaDeComandos_NoDescargaUnProgramaNoRegistrado()
        CrearPrograma(Sitio, "Demo", "2.0.0.0")
        Using Programa As Process = Ejecutar("http://www.vendor.example/descargas/Demo.exe")
            ' With Demo not registered, the process is expected to be still running after 5
            ' seconds, and is then killed.
            Assert.False(Programa.WaitForExit(5000))
            Programa.Kill()
        End Using
        ' Nothing may have been downloaded into the folder named by the temp variable.
        Assert.False(File.Exists(Path.Combine(Environment.GetEnvironmentVariable("temp"), "Demo.exe")))
    End Sub

End Class
