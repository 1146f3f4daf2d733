' Registers or refreshes entries in the program catalogue, with one shared function per program.
' Each function fills an Erp_Programa_BE with a fixed code, module and display name. It then asks
' Erp_Programa_DAO.Obtener_IdPrograma for the id already stored under that code and module pair,
' and attaches a single read-access detail. It calls Actualiza when that id is positive and Nuevo
' otherwise. The functions share no state and can be called in any order. Each returns whatever
' Boolean the chosen DAO call returns, and any failure is rethrown as a plain Exception holding
' only the original message.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.Utils.Provider
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Partial Public Class Seguridad_DAO

    ''' <summary>
    ''' Upserts program 6211 in the human resources module. The Boolean result comes straight from
    ''' Erp_Programa_DAO, so its meaning is whatever Actualiza or Nuevo report; this function adds
    ''' no check of its own.
    ''' </summary>
    Public Shared Function RRHH_Modalidad() As Boolean

        Try
            ' A new entity is built on every call, so any property not assigned below keeps the
            ' default of Erp_Programa_BE rather than a value already stored for the program.
            Dim prg As New Erp_Programa_BE
            Dim det As Erp_Programa_BE.DetalleBE
            Dim lst As New System.Collections.Generic.List(Of Erp_Programa_BE.DetalleBE)
            prg.Codigo = 6211
            prg.IdModulo = General.eModulo.ModuloRH
            prg.Programa = "MANTENIMIENTO ASISTENACIA - CARGO"
            ' Codigo and IdModulo have to be set before this lookup because they are its only
            ' arguments. Together they identify the stored program, so the same code under a
            ' different module is a separate lookup.
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma( _
             prg.Codigo, prg.IdModulo)

            ' The detail is created after the lookup and only IdAcceso is set on it; no other
            ' field of DetalleBE is filled here.
            det = New Erp_Programa_BE.DetalleBE
            ' Read access is the only access type granted, here and in every other function of
            ' this class.
            det.IdAcceso = Definiciones.eTipoAcceso.Lectura
            lst.Add(det)

            ' Detalles is replaced with a one-item list, so the entity handed to the DAO carries
            ' exactly one access entry whichever branch runs.
            prg.Detalles = lst
            ' The looked-up id picks the branch. A lookup returning 15 keeps IdPrograma = 15 and
            ' calls Actualiza, while a lookup returning 0 leaves IdPrograma = 0 and calls Nuevo. A
            ' negative id also falls through to Nuevo.
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            ' Only the message survives here. The new Exception is built without the original as
            ' its inner exception, so callers see neither the original exception type nor its
            ' stack trace.
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Upserts program 6212 under ModuloBI. Program 6213 below uses the same module, so the two
    ''' stored rows are told apart only by code.
    ''' </summary>
    Public Shared Function DMMovimientos_BI() As Boolean

        Try
            Dim prg As New Erp_Programa_BE
            Dim det As Erp_Programa_BE.DetalleBE
            Dim lst As New System.Collections.Generic.List(Of Erp_Programa_BE.DetalleBE)
            prg.Codigo = 6212
            prg.IdModulo = General.eModulo.ModuloBI
            prg.Programa = "CONSULTA DE VENTAS - DMMovimientos"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma( _
             prg.Codigo, prg.IdModulo)

            det = New Erp_Programa_BE.DetalleBE
            det.IdAcceso = Definiciones.eTipoAcceso.Lectura
            lst.Add(det)

            prg.Detalles = lst
            ' Once the lookup returns a positive id for 6212 under ModuloBI, for instance after an
            ' earlier call has inserted it, any later call takes the Actualiza branch instead of
            ' inserting again.
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Upserts program 6213 under ModuloBI with the same single read-access detail as 6212.
    ''' </summary>
    Public Shared Function Profundidad_BI() As Boolean

        Try
            Dim prg As New Erp_Programa_BE
            Dim det As Erp_Programa_BE.DetalleBE
            Dim lst As New System.Collections.Generic.List(Of Erp_Programa_BE.DetalleBE)
            prg.Codigo = 6213
            prg.IdModulo = General.eModulo.ModuloBI
            ' The display name is stored as written. Only Codigo and IdModulo are passed to the
            ' lookup, so changing this text alone still matches the existing row.
            prg.Programa = "CONSULTA DE VENTAS - Profundidad"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma( _
             prg.Codigo, prg.IdModulo)

            det = New Erp_Programa_BE.DetalleBE
            det.IdAcceso = Definiciones.eTipoAcceso.Lectura
            lst.Add(det)

            prg.Detalles = lst
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Upserts program 6214 in the inventory module; 6225 further down registers under the same
    ''' module.
    ''' </summary>
    Public Shared Function Edicion_Rapida_Inventarios() As Boolean

        Try
            Dim prg As New Erp_Programa_BE
            Dim det As Erp_Programa_BE.DetalleBE
            Dim lst As New System.Collections.Generic.List(Of Erp_Programa_BE.DetalleBE)
            prg.Codigo = 6214
            prg.IdModulo = General.eModulo.ModuloInventarios
            prg.Programa = "EDICION - Edición Rápida"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma( _
             prg.Codigo, prg.IdModulo)

            det = New Erp_Programa_BE.DetalleBE
            det.IdAcceso = Definiciones.eTipoAcceso.Lectura
            lst.Add(det)

            prg.Detalles = lst
            ' With a positive id the entity sent to Actualiza carries the name and the one-item
            ' detail list set above, not values read back from storage.
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Upserts program 6215, the first of seven consecutive codes from 6215 to 6221 that this file
    ''' registers under ModuloFacturacion.
    ''' </summary>
    Public Shared Function Registro_Documento() As Boolean

        Try
            Dim prg As New Erp_Programa_BE
            Dim det As Erp_Programa_BE.DetalleBE
            Dim lst As New System.Collections.Generic.List(Of Erp_Programa_BE.DetalleBE)
            prg.Codigo = 6215
            prg.IdModulo = General.eModulo.ModuloFacturacion
            prg.Programa = "Registro - Documento"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma( _
             prg.Codigo, prg.IdModulo)

            det = New Erp_Programa_BE.DetalleBE
            det.IdAcceso = Definiciones.eTipoAcceso.Lectura
            lst.Add(det)

            ' The list is assigned only after its single detail has been added, so Detalles is
            ' already populated when either DAO call receives the entity.
            prg.Detalles = lst
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Upserts program 6216 under ModuloFacturacion; it differs from its neighbours only in code
    ''' and name.
    ''' </summary>
    Public Shared Function Documento_Almacen() As Boolean

        Try
            Dim prg As New Erp_Programa_BE
            Dim det As Erp_Programa_BE.DetalleBE
            Dim lst As New System.Collections.Generic.List(Of Erp_Programa_BE.DetalleBE)
            prg.Codigo = 6216
            prg.IdModulo = General.eModulo.ModuloFacturacion
            prg.Programa = "Mantenimiento - Documento Almacén"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma( _
             prg.Codigo, prg.IdModulo)

            det = New Erp_Programa_BE.DetalleBE
            det.IdAcceso = Definiciones.eTipoAcceso.Lectura
            lst.Add(det)

            prg.Detalles = lst
            ' As with 6215, a positive id for 6216 in the billing module routes to Actualiza and
            ' anything else to Nuevo.
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Upserts program 6217 under ModuloFacturacion.
    ''' </summary>
    Public Shared Function Documento_Zona() As Boolean

        Try
            Dim prg As New Erp_Programa_BE
            Dim det As Erp_Programa_BE.DetalleBE
            Dim lst As New System.Collections.Generic.List(Of Erp_Programa_BE.DetalleBE)
            prg.Codigo = 6217
            prg.IdModulo = General.eModulo.ModuloFacturacion
            prg.Programa = "Mantenimiento - Documento Zona"
            ' The lookup key here is 6217 with ModuloFacturacion; the name string plays no part in
            ' finding the existing row.
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma( _
             prg.Codigo, prg.IdModulo)

            det = New Erp_Programa_BE.DetalleBE
            det.IdAcceso = Definiciones.eTipoAcceso.Lectura
            lst.Add(det)

            prg.Detalles = lst
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Upserts program 6218 under ModuloFacturacion.
    ''' </summary>
    Public Shared Function Documento_Area() As Boolean

        Try
            Dim prg As New Erp_Programa_BE
            Dim det As Erp_Programa_BE.DetalleBE
            Dim lst As New System.Collections.Generic.List(Of Erp_Programa_BE.DetalleBE)
            prg.Codigo = 6218
            prg.IdModulo = General.eModulo.ModuloFacturacion
            prg.Programa = "Mantenimiento - Documento Área"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma( _
             prg.Codigo, prg.IdModulo)

            ' Each call creates its own detail and list, so nothing built for one program is
            ' shared with another.
            det = New Erp_Programa_BE.DetalleBE
            det.IdAcceso = Definiciones.eTipoAcceso.Lectura
            lst.Add(det)

            prg.Detalles = lst
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Upserts program 6219 under ModuloFacturacion.
    ''' </summary>
    Public Shared Function Documento_Fila() As Boolean

        Try
            Dim prg As New Erp_Programa_BE
            Dim det As Erp_Programa_BE.DetalleBE
            Dim lst As New System.Collections.Generic.List(Of Erp_Programa_BE.DetalleBE)
            prg.Codigo = 6219
            prg.IdModulo = General.eModulo.ModuloFacturacion
            prg.Programa = "Mantenimiento - Documento Fila"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma( _
             prg.Codigo, prg.IdModulo)

            det = New Erp_Programa_BE.DetalleBE
            det.IdAcceso = Definiciones.eTipoAcceso.Lectura
            lst.Add(det)

            prg.Detalles = lst
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Upserts program 6220 under ModuloFacturacion.
    ''' </summary>
    Public Shared Function Documento_Ubicacion() As Boolean

        Try
            Dim prg As New Erp_Programa_BE
            Dim det As Erp_Programa_BE.DetalleBE
            Dim lst As New System.Collections.Generic.List(Of Erp_Programa_BE.DetalleBE)
            prg.Codigo = 6220
            prg.IdModulo = General.eModulo.ModuloFacturacion
            prg.Programa = "Mantenimiento - Documento Ubicación"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma( _
             prg.Codigo, prg.IdModulo)

            det = New Erp_Programa_BE.DetalleBE
            det.IdAcceso = Definiciones.eTipoAcceso.Lectura
            lst.Add(det)

            prg.Detalles = lst
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Upserts program 6221, the last of the consecutive ModuloFacturacion codes in this file.
    ''' </summary>
    Public Shared Function Documento_Tipo() As Boolean

        Try
            Dim prg As New Erp_Programa_BE
            Dim det As Erp_Programa_BE.DetalleBE
            Dim lst As New System.Collections.Generic.List(Of Erp_Programa_BE.DetalleBE)
            prg.Codigo = 6221
            prg.IdModulo = General.eModulo.ModuloFacturacion
            prg.Programa = "Mantenimiento - Documento Tipo"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma( _
             prg.Codigo, prg.IdModulo)

            det = New Erp_Programa_BE.DetalleBE
            det.IdAcceso = Definiciones.eTipoAcceso.Lectura
            lst.Add(det)

            prg.Detalles = lst
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            ' Because the handler wraps every failure the same way, an error from the lookup and
            ' one from Actualiza or Nuevo reach the caller as the same plain Exception type.
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Upserts program 6222 under ModuloComercial; 6227 and 6228 below register under the same
    ''' module.
    ''' </summary>
    Public Shared Function ReporteMayorista() As Boolean

        Try
            Dim prg As New Erp_Programa_BE
            Dim det As Erp_Programa_BE.DetalleBE
            Dim lst As New System.Collections.Generic.List(Of Erp_Programa_BE.DetalleBE)
            prg.Codigo = 6222
            prg.IdModulo = General.eModulo.ModuloComercial
            prg.Programa = "Reportes - Reporte Mayorista"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma( _
             prg.Codigo, prg.IdModulo)

            det = New Erp_Programa_BE.DetalleBE
            det.IdAcceso = Definiciones.eTipoAcceso.Lectura
            lst.Add(det)

            prg.Detalles = lst
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Upserts program 6223 under ModuloVentas. DescuentoGlobal further down also uses
    ''' ModuloVentas, with code 6145.
    ''' </summary>
    Public Shared Function CuponDescuento() As Boolean

        Try
            Dim prg As New Erp_Programa_BE
            Dim det As Erp_Programa_BE.DetalleBE
            Dim lst As New System.Collections.Generic.List(Of Erp_Programa_BE.DetalleBE)
            prg.Codigo = 6223
            prg.IdModulo = General.eModulo.ModuloVentas
            prg.Programa = "Venta Rápida - Cupón de Descuento"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma( _
             prg.Codigo, prg.IdModulo)

            det = New Erp_Programa_BE.DetalleBE
            det.IdAcceso = Definiciones.eTipoAcceso.Lectura
            lst.Add(det)

            prg.Detalles = lst
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Upserts program 6224 under ModuloLogistica, the only function in this file that uses that
    ''' module.
    ''' </summary>
    Public Shared Function DistribucionUnidades() As Boolean

        Try
            Dim prg As New Erp_Programa_BE
            Dim det As Erp_Programa_BE.DetalleBE
            Dim lst As New System.Collections.Generic.List(Of Erp_Programa_BE.DetalleBE)
            prg.Codigo = 6224
            prg.IdModulo = General.eModulo.ModuloLogistica
            prg.Programa = "Orden de Compras - Distribucion de Unidades"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma( _
             prg.Codigo, prg.IdModulo)

            det = New Erp_Programa_BE.DetalleBE
            det.IdAcceso = Definiciones.eTipoAcceso.Lectura
            lst.Add(det)

            prg.Detalles = lst
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Upserts program 6225 under ModuloInventarios, alongside 6214 registered earlier in this
    ''' file.
    ''' </summary>
    Public Shared Function DevolucionCD() As Boolean

        Try
            Dim prg As New Erp_Programa_BE
            Dim det As Erp_Programa_BE.DetalleBE
            Dim lst As New System.Collections.Generic.List(Of Erp_Programa_BE.DetalleBE)
            prg.Codigo = 6225
            prg.IdModulo = General.eModulo.ModuloInventarios
            prg.Programa = "Devoluciones - Devolución al CD"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma( _
             prg.Codigo, prg.IdModulo)

            det = New Erp_Programa_BE.DetalleBE
            det.IdAcceso = Definiciones.eTipoAcceso.Lectura
            lst.Add(det)

            prg.Detalles = lst
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Upserts program 6244 under ModuloInventario_EXT, the only use of that module here. Its code
    ''' lies outside the 6211 to 6231 run of the surrounding functions, so the order of functions in
    ''' this file does not follow code order.
    ''' </summary>
    Public Shared Function Inventarios_Externo_Accesos() As Boolean

        Try
            Dim prg As New Erp_Programa_BE
            Dim det As Erp_Programa_BE.DetalleBE
            Dim lst As New System.Collections.Generic.List(Of Erp_Programa_BE.DetalleBE)
            prg.Codigo = 6244
            ' The module value matters as much as the code: looking up 6244 under any other module
            ' would not find this program's row.
            prg.IdModulo = General.eModulo.ModuloInventario_EXT
            prg.Programa = "Inventarios Externo - Accesos"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma( _
             prg.Codigo, prg.IdModulo)

            det = New Erp_Programa_BE.DetalleBE
            det.IdAcceso = Definiciones.eTipoAcceso.Lectura
            lst.Add(det)

            prg.Detalles = lst
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Upserts program 6227 under ModuloComercial.
    ''' </summary>
    Public Shared Function BandejaCierreCaja() As Boolean

        Try
            Dim prg As New Erp_Programa_BE
            Dim det As Erp_Programa_BE.DetalleBE
            Dim lst As New System.Collections.Generic.List(Of Erp_Programa_BE.DetalleBE)
            prg.Codigo = 6227
            prg.IdModulo = General.eModulo.ModuloComercial
            prg.Programa = "Procesos - Bandeja de Cierre de Caja"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma( _
             prg.Codigo, prg.IdModulo)

            det = New Erp_Programa_BE.DetalleBE
            det.IdAcceso = Definiciones.eTipoAcceso.Lectura
            lst.Add(det)

            prg.Detalles = lst
            ' For 6227 a zero id sends a brand-new entity with IdPrograma = 0 to Nuevo; a positive
            ' id is carried into Actualiza unchanged.
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Upserts program 6145 under ModuloVentas. Its code is lower than every other code in this
    ''' file.
    ''' </summary>
    Public Shared Function DescuentoGlobal() As Boolean

        Try
            Dim prg As New Erp_Programa_BE
            Dim det As Erp_Programa_BE.DetalleBE
            Dim lst As New System.Collections.Generic.List(Of Erp_Programa_BE.DetalleBE)
            prg.Codigo = 6145
            prg.IdModulo = General.eModulo.ModuloVentas
            prg.Programa = "Ventas - Descuento Global"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma( _
             prg.Codigo, prg.IdModulo)

            det = New Erp_Programa_BE.DetalleBE
            det.IdAcceso = Definiciones.eTipoAcceso.Lectura
            lst.Add(det)

            prg.Detalles = lst
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            ' If Obtener_IdPrograma itself throws, neither Actualiza nor Nuevo runs, and the
            ' failure arrives here before any save is attempted.
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Upserts program 6228 under ModuloComercial, the third comercial entry after 6222 and 6227.
    ''' </summary>
    Public Shared Function Comercial_Sucursales() As Boolean

        Try
            Dim prg As New Erp_Programa_BE
            Dim det As Erp_Programa_BE.DetalleBE
            Dim lst As New System.Collections.Generic.List(Of Erp_Programa_BE.DetalleBE)
            prg.Codigo = 6228
            prg.IdModulo = General.eModulo.ModuloComercial
            prg.Programa = "Comercial - Mantenimientos - Sucursales"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma( _
             prg.Codigo, prg.IdModulo)

            det = New Erp_Programa_BE.DetalleBE
            det.IdAcceso = Definiciones.eTipoAcceso.Lectura
            lst.Add(det)

            prg.Detalles = lst
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Upserts program 6229, the first of three consecutive codes from 6229 to 6231 registered
    ''' under ModuloHelpDesk.
    ''' </summary>
    Public Shared Function Help_Desk_Sucursales() As Boolean

        Try
            Dim prg As New Erp_Programa_BE
            Dim det As Erp_Programa_BE.DetalleBE
            Dim lst As New System.Collections.Generic.List(Of Erp_Programa_BE.DetalleBE)
            prg.Codigo = 6229
            prg.IdModulo = General.eModulo.ModuloHelpDesk
            prg.Programa = "Help Desk - Sucursales"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma( _
             prg.Codigo, prg.IdModulo)

            det = New Erp_Programa_BE.DetalleBE
            det.IdAcceso = Definiciones.eTipoAcceso.Lectura
            lst.Add(det)

            prg.Detalles = lst
            ' A positive id for 6229 under ModuloHelpDesk means the help desk entry is rewritten
            ' through Actualiza with the single read-access detail.
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Upserts program 6230 under ModuloHelpDesk.
    ''' </summary>
    Public Shared Function Help_Desk_Clientes() As Boolean

        Try
            Dim prg As New Erp_Programa_BE
            Dim det As Erp_Programa_BE.DetalleBE
            Dim lst As New System.Collections.Generic.List(Of Erp_Programa_BE.DetalleBE)
            prg.Codigo = 6230
            prg.IdModulo = General.eModulo.ModuloHelpDesk
            prg.Programa = "Help Desk - Clientes"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma( _
             prg.Codigo, prg.IdModulo)

            det = New Erp_Programa_BE.DetalleBE
            det.IdAcceso = Definiciones.eTipoAcceso.Lectura
            lst.Add(det)

            prg.Detalles = lst
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Upserts program 6231 under ModuloHelpDesk, the last function in this file.
    ''' </summary>
    Public Shared Function Help_Desk_Usuarios() As Boolean

        Try
            Dim prg As New Erp_Programa_BE
            Dim det As Erp_Programa_BE.DetalleBE
            Dim lst As New System.Collections.Generic.List(Of Erp_Programa_BE.DetalleBE)
            prg.Codigo = 6231
            prg.IdModulo = General.eModulo.ModuloHelpDesk
            prg.Programa = "Help Desk - Usuarios"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma( _
             prg.Codigo, prg.IdModulo)

            det = New Erp_Programa_BE.DetalleBE
            det.IdAcceso = Definiciones.eTipoAcceso.Lectura
            lst.Add(det)

            prg.Detalles = lst
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            ' Failures from Actualiza or Nuevo are rewrapped here exactly like lookup failures, so
            ' the caller cannot tell from the exception type which step failed.
            Throw New Exception(ex.Message)

        End Try

    End Function

End Class
