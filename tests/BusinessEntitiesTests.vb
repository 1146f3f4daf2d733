Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports TelviZo.BusinessEntities
Imports Xunit

''' <summary>
''' The rules of TelviZo.BusinessEntities that the jobs rest on: the stored password form, dates in
''' SQL text, amounts in words, the INI file and the named connection strings.
''' They read the process-wide connection strings that the library tests switch, hence the collection.
''' </summary>
<Collection("Programa")>
Public Class BusinessEntitiesTests

    ''' <summary>
    ''' UsuarioDAO.Verificar compares ClaveCrear's output with sys_usuarios.clave, so the same
    ''' password must always give the same stored form, and ClaveMostrar must give it back.
    ''' </summary>
    <Fact>
    Public Sub ClaveCrearEsEstableYClaveMostrarLaDevuelve()
        Dim Guardada As String = Definiciones.ClaveCrear("Secreta 123~")

        Assert.NotEqual("Secreta 123~", Guardada)
        Assert.Equal(Guardada, Definiciones.ClaveCrear("Secreta 123~"))
        Assert.Equal("Secreta 123~", Definiciones.ClaveMostrar(Guardada))
        Assert.Equal("", Definiciones.ClaveMostrar(Nothing))
    End Sub

    ''' <summary>
    ''' MiFecha goes between quotes in SQL text and its first 8 characters are compared as
    ''' yyyymmdd, whatever the culture of the machine.
    ''' </summary>
    <Fact>
    Public Sub MiFechaEscribeUnLiteralSqlIndependienteDeLaCultura()
        Dim Cultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PE")
            Dim Texto As String = Definiciones.MiFecha(New Date(2024, 3, 5, 14, 7, 9))

            Assert.Equal("20240305 14:07:09", Texto)
            Assert.Equal("20240305", Left(Texto, 8))
        Finally
            Thread.CurrentThread.CurrentCulture = Cultura
        End Try
    End Sub

    <Theory>
    <InlineData(100, "CIEN CON 00/100")>
    <InlineData(101, "CIENTO UNO CON 00/100")>
    <InlineData(21000, "VEINTIUN MIL CON 00/100")>
    <InlineData(1000000, "UN MILLON CON 00/100")>
    <InlineData(2501.5, "DOS MIL QUINIENTOS UNO CON 50/100")>
    <InlineData(0.75, "CERO CON 75/100")>
    Public Sub NumerosLetrasEscribeElImporteEnPalabras(Importe As Double, Esperado As String)
        Assert.Equal(Esperado, Definiciones.Numeros_Letras(CStr(Importe)))
    End Sub

    ''' <summary>
    ''' IniGet finds the key of its section (names without regard to case) and falls back to the
    ''' default for a missing key or file.
    ''' </summary>
    <Fact>
    Public Sub IniGetLeeLaClaveOUsaElPredeterminado()
        Dim Ruta As String = Path.Combine(Path.GetTempPath(), "telvizo_" & Guid.NewGuid().ToString("N") & ".ini")
        File.WriteAllLines(Ruta, {"[Otra]", "TIEMPO_VENTA_DESCARGA=99", "; comentario", "[configuracion]", " tiempo_venta_descarga = 30 "})
        Try
            Dim Ini As New cIniArray

            Assert.Equal("30", Ini.IniGet(Ruta, "Configuracion", "TIEMPO_VENTA_DESCARGA", ""))
            Assert.Equal("X", Ini.IniGet(Ruta, "Configuracion", "BOTONES_PRODUCCION", "X"))
            Assert.Equal("X", Ini.IniGet(Ruta & ".no", "Configuracion", "TIEMPO_VENTA_DESCARGA", "X"))
        Finally
            File.Delete(Ruta)
        End Try
    End Sub

    ''' <summary>
    ''' Conexion hands out the connection string of the name asked for, LOCAL when none is named,
    ''' and fails naming a connection string that the configuration lacks.
    ''' </summary>
    <Fact>
    Public Sub ConexionDevuelveLaCadenaDelNombre()
        Assert.Contains("Initial Catalog=torberio_central;", General.Conexion("CENTRAL"))
        Assert.Contains("Initial Catalog=torberio;", General.Conexion())
        Dim Falla As Exception = Assert.ThrowsAny(Of Exception)(Function() General.Conexion("NO_EXISTE"))
        Assert.Contains("NO_EXISTE", Falla.Message)
    End Sub

End Class
