' Registers or refreshes entries in the program catalog, one shared function per screen or report,
' each with the access kinds that entry exposes. Every function fills an Erp_Programa_BE with a
' fixed code, module id and display title. It then asks Erp_Programa_DAO.Obtener_IdPrograma for
' the id stored under that code and module pair and attaches a freshly built list of DetalleBE
' rows, one per eTipoAcceso value. A positive id sends the entity to Erp_Programa_DAO.Actualiza
' and any other id to Erp_Programa_DAO.Nuevo, and that call's Boolean is returned unchanged. The
' functions share no state, so they can be called in any order or repeated.
Imports TelviZo.BusinessEntities.Definiciones
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports System.Windows.Forms
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.VisualBasic
Partial Public Class Seguridad_DAO
    
    ' **************************** FINANZAS ***************************


    Public Shared Function Man_Agente_Retencion_Finanzas() As Boolean
        ' Builds the catalog entry for code 2134 in module 23 with three access kinds. Every other
        ' function in this class has this same layout and differs only in code, module, title and
        ' access list, so a change to the shape here belongs in all of them.
        Try
            ' oPrograma is local and new on each call, so nothing from an earlier call, such as a
            ' previous Detalles list or id, carries over into this one.
            Dim oPrograma As New Erp_Programa_BE
            Dim oAccesos As Erp_Programa_BE.DetalleBE
            ' oLista starts empty on each call, so the access set handed to the DAO is exactly the
            ' entries added below; a kind whose Add is removed from this code is simply absent
            ' from what gets passed on.
            Dim oLista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                ' Codigo together with IdModulo is the key given to the lookup. If either value
                ' changes, the lookup is made for the new pair, and unless that pair returns a
                ' positive id the call goes to Nuevo instead of Actualiza.
                .Codigo = 2134
                .IdModulo = 23
                ' The title is only set on the entity and passed along; it plays no part in the
                ' lookup, so renaming it does not change whether Actualiza or Nuevo is chosen.
                .Programa = "MANTENIMIENTO DE AGENTES DE RETENCION"
                ' The lookup reads .Codigo and .IdModulo through the With block, so it has to stay
                ' after both assignments. Moved above them, it would query with whatever those
                ' properties held when the entity was created instead of 2134 and 23.
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)

                ' A new DetalleBE is created before every Add. Reusing one instance would put the
                ' same object in the list three times, and since the last assignment wins, every
                ' entry would then read Exportar_Lista.
                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Consultar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Importar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Exportar_Lista
                oLista.Add(oAccesos)

                ' At this point the list holds Consultar, Importar and Exportar_Lista in that
                ' order, and that is the set attached to the entity.
                .Detalles = oLista
            End With
            ' Only a strictly positive id counts as existing; 0 and negative ids both go to Nuevo.
            ' For example, if the lookup returns 57, Actualiza receives the entity with IdPrograma
            ' 57; if it returns 0, Nuevo receives it with IdPrograma 0.
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                ' oPrograma still carries the non-positive id the lookup returned, together with
                ' code, module, title and details.
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If
        Catch ex As Exception
            ' The rethrow builds a new System.Exception from the message text alone; the original
            ' exception type and stack trace are not attached. Code above this layer therefore
            ' cannot catch, for instance, a SqlException by type and sees only the message.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Same registration as the retention agents entry, with the identical three access kinds
    ''' Consultar, Importar and Exportar_Lista, but under code 2135.
    ''' </summary>
    Public Shared Function Man_Agente_Percepcion_Finanzas() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oAccesos As Erp_Programa_BE.DetalleBE
            Dim oLista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = 2135
                .IdModulo = 23
                .Programa = "MANTENIMIENTO DE AGENTES DE PERCEPCION"
                ' Codes 2134 and 2135 share module 23, so the code is the only part of the lookup
                ' key that separates them; giving both functions the same code would make both
                ' resolve to the same IdPrograma.
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Consultar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Importar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Exportar_Lista
                oLista.Add(oAccesos)

                .Detalles = oLista
            End With
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers code 2136 under module 27 rather than 23, with only two access kinds, Consultar
    ''' and Exportar_Lista, and no Agregar or Modificar entry.
    ''' </summary>
    Public Shared Function Con_Analisis_Gasto_Proyecto_Contabilidad() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oAccesos As Erp_Programa_BE.DetalleBE
            Dim oLista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = 2136
                .IdModulo = 27
                .Programa = "ANALISIS DE GASTO POR PROYECTO"
                ' Because the module is part of the key, the pair looked up here is 2136 and 27; a
                ' row stored under 2136 with any other module is not what this lookup asks for.
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Consultar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Exportar_Lista
                oLista.Add(oAccesos)

                .Detalles = oLista
            End With
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Code 2137 in module 23 gets five access kinds: Consultar, Agregar, Modificar, Exportar_Lista
    ''' and Auditoria, with no Eliminar or Importar entry.
    ''' </summary>
    Public Shared Function Man_Detraccion_Tipo_Bien_Servicio_Finanzas() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oAccesos As Erp_Programa_BE.DetalleBE
            Dim oLista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = 2137
                .IdModulo = 23
                .Programa = "MANTENIMIENTO DE DETRACCIONES"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Consultar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Agregar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Modificar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Exportar_Lista
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Auditoria
                oLista.Add(oAccesos)

                .Detalles = oLista
            End With
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Code 2138 in module 27 uses Exportar rather than Exportar_Lista as its second access. The
    ''' two are separate eTipoAcceso values, so swapping one for the other changes which right is
    ''' passed on.
    ''' </summary>
    Public Shared Function Rpt_Mayor_Analitico_Contabilidad() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oAccesos As Erp_Programa_BE.DetalleBE
            Dim oLista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = 2138
                .IdModulo = 27
                .Programa = "REPORTE DE MAYOR ANALITICO"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Consultar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Exportar
                oLista.Add(oAccesos)

                .Detalles = oLista
            End With
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same two accesses as code 2138, Consultar and Exportar, registered under code 2139 in module
    ''' 27.
    ''' </summary>
    Public Shared Function Rpt_Diario_General_Contabilidad() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oAccesos As Erp_Programa_BE.DetalleBE
            Dim oLista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = 2139
                .IdModulo = 27
                .Programa = "REPORTE DE LIBRO DIARIO GENERAL"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Consultar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Exportar
                oLista.Add(oAccesos)

                .Detalles = oLista
            End With
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Code 2140 carries ten access kinds, one fewer than code 2145; Aplicar_Filtros is the only
    ''' kind that function has and this one lacks.
    ''' </summary>
    Public Shared Function Tran_Liquidacion_Finanzas() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oAccesos As Erp_Programa_BE.DetalleBE
            Dim oLista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = 2140
                .IdModulo = 23
                .Programa = "LIQUIDACION DE DOCUMENTOS"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Consultar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Agregar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Modificar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Eliminar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Exportar_Lista
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Auditoria
                oLista.Add(oAccesos)

                ' Resolver_Pendientes, Exportar, Cambiar_CCostos and Ajustar follow Auditoria.
                ' Exportar_Lista above and Exportar here are both listed because they are distinct
                ' values.
                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Resolver_Pendientes
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Exportar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Cambiar_CCostos
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Ajustar
                oLista.Add(oAccesos)

                .Detalles = oLista
            End With
            ' Nothing checks how many entries were built, so a dropped Add in the block above
            ' would quietly leave that kind out of the entity sent to Actualiza or Nuevo.
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Code 2141 in module 23 is the only entry in this class that grants Cambiar_Cabecera. Its
    ''' other kinds are Consultar, Agregar, Exportar_Lista and Auditoria, and it has no Modificar.
    ''' </summary>
    Public Shared Function Tran_Movimiento_Cuenta_Banco_Saldo_Inicial_Finanzas() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oAccesos As Erp_Programa_BE.DetalleBE
            Dim oLista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = 2141
                .IdModulo = 23
                .Programa = "MOVIMIENTOS DE SALDOS INICIALES"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Consultar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Agregar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Cambiar_Cabecera
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Exportar_Lista
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Auditoria
                oLista.Add(oAccesos)

                .Detalles = oLista
            End With
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Code 2142 in module 23 has just Consultar and Exportar_Lista. The blank line before the
    ''' lookup does not change the required order; the lookup still follows the Codigo and IdModulo
    ''' assignments.
    ''' </summary>
    Public Shared Function Pro_Exportar_Cars_Finanzas() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oAccesos As Erp_Programa_BE.DetalleBE
            Dim oLista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = 2142
                .IdModulo = 23
                .Programa = "EXPORTAR A CARS"

                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Consultar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Exportar_Lista
                oLista.Add(oAccesos)

                .Detalles = oLista
            End With
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Code 2143 is the only entry in this class under module 20. Its five accesses are the same as
    ''' those of codes 2137, 2146 and 2147.
    ''' </summary>
    Public Shared Function Man_Plantilla_Administrador() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oAccesos As Erp_Programa_BE.DetalleBE
            Dim oLista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = 2143
                .IdModulo = 20
                .Programa = "MANTENIMIENTO DE PLANTILLAS"

                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Consultar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Agregar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Modificar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Exportar_Lista
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Auditoria
                oLista.Add(oAccesos)

                .Detalles = oLista
            End With
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Code 2144 has five access kinds, none of them Agregar, Modificar or Eliminar: Consultar,
    ''' Exportar_Lista, Auditoria, Aplicar_Filtros and Exportar.
    ''' </summary>
    Public Shared Function Tran_Provision_Retencion_Finanzas() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oAccesos As Erp_Programa_BE.DetalleBE
            Dim oLista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = 2144
                .IdModulo = 23
                .Programa = "REGISTRO DE RETENCIONES"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Consultar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Exportar_Lista
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Auditoria
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                ' Aplicar_Filtros appears only here and in code 2145 within this class.
                oAccesos.IdAcceso = eTipoAcceso.Aplicar_Filtros
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Exportar
                oLista.Add(oAccesos)

                .Detalles = oLista
            End With
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Code 2145 holds the largest list in this class, eleven access kinds: the ten of code 2140
    ''' plus Aplicar_Filtros, placed between Resolver_Pendientes and Exportar.
    ''' </summary>
    Public Shared Function Tran_Provision_Letra_X_Pagar_Finanzas() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oAccesos As Erp_Programa_BE.DetalleBE
            Dim oLista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = 2145
                .IdModulo = 23
                .Programa = "REGISTRO DE LETRAS POR PAGAR"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Consultar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Agregar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Modificar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Eliminar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Exportar_Lista
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Auditoria
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Resolver_Pendientes
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Aplicar_Filtros
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Exportar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Cambiar_CCostos
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Ajustar
                oLista.Add(oAccesos)

                .Detalles = oLista
            End With
            ' For example, a second run of this function after a successful Nuevo goes to
            ' Actualiza whenever the lookup for 2145 and 23 then returns a positive id.
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Code 2146 and the next function, code 2147, are both in module 23 with identical access
    ''' lists, so the code value alone keeps their lookups apart.
    ''' </summary>
    Public Shared Function Man_Plan_Contable_Tipo_Anexo_Finanzas() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oAccesos As Erp_Programa_BE.DetalleBE
            Dim oLista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = 2146
                .IdModulo = 23
                .Programa = "MANTENIMIENTO DE TIPOS DE ANEXO DEL PLAN CONTABLE"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Consultar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Agregar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Modificar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Exportar_Lista
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Auditoria
                oLista.Add(oAccesos)

                .Detalles = oLista
            End With
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' With no shared state, this function and the one for code 2146 can run in either order; each
    ''' resolves its own id from its own code and module pair before choosing Actualiza or Nuevo.
    ''' </summary>
    Public Shared Function Man_Plan_Contable_Anexo_Finanzas() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oAccesos As Erp_Programa_BE.DetalleBE
            Dim oLista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = 2147
                .IdModulo = 23
                .Programa = "MANTENIMIENTO DE ANEXOS DEL PLAN CONTABLE"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Consultar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Agregar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Modificar
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Exportar_Lista
                oLista.Add(oAccesos)

                oAccesos = New Erp_Programa_BE.DetalleBE
                oAccesos.IdAcceso = eTipoAcceso.Auditoria
                oLista.Add(oAccesos)

                .Detalles = oLista
            End With
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
