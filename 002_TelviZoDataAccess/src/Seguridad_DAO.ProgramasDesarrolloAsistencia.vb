' Registers or refreshes entries in a program catalog, with one shared function per screen or
' option: thirteen under eModulo.DESARROLLO and eight under eModulo.RegistroAsistencia. Every
' function fills an Erp_Programa_BE with an ePrograma code, a module and a description. It then
' asks Erp_Programa_DAO.Obtener_IdPrograma for the id stored under that code and module, and
' attaches a single detail granting the Super access type. Finally it calls Actualiza when that id
' is positive, or Nuevo otherwise. The functions share no fields, since each one builds its own
' entity and detail list, so they can be called in any order and independently of one another.
Imports System.Data.SqlClient
Imports TelviZo.DataAccess.MasterDB
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.General
Imports TelviZo.BusinessEntities.Definiciones
Imports System.Windows.Forms

Partial Public Class Seguridad_DAO


    ''' <summary>
    ''' Registers the option described as HISTORICO ORDEN DE PRODUCCION. The Boolean returned is
    ''' exactly what Actualiza or Nuevo returns; this function adds no logic on top of that value.
    ''' </summary>
    Public Shared Function btnHistoricoOP() As Boolean
        Try
            Dim ocEntidad As New Erp_Programa_BE
            With ocEntidad
                ' Codigo and IdModulo must be assigned before the lookup further down, because
                ' Obtener_IdPrograma is given these two properties of this same entity. Moving the
                ' lookup above them would query with their default values.
                .Codigo = ePrograma.btnHistoricoOP 'PROGRAMA ACTUAL
                .IdModulo = eModulo.DESARROLLO
                .Programa = "DESARROLLO - HISTORICO ORDEN DE PRODUCCION"
                ' The id returned here picks the write path. A stored value such as 17 makes the
                ' check below true, so the existing record is updated. A result of 0 sends the
                ' entity to Nuevo as a new program.
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ocEntidad.Codigo, ocEntidad.IdModulo)
                Dim ocDetalleBE As Erp_Programa_BE.DetalleBE
                ' A new list is created on every call, so detail rows built for one program never
                ' end up on another program's entity.
                Dim ocDetalles As New List(Of Erp_Programa_BE.DetalleBE)
                ocDetalleBE = New Erp_Programa_BE.DetalleBE
                ' Only one access level is attached, Super. Granting any other eTipoAcceso level
                ' would need another DetalleBE added to this list before Detalles is assigned.
                ocDetalleBE.IdAcceso = eTipoAcceso.Super
                ocDetalles.Add(ocDetalleBE)
                .Detalles = ocDetalles
                ' Any id of zero or below, not only exactly zero, is treated as not yet registered
                ' and goes to Nuevo.
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(ocEntidad)
                Else
                    Return Erp_Programa_DAO.Nuevo(ocEntidad)
                End If
            End With
        Catch ex As Exception
            ' Wrapping the error in a new Exception keeps only the message text. Callers receive
            ' the base Exception type, with the original exception not attached as an inner
            ' exception, so they can only catch Exception and read its Message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the option described as ANALISIS ORDEN DE DESARROLLO, using the same sequence of
    ''' assigning the key, looking up the id, attaching the detail and writing.
    ''' </summary>
    Public Shared Function btnAnalisisODs() As Boolean
        Try
            Dim ocEntidad As New Erp_Programa_BE
            With ocEntidad
                .Codigo = ePrograma.btnAnalisisODs
                .IdModulo = eModulo.DESARROLLO
                .Programa = "DESARROLLO - ANALISIS ORDEN DE DESARROLLO" 'DESCRIPCION DE TU PROGRAMA
                ' Both the code and the module are passed to the lookup, so changing either
                ' assignment above changes the key it searches with.
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ocEntidad.Codigo, ocEntidad.IdModulo)
                Dim ocDetalleBE As Erp_Programa_BE.DetalleBE
                Dim ocDetalles As New List(Of Erp_Programa_BE.DetalleBE)
                ocDetalleBE = New Erp_Programa_BE.DetalleBE
                ocDetalleBE.IdAcceso = eTipoAcceso.Super
                ocDetalles.Add(ocDetalleBE)
                .Detalles = ocDetalles
                ' The same entity object, now carrying its looked-up IdPrograma, is handed to
                ' whichever DAO call runs. On the update path the id found here goes along with
                ' it.
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(ocEntidad)
                Else
                    Return Erp_Programa_DAO.Nuevo(ocEntidad)
                End If
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the option described as REPORTE ORDEN DE DESARROLLO under the DESARROLLO module.
    ''' </summary>
    Public Shared Function btnRptOD() As Boolean
        Try
            Dim ocEntidad As New Erp_Programa_BE
            With ocEntidad
                .Codigo = ePrograma.btnRptOD
                .IdModulo = eModulo.DESARROLLO
                ' The Programa text travels with the entity to both Actualiza and Nuevo. It plays
                ' no part in the id lookup, which uses only Codigo and IdModulo.
                .Programa = "DESARROLLO - REPORTE ORDEN DE DESARROLLO" 'DESCRIPCION DE TU PROGRAMA
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ocEntidad.Codigo, ocEntidad.IdModulo)
                Dim ocDetalleBE As Erp_Programa_BE.DetalleBE
                Dim ocDetalles As New List(Of Erp_Programa_BE.DetalleBE)
                ocDetalleBE = New Erp_Programa_BE.DetalleBE
                ocDetalleBE.IdAcceso = eTipoAcceso.Super
                ocDetalles.Add(ocDetalleBE)
                .Detalles = ocDetalles
                ' Only one DAO call runs per invocation. The Return inside each branch leaves the
                ' function, so nothing after the If executes.
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(ocEntidad)
                Else
                    Return Erp_Programa_DAO.Nuevo(ocEntidad)
                End If
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the option described as REPORTE ORDEN DE PRODUCCION. The body differs from
    ''' btnRptOD only in the ePrograma member and the description text.
    ''' </summary>
    Public Shared Function btnRptOP() As Boolean
        Try
            Dim ocEntidad As New Erp_Programa_BE
            With ocEntidad
                .Codigo = ePrograma.btnRptOP
                .IdModulo = eModulo.DESARROLLO
                .Programa = "DESARROLLO - REPORTE ORDEN DE PRODUCCION" 'DESCRIPCION DE TU PROGRAMA
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ocEntidad.Codigo, ocEntidad.IdModulo)
                Dim ocDetalleBE As Erp_Programa_BE.DetalleBE
                Dim ocDetalles As New List(Of Erp_Programa_BE.DetalleBE)
                ocDetalleBE = New Erp_Programa_BE.DetalleBE
                ocDetalleBE.IdAcceso = eTipoAcceso.Super
                ocDetalles.Add(ocDetalleBE)
                ' Detalles is assigned the one-element list as a whole rather than appended to, so
                ' the entity carries exactly one detail when it reaches the DAO.
                .Detalles = ocDetalles
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(ocEntidad)
                Else
                    Return Erp_Programa_DAO.Nuevo(ocEntidad)
                End If
            End With
        Catch ex As Exception
            ' Any failure, whether from the id lookup or from the write, reaches this handler and
            ' is rethrown with the same message.
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Registers the option described as REPORTE COLECCIONES. Its ePrograma member,
    ''' btnReporteColecciones, is distinct from the btnColeccion member used by the collections
    ''' maintenance entry further down.
    ''' </summary>
    Public Shared Function btnReporteColecciones() As Boolean
        Try
            Dim ocEntidad As New Erp_Programa_BE
            With ocEntidad
                .Codigo = ePrograma.btnReporteColecciones
                .IdModulo = eModulo.DESARROLLO
                .Programa = "DESARROLLO - REPORTE COLECCIONES" 'DESCRIPCION DE TU PROGRAMA
                ' The lookup happens inside the With block, so ocEntidad.Codigo and the shorter
                ' .Codigo name the same property of the same object.
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ocEntidad.Codigo, ocEntidad.IdModulo)
                Dim ocDetalleBE As Erp_Programa_BE.DetalleBE
                Dim ocDetalles As New List(Of Erp_Programa_BE.DetalleBE)
                ocDetalleBE = New Erp_Programa_BE.DetalleBE
                ocDetalleBE.IdAcceso = eTipoAcceso.Super
                ocDetalles.Add(ocDetalleBE)
                .Detalles = ocDetalles
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(ocEntidad)
                Else
                    Return Erp_Programa_DAO.Nuevo(ocEntidad)
                End If
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    '------------------MANTENIMIENTO---------------------------------'

    Public Shared Function btnFase() As Boolean
        ' Registers the option described as MANTENIMIENTO FASES, the first entry after the
        ' maintenance banner. Like the report entries, it stays in the DESARROLLO module.
        Try
            Dim ocEntidad As New Erp_Programa_BE
            With ocEntidad
                .Codigo = ePrograma.btnFase
                .IdModulo = eModulo.DESARROLLO
                .Programa = "DESARROLLO - MANTENIMIENTO FASES" 'DESCRIPCION DE TU PROGRAMA
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ocEntidad.Codigo, ocEntidad.IdModulo)
                Dim ocDetalleBE As Erp_Programa_BE.DetalleBE
                Dim ocDetalles As New List(Of Erp_Programa_BE.DetalleBE)
                ocDetalleBE = New Erp_Programa_BE.DetalleBE
                ' The detail's IdAcceso is the only field set on it here. Any other DetalleBE
                ' fields keep whatever defaults the class gives them.
                ocDetalleBE.IdAcceso = eTipoAcceso.Super
                ocDetalles.Add(ocDetalleBE)
                .Detalles = ocDetalles
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(ocEntidad)
                Else
                    Return Erp_Programa_DAO.Nuevo(ocEntidad)
                End If
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the option described as MANTENIMIENTO RESPONSABLES, following the same
    ''' lookup-then-write sequence as the other DESARROLLO entries.
    ''' </summary>
    Public Shared Function btnResponsables() As Boolean
        Try
            Dim ocEntidad As New Erp_Programa_BE
            With ocEntidad
                .Codigo = ePrograma.btnResponsables 'PROGRAMA ACTUAL
                .IdModulo = eModulo.DESARROLLO
                .Programa = "DESARROLLO - MANTENIMIENTO RESPONSABLES"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ocEntidad.Codigo, ocEntidad.IdModulo)
                Dim ocDetalleBE As Erp_Programa_BE.DetalleBE
                Dim ocDetalles As New List(Of Erp_Programa_BE.DetalleBE)
                ocDetalleBE = New Erp_Programa_BE.DetalleBE
                ocDetalleBE.IdAcceso = eTipoAcceso.Super
                ocDetalles.Add(ocDetalleBE)
                .Detalles = ocDetalles
                ' When the lookup finds an existing id, the entity sent to Actualiza again carries
                ' a single Super detail, the same as on first registration.
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(ocEntidad)
                Else
                    Return Erp_Programa_DAO.Nuevo(ocEntidad)
                End If
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the option described as MANTENIMIENTO AUDITORES under the DESARROLLO module.
    ''' </summary>
    Public Shared Function btnAuditores() As Boolean
        Try
            Dim ocEntidad As New Erp_Programa_BE
            With ocEntidad
                .Codigo = ePrograma.btnAuditores 'PROGRAMA ACTUAL
                .IdModulo = eModulo.DESARROLLO
                .Programa = "DESARROLLO - MANTENIMIENTO AUDITORES"
                ' The lookup runs on every call, even when the program was registered earlier,
                ' because the write path depends on its result.
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ocEntidad.Codigo, ocEntidad.IdModulo)
                Dim ocDetalleBE As Erp_Programa_BE.DetalleBE
                Dim ocDetalles As New List(Of Erp_Programa_BE.DetalleBE)
                ocDetalleBE = New Erp_Programa_BE.DetalleBE
                ocDetalleBE.IdAcceso = eTipoAcceso.Super
                ocDetalles.Add(ocDetalleBE)
                .Detalles = ocDetalles
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(ocEntidad)
                Else
                    Return Erp_Programa_DAO.Nuevo(ocEntidad)
                End If
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the option described as MANTENIMIENTO COLECCIONES with ePrograma.btnColeccion.
    ''' Keeping this code separate from btnReporteColecciones gives the two options separate lookup
    ''' keys.
    ''' </summary>
    Public Shared Function btnColeccion() As Boolean
        Try
            Dim ocEntidad As New Erp_Programa_BE
            With ocEntidad
                .Codigo = ePrograma.btnColeccion 'PROGRAMA ACTUAL
                .IdModulo = eModulo.DESARROLLO
                .Programa = "DESARROLLO - MANTENIMIENTO COLECCIONES"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ocEntidad.Codigo, ocEntidad.IdModulo)
                Dim ocDetalleBE As Erp_Programa_BE.DetalleBE
                Dim ocDetalles As New List(Of Erp_Programa_BE.DetalleBE)
                ocDetalleBE = New Erp_Programa_BE.DetalleBE
                ocDetalleBE.IdAcceso = eTipoAcceso.Super
                ocDetalles.Add(ocDetalleBE)
                .Detalles = ocDetalles
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(ocEntidad)
                Else
                    Return Erp_Programa_DAO.Nuevo(ocEntidad)
                End If
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the option described as MANTENIMIENTO MARCAS PRODUCCION with ePrograma.btnMarcas.
    ''' </summary>
    Public Shared Function btnMarcas() As Boolean
        Try
            Dim ocEntidad As New Erp_Programa_BE
            With ocEntidad
                .Codigo = ePrograma.btnMarcas 'PROGRAMA ACTUAL
                .IdModulo = eModulo.DESARROLLO
                .Programa = "DESARROLLO - MANTENIMIENTO MARCAS PRODUCCION"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ocEntidad.Codigo, ocEntidad.IdModulo)
                Dim ocDetalleBE As Erp_Programa_BE.DetalleBE
                Dim ocDetalles As New List(Of Erp_Programa_BE.DetalleBE)
                ocDetalleBE = New Erp_Programa_BE.DetalleBE
                ocDetalleBE.IdAcceso = eTipoAcceso.Super
                ocDetalles.Add(ocDetalleBE)
                .Detalles = ocDetalles
                ' The positive-id check is the only thing deciding between update and insert. No
                ' other property of the entity is inspected.
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(ocEntidad)
                Else
                    Return Erp_Programa_DAO.Nuevo(ocEntidad)
                End If
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the option described as MANTENIMIENTO TALLERES. The function name is written
    ''' btntalleres while the enum member is btnTalleres. Visual Basic identifiers are not
    ''' case-sensitive, so callers can write either casing.
    ''' </summary>
    Public Shared Function btntalleres() As Boolean
        Try
            Dim ocEntidad As New Erp_Programa_BE
            With ocEntidad
                .Codigo = ePrograma.btnTalleres 'PROGRAMA ACTUAL
                .IdModulo = eModulo.DESARROLLO
                .Programa = "DESARROLLO - MANTENIMIENTO TALLERES"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ocEntidad.Codigo, ocEntidad.IdModulo)
                Dim ocDetalleBE As Erp_Programa_BE.DetalleBE
                Dim ocDetalles As New List(Of Erp_Programa_BE.DetalleBE)
                ocDetalleBE = New Erp_Programa_BE.DetalleBE
                ocDetalleBE.IdAcceso = eTipoAcceso.Super
                ocDetalles.Add(ocDetalleBE)
                .Detalles = ocDetalles
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(ocEntidad)
                Else
                    Return Erp_Programa_DAO.Nuevo(ocEntidad)
                End If
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the option described as MANTENIMIENTO PATRONISTAS with ePrograma.btnPatronistas,
    ''' in the DESARROLLO module.
    ''' </summary>
    Public Shared Function btnPatronistas() As Boolean
        Try
            Dim ocEntidad As New Erp_Programa_BE
            With ocEntidad
                .Codigo = ePrograma.btnPatronistas 'PROGRAMA ACTUAL
                .IdModulo = eModulo.DESARROLLO
                .Programa = "DESARROLLO - MANTENIMIENTO PATRONISTAS"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ocEntidad.Codigo, ocEntidad.IdModulo)
                Dim ocDetalleBE As Erp_Programa_BE.DetalleBE
                Dim ocDetalles As New List(Of Erp_Programa_BE.DetalleBE)
                ocDetalleBE = New Erp_Programa_BE.DetalleBE
                ocDetalleBE.IdAcceso = eTipoAcceso.Super
                ocDetalles.Add(ocDetalleBE)
                ' Detalles must be set before the If below, since both DAO calls receive the
                ' entity as it stands at that point.
                .Detalles = ocDetalles
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(ocEntidad)
                Else
                    Return Erp_Programa_DAO.Nuevo(ocEntidad)
                End If
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the option described as MANTENIMIENTO CARACTERISTICAS PRODUCCION. The function
    ''' name lacks the Produccion suffix carried by the enum member used below, so a search for the
    ''' enum member name will not match this function's name.
    ''' </summary>
    Public Shared Function btnCaracteristicas() As Boolean
        Try
            Dim ocEntidad As New Erp_Programa_BE
            With ocEntidad
                .Codigo = ePrograma.btnCaracteristicasProduccion 'PROGRAMA ACTUAL
                .IdModulo = eModulo.DESARROLLO
                .Programa = "DESARROLLO - MANTENIMIENTO CARACTERISTICAS PRODUCCION"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ocEntidad.Codigo, ocEntidad.IdModulo)
                Dim ocDetalleBE As Erp_Programa_BE.DetalleBE
                Dim ocDetalles As New List(Of Erp_Programa_BE.DetalleBE)
                ocDetalleBE = New Erp_Programa_BE.DetalleBE
                ocDetalleBE.IdAcceso = eTipoAcceso.Super
                ocDetalles.Add(ocDetalleBE)
                .Detalles = ocDetalles
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(ocEntidad)
                Else
                    Return Erp_Programa_DAO.Nuevo(ocEntidad)
                End If
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    'Registro de asistencia
    Public Shared Function Registro_Asistencia_Manual() As Boolean
        ' Registers the option described as REGISTRO DE ASISTENCIA MANUAL. It is the first of
        ' eight entries filed under eModulo.RegistroAsistencia instead of DESARROLLO.
        Try
            Dim ocEntidad As New Erp_Programa_BE
            With ocEntidad
                .Codigo = ePrograma.Registro_Asistencia_Manual
                ' The module value is part of the lookup key. The same kind of entity filed under
                ' RegistroAsistencia here is looked up separately from the DESARROLLO entries
                ' above.
                .IdModulo = eModulo.RegistroAsistencia
                .Programa = "REGISTRO DE ASISTENCIA - REGISTRO DE ASISTENCIA MANUAL"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ocEntidad.Codigo, ocEntidad.IdModulo)
                Dim ocDetalleBE As Erp_Programa_BE.DetalleBE
                Dim ocDetalles As New List(Of Erp_Programa_BE.DetalleBE)
                ocDetalleBE = New Erp_Programa_BE.DetalleBE
                ocDetalleBE.IdAcceso = eTipoAcceso.Super
                ocDetalles.Add(ocDetalleBE)
                .Detalles = ocDetalles
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(ocEntidad)
                Else
                    Return Erp_Programa_DAO.Nuevo(ocEntidad)
                End If
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Datos_Complementarios() As Boolean
        ' Registers the option described as DATOS COMPLEMENTARIOS under the RegistroAsistencia
        ' module.
        Try
            Dim ocEntidad As New Erp_Programa_BE
            With ocEntidad
                .Codigo = ePrograma.Datos_Complementarios
                .IdModulo = eModulo.RegistroAsistencia
                .Programa = "REGISTRO DE ASISTENCIA - DATOS COMPLEMENTARIOS"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ocEntidad.Codigo, ocEntidad.IdModulo)
                Dim ocDetalleBE As Erp_Programa_BE.DetalleBE
                Dim ocDetalles As New List(Of Erp_Programa_BE.DetalleBE)
                ocDetalleBE = New Erp_Programa_BE.DetalleBE
                ocDetalleBE.IdAcceso = eTipoAcceso.Super
                ocDetalles.Add(ocDetalleBE)
                .Detalles = ocDetalles
                ' With the lookup returning, for example, 0, Nuevo runs. With a result such as 42,
                ' Actualiza runs with IdPrograma set to 42.
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(ocEntidad)
                Else
                    Return Erp_Programa_DAO.Nuevo(ocEntidad)
                End If
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Asignar_Horario() As Boolean
        ' Registers the schedule-assignment option with ePrograma.Asignar_Horario in the
        ' RegistroAsistencia module.
        Try
            Dim ocEntidad As New Erp_Programa_BE
            With ocEntidad
                .Codigo = ePrograma.Asignar_Horario
                .IdModulo = eModulo.RegistroAsistencia
                ' The description is stored as written here. Editing it does not change the lookup
                ' key, which stays Codigo plus IdModulo.
                .Programa = "REGISTRO DE ASISTENCIA - ASISTNAR HORARIO"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ocEntidad.Codigo, ocEntidad.IdModulo)
                Dim ocDetalleBE As Erp_Programa_BE.DetalleBE
                Dim ocDetalles As New List(Of Erp_Programa_BE.DetalleBE)
                ocDetalleBE = New Erp_Programa_BE.DetalleBE
                ocDetalleBE.IdAcceso = eTipoAcceso.Super
                ocDetalles.Add(ocDetalleBE)
                .Detalles = ocDetalles
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(ocEntidad)
                Else
                    Return Erp_Programa_DAO.Nuevo(ocEntidad)
                End If
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Registrar_Horario() As Boolean
        ' Registers the option described as REGISTRAR HORARIO with ePrograma.Registrar_Horario,
        ' separate from the Asignar_Horario entry above.
        Try
            Dim ocEntidad As New Erp_Programa_BE
            With ocEntidad
                .Codigo = ePrograma.Registrar_Horario
                .IdModulo = eModulo.RegistroAsistencia
                .Programa = "REGISTRO DE ASISTENCIA - REGISTRAR HORARIO"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ocEntidad.Codigo, ocEntidad.IdModulo)
                Dim ocDetalleBE As Erp_Programa_BE.DetalleBE
                Dim ocDetalles As New List(Of Erp_Programa_BE.DetalleBE)
                ocDetalleBE = New Erp_Programa_BE.DetalleBE
                ocDetalleBE.IdAcceso = eTipoAcceso.Super
                ocDetalles.Add(ocDetalleBE)
                .Detalles = ocDetalles
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(ocEntidad)
                Else
                    Return Erp_Programa_DAO.Nuevo(ocEntidad)
                End If
            End With
        Catch ex As Exception
            ' The catch covers the entity build too, so even an error while assigning properties
            ' surfaces as a plain Exception with the original message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    'MANTENIMIENTO DE REGISTRO DE ASISTENCIA
    Public Shared Function RRHH_Division() As Boolean
        ' Registers the option described as MANTENIMIENTO ASISTENACIA - DIVISION. It starts the
        ' group of four RRHH_ maintenance entries, which all stay in the RegistroAsistencia
        ' module.
        Try
            Dim ocEntidad As New Erp_Programa_BE
            With ocEntidad
                .Codigo = ePrograma.RRHH_Division ' Codigo DEL MANTENIMIENTO DE  registro asistencia
                .IdModulo = eModulo.RegistroAsistencia
                .Programa = "MANTENIMIENTO ASISTENACIA - DIVISION"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ocEntidad.Codigo, ocEntidad.IdModulo)
                Dim ocDetalleBE As Erp_Programa_BE.DetalleBE
                Dim ocDetalles As New List(Of Erp_Programa_BE.DetalleBE)
                ocDetalleBE = New Erp_Programa_BE.DetalleBE
                ocDetalleBE.IdAcceso = eTipoAcceso.Super
                ocDetalles.Add(ocDetalleBE)
                .Detalles = ocDetalles
                ' The four RRHH_ functions share this branch unchanged. They differ only in the
                ' ePrograma member and the text after the dash in the description.
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(ocEntidad)
                Else
                    Return Erp_Programa_DAO.Nuevo(ocEntidad)
                End If
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the option described as MANTENIMIENTO ASISTENACIA - GERENCIA with
    ''' ePrograma.RRHH_Gerencia.
    ''' </summary>
    Public Shared Function RRHH_Gerencia() As Boolean
        Try
            Dim ocEntidad As New Erp_Programa_BE
            With ocEntidad
                .Codigo = ePrograma.RRHH_Gerencia ' Codigo DEL MANTENIMIENTO DE  registro asistencia
                .IdModulo = eModulo.RegistroAsistencia
                .Programa = "MANTENIMIENTO ASISTENACIA - GERENCIA"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ocEntidad.Codigo, ocEntidad.IdModulo)
                Dim ocDetalleBE As Erp_Programa_BE.DetalleBE
                Dim ocDetalles As New List(Of Erp_Programa_BE.DetalleBE)
                ocDetalleBE = New Erp_Programa_BE.DetalleBE
                ' As in the other entries, the Super access level is the only grant written for
                ' this program on both insert and update.
                ocDetalleBE.IdAcceso = eTipoAcceso.Super
                ocDetalles.Add(ocDetalleBE)
                .Detalles = ocDetalles
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(ocEntidad)
                Else
                    Return Erp_Programa_DAO.Nuevo(ocEntidad)
                End If
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the option described as MANTENIMIENTO ASISTENACIA - AREA with ePrograma.RRHH_Area.
    ''' </summary>
    Public Shared Function RRHH_Area() As Boolean
        Try
            Dim ocEntidad As New Erp_Programa_BE
            With ocEntidad
                .Codigo = ePrograma.RRHH_Area ' Codigo DEL MANTENIMIENTO DE  registro asistencia
                .IdModulo = eModulo.RegistroAsistencia
                .Programa = "MANTENIMIENTO ASISTENACIA - AREA"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ocEntidad.Codigo, ocEntidad.IdModulo)
                Dim ocDetalleBE As Erp_Programa_BE.DetalleBE
                Dim ocDetalles As New List(Of Erp_Programa_BE.DetalleBE)
                ocDetalleBE = New Erp_Programa_BE.DetalleBE
                ocDetalleBE.IdAcceso = eTipoAcceso.Super
                ocDetalles.Add(ocDetalleBE)
                .Detalles = ocDetalles
                ' Because the id is read from storage on each call rather than cached in a field,
                ' a record added by another process before this call is picked up here and
                ' updated.
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(ocEntidad)
                Else
                    Return Erp_Programa_DAO.Nuevo(ocEntidad)
                End If
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the option described as MANTENIMIENTO ASISTENACIA - CARGO with
    ''' ePrograma.RRHH_Cargo, the last entry in this class part.
    ''' </summary>
    Public Shared Function RRHH_Cargo() As Boolean
        Try
            Dim ocEntidad As New Erp_Programa_BE
            With ocEntidad
                .Codigo = ePrograma.RRHH_Cargo ' Codigo DEL MANTENIMIENTO DE  registro asistencia
                .IdModulo = eModulo.RegistroAsistencia
                .Programa = "MANTENIMIENTO ASISTENACIA - CARGO"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ocEntidad.Codigo, ocEntidad.IdModulo)
                Dim ocDetalleBE As Erp_Programa_BE.DetalleBE
                Dim ocDetalles As New List(Of Erp_Programa_BE.DetalleBE)
                ocDetalleBE = New Erp_Programa_BE.DetalleBE
                ocDetalleBE.IdAcceso = eTipoAcceso.Super
                ocDetalles.Add(ocDetalleBE)
                .Detalles = ocDetalles
                ' On this last entry, as on every other, a positive id selects Actualiza and any
                ' other value selects Nuevo.
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(ocEntidad)
                Else
                    Return Erp_Programa_DAO.Nuevo(ocEntidad)
                End If
            End With
        Catch ex As Exception
            ' The rethrow means this function never returns False on an exception. A False result
            ' can only come from Actualiza or Nuevo themselves.
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
