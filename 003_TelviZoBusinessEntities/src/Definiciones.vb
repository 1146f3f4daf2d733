Imports System.Globalization
Imports System.Text

''' <summary>
''' Common definitions: the enums of access types and search kinds, and the helpers that write
''' dates and value lists into SQL text, clean free text, encode stored passwords, spell amounts
''' in words and name this machine. It is a module, so its members are reached as Definiciones.X,
''' or bare wherever TelviZo.BusinessEntities is imported.
''' </summary>
Public Module Definiciones

#Region "Fechas"

    ''' <summary>
    ''' Date and time as a SQL Server literal that reads the same under any language setting:
    ''' yyyyMMdd HH:mm:ss. Its first eight characters are the yyyymmdd form (style 112) that many
    ''' queries compare as text.
    ''' </summary>
    Public Function MiFecha(ByVal Fecha As Date) As String
        Return Fecha.ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Creation date of an asynchronous sale, with milliseconds: yyyyMMdd HH:mm:ss.fff.
    ''' </summary>
    Public Function MiFechaAsincrono(ByVal Fecha As Date) As String
        Return Fecha.ToString("yyyyMMdd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Day first, with hour and minute: dd/MM/yyyy HH:mm (so "25/12/1990 00:00").
    ''' </summary>
    Public Function MiFechaDDMMYYY(ByVal Fecha As Date) As String
        Return Fecha.ToString("dd/MM/yyyy HH:mm", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Day first, with the full time, for log lines: dd/MM/yyyy HH:mm:ss.
    ''' </summary>
    Public Function MiFechaDDMMYYYYHora(ByVal Fecha As Date) As String
        Return Fecha.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Issue date of an electronic document: yyyy-MM-dd.
    ''' </summary>
    Public Function MiFechaYYYYMMDD(ByVal Fecha As Date) As String
        Return Fecha.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
    End Function

#End Region

#Region "Texto"

    ''' <summary>
    ''' Builds the condition that limits Campo of Tabla to the given values:
    ''' "AND tabla.campo IN ('a','b')" (or "WHERE ..." when Con_And is False). Tipo "S" writes the
    ''' values as quoted text, "I" as numbers. No values, or only empty ones, give "".
    ''' </summary>
    Public Function Concatenar(ByVal Valores() As String, ByVal Tabla As String, ByVal Campo As String, ByVal Con_And As Boolean, ByVal Tipo As String) As String
        If Valores Is Nothing Then Return ""
        Dim Lista As New List(Of String)
        For Each Valor As String In Valores
            If String.IsNullOrEmpty(Valor) Then Continue For
            If Tipo = "I" Then
                Lista.Add(Val(Valor).ToString(CultureInfo.InvariantCulture))
            Else
                Lista.Add("'" & Valor.Replace("'", "''") & "'")
            End If
        Next
        If Lista.Count = 0 Then Return ""
        Return If(Con_And, "AND ", "WHERE ") & Tabla & "." & Campo & " IN (" & String.Join(",", Lista) & ")"
    End Function

    ''' <summary>
    ''' Free text made safe to place between quotes in SQL text: apostrophes are dropped, line
    ''' breaks and tabs become spaces, and the ends are trimmed. Nothing stays Nothing.
    ''' </summary>
    Public Function TextoLimpio(ByVal Texto As String) As String
        If Texto Is Nothing Then Return Nothing
        Return Texto.Replace("'", "").Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ").Trim()
    End Function

    ''' <summary>
    ''' Name of this machine, recorded with every movement.
    ''' </summary>
    Public Function Maquina() As String
        Return Environment.MachineName
    End Function

#End Region

#Region "Claves"

    ' Stored form of a password or connection datum: the text reversed, with every printable
    ' ASCII character (space to "~") moved DesplazamientoClave places forward within that range.
    ' Other characters stay as they are. ClaveMostrar undoes it.
    Private Const DesplazamientoClave As Integer = 7

    ''' <summary>
    ''' Stored form of a password (what sys_usuarios.clave holds and UsuarioDAO.Verificar compares).
    ''' </summary>
    Public Function ClaveCrear(ByVal Clave As String) As String
        Return Desplazar(Clave, DesplazamientoClave)
    End Function

    ''' <summary>
    ''' Plain text of a value stored with ClaveCrear. Nothing or an empty value gives "".
    ''' </summary>
    Public Function ClaveMostrar(ByVal Clave As String) As String
        Return Desplazar(Clave, -DesplazamientoClave)
    End Function

    Private Function Desplazar(ByVal Texto As String, ByVal Pasos As Integer) As String
        If String.IsNullOrEmpty(Texto) Then Return ""
        Dim Resultado As New StringBuilder(Texto.Length)
        For i As Integer = Texto.Length - 1 To 0 Step -1
            Dim Codigo As Integer = AscW(Texto(i))
            If Codigo >= 32 AndAlso Codigo <= 126 Then
                Codigo = 32 + ((Codigo - 32 + Pasos) Mod 95 + 95) Mod 95
            End If
            Resultado.Append(ChrW(Codigo))
        Next
        Return Resultado.ToString()
    End Function

#End Region

#Region "Numeros en letras"

    Private ReadOnly Unidades() As String = {"", "UNO", "DOS", "TRES", "CUATRO", "CINCO", "SEIS", "SIETE", "OCHO", "NUEVE", "DIEZ",
        "ONCE", "DOCE", "TRECE", "CATORCE", "QUINCE", "DIECISEIS", "DIECISIETE", "DIECIOCHO", "DIECINUEVE", "VEINTE",
        "VEINTIUNO", "VEINTIDOS", "VEINTITRES", "VEINTICUATRO", "VEINTICINCO", "VEINTISEIS", "VEINTISIETE", "VEINTIOCHO", "VEINTINUEVE"}
    Private ReadOnly Decenas() As String = {"", "", "", "TREINTA", "CUARENTA", "CINCUENTA", "SESENTA", "SETENTA", "OCHENTA", "NOVENTA"}
    Private ReadOnly Centenas() As String = {"", "CIENTO", "DOSCIENTOS", "TRESCIENTOS", "CUATROCIENTOS", "QUINIENTOS", "SEISCIENTOS", "SETECIENTOS", "OCHOCIENTOS", "NOVECIENTOS"}

    ''' <summary>
    ''' An amount in Spanish words as printed on invoices: the whole part in words and the cents as
    ''' a fraction, e.g. "100" gives "CIEN CON 00/100" and "1521.5" gives
    ''' "MIL QUINIENTOS VEINTIUNO CON 50/100". The text is read as a number of the current culture,
    ''' and the cents are rounded to two places.
    ''' </summary>
    Public Function Numeros_Letras(ByVal Numero As String) As String
        Dim Importe As Decimal = Math.Round(Math.Abs(CDec(Numero)), 2, MidpointRounding.AwayFromZero)
        Dim Entero As Decimal = Decimal.Truncate(Importe)
        Dim Centimos As Integer = CInt((Importe - Entero) * 100)
        Dim Letras As String = If(Entero = 0, "CERO", EnLetras(Entero))
        Return Letras & " CON " & Centimos.ToString("00") & "/100"
    End Function

    Private Function EnLetras(ByVal Numero As Decimal) As String
        If Numero >= 1000000000000D Then
            Return Grupo(Decimal.Truncate(Numero / 1000000000000D), "BILLON", "BILLONES") & Resto(Numero Mod 1000000000000D)
        End If
        If Numero >= 1000000D Then
            Return Grupo(Decimal.Truncate(Numero / 1000000D), "MILLON", "MILLONES") & Resto(Numero Mod 1000000D)
        End If
        If Numero >= 1000D Then
            Dim Miles As Decimal = Decimal.Truncate(Numero / 1000D)
            Return If(Miles = 1, "MIL", Apocope(Centenar(CInt(Miles))) & " MIL") & Resto(Numero Mod 1000D)
        End If
        Return Centenar(CInt(Numero))
    End Function

    ' "UN MILLON", "VEINTIUN MILLONES": the count before a noun loses its final O.
    Private Function Grupo(ByVal Cantidad As Decimal, ByVal Singular As String, ByVal Plural As String) As String
        If Cantidad = 1 Then Return "UN " & Singular
        Return Apocope(EnLetras(Cantidad)) & " " & Plural
    End Function

    Private Function Resto(ByVal Numero As Decimal) As String
        If Numero = 0 Then Return ""
        Return " " & EnLetras(Numero)
    End Function

    Private Function Apocope(ByVal Texto As String) As String
        If Texto.EndsWith("UNO") Then Return Texto.Substring(0, Texto.Length - 1)
        Return Texto
    End Function

    ' 0 to 999.
    Private Function Centenar(ByVal Numero As Integer) As String
        If Numero = 100 Then Return "CIEN"
        Dim Texto As String = Centenas(Numero \ 100)
        Dim Dos As Integer = Numero Mod 100
        Dim Decena As String
        If Dos < 30 Then
            Decena = Unidades(Dos)
        Else
            Decena = Decenas(Dos \ 10) & If(Dos Mod 10 > 0, " Y " & Unidades(Dos Mod 10), "")
        End If
        Return (Texto & " " & Decena).Trim()
    End Function

#End Region

#Region "Enumeraciones"

    ''' <summary>
    ''' Access types of a program (erp_programa_det.idacceso). Consultar, the one every program
    ''' registers, is 1; the others only need distinct values.
    ''' </summary>
    Public Enum eTipoAcceso
        Consultar = 1
        Menu = 2
        Importar = 3
        Exportar_Lista = 4
        Agregar = 5
        Modificar = 6
        Auditoria = 7
        Exportar = 8
        Eliminar = 9
        Resolver_Pendientes = 10
        Cambiar_CCostos = 11
        Ajustar = 12
        Cambiar_Cabecera = 13
        Aplicar_Filtros = 14
        Editar = 15
        Anular_Id = 16
        Anular_Documento = 17
        Configurar_Pago_Detraccion = 18
        Generar_Archivo = 19
        Aprobar = 20
        Crear_Nuevo_Registro = 21
        Liquidar_Detraccion = 22
        Regularizar_Detraccion = 23
        Inicio = 24
        Imprimir = 25
        ListadoReportes = 26
        Configurar = 27
        Nuevo = 28
        Cancelar = 29
        ConsultaNumeroOC = 30
        Enviar = 31
        Desaprobar = 32
        VerOrdenMRP = 33
        CambiarMoneda = 34
        ModificarOC = 35
        CerrarCambiarEstadoOC = 36
        FacturarOC = 37
        IngresarPedido = 38
        TraerPedidosCliente = 39
        ConfirmarRecepcionCliente = 40
        ReimprimirCertificado = 41
        ReImprimirOC = 42
        simularOC = 43
        generarOC = 44
        Detallado = 45
        AprobarCambio = 46
        Actualizar = 47
        Anular = 48
        Autorizar = 49
        Propiedades = 50
        ExportarExcel = 51
        SalidaImportaciones = 52
        VER = 53
        CLP = 54
        COPIAR = 55
        LIBERACION_DE_RESERVAS = 56
        RECEPCION_OC = 57
        CONTABILIZAR = 58
        GES = 59
        EXCEL = 60
        RESERVAR = 61
        ADJUNTAR = 62
        Consulta = 63
        _Auxiliar_de_Programa = 64
        Evaluar = 65
        vSoloFaltantes = 66
        NroCopiasFicha = 67
        Codigo_alterno = 68
        Codigo_alterno1 = 69
        Secreto = 70
        BtnMostarDeshabilitados = 71
        BtnMailAdelante = 72
        BtnEditar = 73
        BtnEliminar = 74
        BtnImprimir = 75
        BtnProductosProgramados = 76
        BtnAutorizar = 77
        BtnTracking = 78
        Visualiza = 79
        Activar = 80
        Definir_Requerimientos = 81
        Definir_Costos = 82
        Listado = 83
        Edicion = 84
        Bajas = 85
        Historial = 86
        Eliminacion = 87
        Calculado = 88
        ListadoEmpleado = 89
        AplicarPagos = 90
        Adelantos = 91
        Cancelacion = 92
        Reportes = 93
        Leer = 94
        Visualizar = 95
        Accesos = 96
        Parametros = 97
        ActParametros = 98
        Lectura = 99
        ListaPrecios = 100
        CierreMasivo = 101
        ProsFor = 102
        ACTUALIZA_PRECIOS = 103
        BUSCAR = 104
        ACTUALIZA_COSTO = 105
        NO_ACTUALIZA_PRECIO_VENTA = 106
        PARA_VENTA_DIRECTA = 107
        VER_DETALLE = 108
        Gerencial = 109
        crear = 110
        fechaSistema = 111
        Full = 112
        Super = 113
        Editar_Tarifas_Polos = 114
        Editar_Stock_Minimo = 115
        Nuevo_prfx_del_producto = 116
        Maestro_Productos = 117
        Habilitar_Modificar_Nombre = 118
        SubirExcel = 119
        Procesar = 120
        Comprobante = 121
        Gestionar = 122
        GrabarMasivo = 123
        EliminarMasivo = 124
        Control_de_Solo_Lectura = 125
        Exportar_Consulta = 126
        Asociar_a_Contratos = 127
        Control_de_Solicitudes = 128
        Cierre_ADM = 129
        Autorizacion_Extorno = 130
        Notificar_Solicitud_Perdida = 131
        Recibir = 132
        Tran_Solicitud_Recibir_Anteriores = 133
        Acceso_Al_Programa = 134
        Cierre_Definitivo = 135
        Reversar = 136
        Ver_Documentos_Registrados = 137
        Revision_Automatica = 138
        REVERTIR = 139
        ELIMINAR_X_REFERENCIA = 140
        CONTROL_PENDIENTES = 141
        JUSTIFICAR = 142
        INICIALIZAR_ESTADO = 143
        RECOMPRA = 144
        PROGRAMAR = 145
        Acceso_Lectura = 146
        Cobrar = 147
        Pagar = 148
        AgregarPagos = 149
        Mayorizar = 150
        LibroContableCierreAnioContabilidad = 151
        LibroAperturaAnioContabilidad = 152
        Visualizador_de_Documento = 153
        Reporte = 154
        DetalleCuentamáximo = 155
        ADMINISTRADOR_SISTEMA = 156
        CAMBIAR_FECHA = 157
    End Enum

    Public Enum eTipoBusqueda
        Codigo = 1
        Auxiliar = 2
        NumeroIdentidad = 3
        Todos = 4
        codigointerno = 5
        descripcion = 6
        codigocompra = 7
        Barras = 8
        Cadena = 9
        CodigoBarra = 10
        Mixta = 11
        Ambos = 12
        Cod_de_Barra = 13
        CodigoProducto = 14
        Producto = 15
        CodigoBarras = 16
        Todo = 17
        Codigo_Barras = 18
        Por_Codigo_Producto = 19
        Por_Descripcion_Producto = 20
        Por_Codigo_EAN13 = 21
        Mixto = 22
        intIdPersona = 23
        strPersona = 24
        strNumDoc = 25
        Codigo_Producto = 26
        Codigo_Compra = 27
        Codigo_CompraProducto = 28
        Codigo_de_Barra = 29
    End Enum

    ''' <summary>
    ''' States shown by name (codigo_estado / idestado): 1 active, 5 voided.
    ''' </summary>
    Public Enum eEstado
        ACTIVO = 1
        ANULADO = 5
    End Enum

    Public Enum eMeses
        Enero = 1
        Febrero = 2
        Marzo = 3
        Abril = 4
        Mayo = 5
        Junio = 6
        Julio = 7
        Agosto = 8
        Setiembre = 9
        Octubre = 10
        Noviembre = 11
        Diciembre = 12
    End Enum

    ''' <summary>
    ''' Audit movement kinds (auditoria_movimientos.idestado): 1 new, 2 change.
    ''' </summary>
    Public Enum eMovimiento_Auditoria
        Ingresado = 1
        Editado = 2
    End Enum

    Public Enum eAccionAuditoria
        Creacion = 1
        Modificacion = 2
    End Enum

    ''' <summary>
    ''' Picture kinds of the imagenes table (idtipo); admissions store theirs as 1.
    ''' </summary>
    Public Enum eTipoImagen
        Admision = 1
    End Enum

    ''' <summary>
    ''' Query template kinds (erp_plantilla_consultas.idtipo).
    ''' </summary>
    Public Enum eTipoConsulta
        Consulta = 1
    End Enum

#End Region

End Module
