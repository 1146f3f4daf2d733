' Each Shared function in this part of Seguridad_DAO describes one inventory-module program and
' its access entries, then saves that description through Erp_Programa_DAO. The path is the same
' in every function: fill an Erp_Programa_BE with Codigo, IdModulo and the Programa title, ask
' Obtener_IdPrograma for the stored id, attach a list of DetalleBE access entries, and call
' Actualiza when the id is positive or Nuevo otherwise. The functions share no fields or state, so
' they can be called in any order or on their own. Every list starts with
' Definiciones.eTipoAcceso.Secreto; only the number and kind of button entries after it differ.
Imports TelviZo.BusinessEntities

Partial Public Class Seguridad_DAO

#Region "migracion de inventarios"

#Region "OPERACIONES DE STOCK - INVENTARIO INICIAL "

    ''' <summary>
    ''' Registers the initial-inventory stock program with a single access entry. The result is
    ''' exactly the Boolean returned by Actualiza or Nuevo. This function serves as the template for
    ''' every other function below, so a change to the save or lookup steps has to be repeated in
    ''' each of them.
    ''' </summary>
    Public Shared Function inventarioInicial_inventarios() As Boolean

        Try

            Dim obj As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim item As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim listaDetalle As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

            ' Codigo and IdModulo must be assigned before the lookup below, because both are
            ' passed to Obtener_IdPrograma to find the stored program.
            obj.Codigo = General.ePrograma.inventarioInicial_inventarios
            obj.IdModulo = General.eModulo.inventarios
            obj.Programa = "OPERACIONES DE STOCK - INVENTARIO INICIAL "
            ' The id read here is the only thing that chooses between inserting and updating.
            ' Assigning it to obj.IdPrograma also lets Actualiza receive the id of the row it
            ' works on.
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)

            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            ' Secreto is the only entry here, so this program gets no button-level access entries.
            item.IdAcceso = Definiciones.eTipoAcceso.Secreto
            listaDetalle.Add(item)

            obj.Detalles = listaDetalle

            ' Worked case: if the lookup returns 12, the program already exists and Actualiza is
            ' called; if it returns 0 or any negative value, Nuevo is called. The test is strictly
            ' greater than zero.
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If

        Catch ex As Exception
            ' Only the message of the caught exception is passed on. The caller receives a plain
            ' Exception, without the original exception type or the inner exception.
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

#Region "REQUERIMIENTOS - REGISTRO DE REQUERIMIENTOS "

    ''' <summary>
    ''' Registers the requirements entry program with seven access entries: Secreto followed by six
    ''' button entries, BtnMostarDeshabilitados, BtnMailAdelante, BtnEditar, BtnEliminar,
    ''' BtnImprimir and BtnProductosProgramados. This is the longest list in the file and the only
    ''' one with BtnMailAdelante or BtnProductosProgramados.
    ''' </summary>
    Public Shared Function requerimientos_inventarios() As Boolean

        Try

            Dim obj As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim item As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim listaDetalle As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

            obj.Codigo = General.ePrograma.requerimientos_inventarios
            obj.IdModulo = General.eModulo.inventarios
            obj.Programa = "REQUERIMIENTOS - REGISTRO DE REQUERIMIENTOS "
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)

            ' A new DetalleBE is created for each entry before IdAcceso is set, so each entry
            ' added to the list carries its own access value. The entries keep the order in which
            ' they are added.
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.Secreto
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnMostarDeshabilitados
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnMailAdelante
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnEditar
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnEliminar
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnImprimir
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnProductosProgramados
            listaDetalle.Add(item)

            ' Detalles is assigned only after the list is complete, so the object passed to
            ' Actualiza or Nuevo carries all seven entries.
            obj.Detalles = listaDetalle

            ' Same insert-or-update rule as the other functions: a positive id from
            ' Obtener_IdPrograma means Actualiza, and anything else means Nuevo.
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If

        Catch ex As Exception
            ' Failures from the lookup or the save come back to the caller as a new Exception with
            ' the same message.
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

#Region "REQUERIMIENTOS - RECEPCION DE PARTES DE SALIDA "

    ''' <summary>
    ''' Registers the program for receiving outbound parts under the requirements menu, with Secreto
    ''' as its only access entry.
    ''' </summary>
    Public Shared Function recepcionParteSalida_inventarios() As Boolean

        Try

            Dim obj As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim item As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim listaDetalle As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

            obj.Codigo = General.ePrograma.recepcionParteSalida_inventarios
            obj.IdModulo = General.eModulo.inventarios
            obj.Programa = "REQUERIMIENTOS - RECEPCION DE PARTES DE SALIDA "
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)

            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.Secreto
            listaDetalle.Add(item)

            obj.Detalles = listaDetalle

            ' The Boolean from Actualiza or Nuevo is returned unchanged. No other value is
            ' produced on the success path.
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

#Region "REQUERIMIENTOS - REGISTRO DE SEPARACIONES "

    ''' <summary>
    ''' Registers the separations entry program with two access entries, Secreto and BtnAutorizar.
    ''' </summary>
    Public Shared Function separaciones_inventarios() As Boolean

        Try

            Dim obj As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim item As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim listaDetalle As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

            obj.Codigo = General.ePrograma.separaciones_inventarios
            obj.IdModulo = General.eModulo.inventarios
            obj.Programa = "REQUERIMIENTOS - REGISTRO DE SEPARACIONES "
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)

            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.Secreto
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            ' BtnAutorizar appears only in this function in this file, so this is the one program
            ' here that gets that entry.
            item.IdAcceso = Definiciones.eTipoAcceso.BtnAutorizar
            listaDetalle.Add(item)

            obj.Detalles = listaDetalle

            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

#Region "REQUERIMIENTOS - ANÁLISIS DE SEPARACIONES"

    ''' <summary>
    ''' Registers the separations analysis program. Like most programs in this file, it has only the
    ''' Secreto entry.
    ''' </summary>
    Public Shared Function analisisSeparacion_inventarios() As Boolean

        Try

            Dim obj As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim item As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim listaDetalle As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

            obj.Codigo = General.ePrograma.analisisSeparacion_inventarios
            obj.IdModulo = General.eModulo.inventarios
            obj.Programa = "REQUERIMIENTOS - ANÁLISIS DE SEPARACIONES"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)

            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.Secreto
            listaDetalle.Add(item)

            obj.Detalles = listaDetalle

            ' Because Obtener_IdPrograma runs on every call, calling this function again after a
            ' successful insert should find a positive id and take the Actualiza branch.
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

#Region "REQUERIMIENTOS - BANDEJA DE APROBACIÓN DE ORDEN DE COMPRA"

    ''' <summary>
    ''' Registers the purchase-order approval tray program with Secreto as its single access entry.
    ''' </summary>
    Public Shared Function aprobacionOrdenCompra_inventarios() As Boolean

        Try

            Dim obj As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim item As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim listaDetalle As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

            obj.Codigo = General.ePrograma.aprobacionOrdenCompra_inventarios
            obj.IdModulo = General.eModulo.inventarios
            obj.Programa = "REQUERIMIENTOS - BANDEJA DE APROBACIÓN DE ORDEN DE COMPRA"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)

            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.Secreto
            listaDetalle.Add(item)

            obj.Detalles = listaDetalle

            ' If the lookup throws, neither Actualiza nor Nuevo runs, and the Catch below passes
            ' on only the message.
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

#Region "REQUERIMIENTOS - REGISTRO DE ORDEN DE COMPRA"

    ''' <summary>
    ''' Registers the purchase-order entry program with only the Secreto entry. It follows the same
    ''' lookup-then-save order as the approval tray above.
    ''' </summary>
    Public Shared Function ordenCompra_inventarios() As Boolean

        Try

            Dim obj As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim item As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim listaDetalle As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

            obj.Codigo = General.ePrograma.ordenCompra_inventarios
            obj.IdModulo = General.eModulo.inventarios
            obj.Programa = "REQUERIMIENTOS - REGISTRO DE ORDEN DE COMPRA"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)

            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.Secreto
            listaDetalle.Add(item)

            obj.Detalles = listaDetalle

            ' A positive IdPrograma sends the object to Actualiza. A zero or negative one sends it
            ' to Nuevo with that same IdPrograma value still set on the object.
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

#Region "PROCESOS - GUÍAS AUTOMÁTICAS"

    ''' <summary>
    ''' Registers the automatic dispatch-guides process program with one Secreto entry.
    ''' </summary>
    Public Shared Function guiasAutomaticas_inventarios() As Boolean

        Try

            Dim obj As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim item As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim listaDetalle As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

            obj.Codigo = General.ePrograma.guiasAutomaticas_inventarios
            obj.IdModulo = General.eModulo.inventarios
            obj.Programa = "PROCESOS - GUÍAS AUTOMÁTICAS"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)

            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.Secreto
            listaDetalle.Add(item)

            obj.Detalles = listaDetalle

            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

#Region "PROCESOS - GUÍAS CORPORATIVAS"

    ''' <summary>
    ''' Registers the corporate dispatch-guides process program, also with only Secreto. It is built
    ''' the same way as the automatic-guides function above.
    ''' </summary>
    Public Shared Function guiasCorporativas_inventarios() As Boolean

        Try

            Dim obj As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim item As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim listaDetalle As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

            obj.Codigo = General.ePrograma.guiasCorporativas_inventarios
            obj.IdModulo = General.eModulo.inventarios
            obj.Programa = "PROCESOS - GUÍAS CORPORATIVAS"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)

            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.Secreto
            listaDetalle.Add(item)

            obj.Detalles = listaDetalle

            ' The save call and its Boolean result depend only on the id found for this program's
            ' Codigo within the inventarios module.
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

#Region "TRANSFERENCIAS - BANDEJA DE TRANSFERENCIAS"

    ''' <summary>
    ''' Registers the transfers tray program with six entries: Secreto, BtnMostarDeshabilitados,
    ''' BtnEditar, BtnTracking, BtnEliminar and BtnImprimir, in that order.
    ''' </summary>
    Public Shared Function transferencias_inventarios() As Boolean

        Try

            Dim obj As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim item As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim listaDetalle As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

            obj.Codigo = General.ePrograma.transferencias_inventarios
            obj.IdModulo = General.eModulo.inventarios
            obj.Programa = "TRANSFERENCIAS - BANDEJA DE TRANSFERENCIAS"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)

            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.Secreto
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnMostarDeshabilitados
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnEditar
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            ' BtnTracking is added only here in this file, which sets this program's list apart
            ' from the other transfer programs.
            item.IdAcceso = Definiciones.eTipoAcceso.BtnTracking
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnEliminar
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnImprimir
            listaDetalle.Add(item)

            obj.Detalles = listaDetalle

            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

#Region "TRANSFERENCIAS - ANÁLISIS DE TRANSFERENCIAS"

    ''' <summary>
    ''' Registers the transfers analysis program with two entries, Secreto and BtnEliminar.
    ''' </summary>
    Public Shared Function analisisTransferencias_inventarios() As Boolean

        Try

            Dim obj As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim item As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim listaDetalle As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

            obj.Codigo = General.ePrograma.analisisTransferencias_inventarios
            obj.IdModulo = General.eModulo.inventarios
            obj.Programa = "TRANSFERENCIAS - ANÁLISIS DE TRANSFERENCIAS"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)

            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.Secreto
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            ' BtnEliminar is the only button entry for this program, so none of the edit, print or
            ' BtnMostarDeshabilitados entries used by the tray programs are included.
            item.IdAcceso = Definiciones.eTipoAcceso.BtnEliminar
            listaDetalle.Add(item)

            obj.Detalles = listaDetalle

            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

#Region "TRANSFERENCIAS - LOCALES"

    ''' <summary>
    ''' Registers the local transfers program with five entries: Secreto, BtnMostarDeshabilitados,
    ''' BtnEditar, BtnEliminar and BtnImprimir. This is the same list as the transfers tray, minus
    ''' BtnTracking.
    ''' </summary>
    Public Shared Function Localtransferencias_inventarios() As Boolean

        Try

            Dim obj As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim item As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim listaDetalle As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

            obj.Codigo = General.ePrograma.Localtransferencias_inventarios
            obj.IdModulo = General.eModulo.inventarios
            obj.Programa = "TRANSFERENCIAS - LOCALES"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)

            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.Secreto
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnMostarDeshabilitados
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnEditar
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnEliminar
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnImprimir
            listaDetalle.Add(item)
            ' The list is assigned right after the last Add, so all five entries travel with the
            ' object to the save call.
            obj.Detalles = listaDetalle

            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

#Region "TRANSFERENCIAS - COLORES "

    ''' <summary>
    ''' Registers the transfer colours program with four entries: Secreto, BtnMostarDeshabilitados,
    ''' BtnEditar and BtnEliminar, with no print entry.
    ''' </summary>
    Public Shared Function ColoresTransferencias_inventarios() As Boolean

        Try

            Dim obj As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim item As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim listaDetalle As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

            obj.Codigo = General.ePrograma.ColoresTransferencias_inventarios
            obj.IdModulo = General.eModulo.inventarios
            obj.Programa = "TRANSFERENCIAS - COLORES "
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)

            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.Secreto
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnMostarDeshabilitados
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnEditar
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnEliminar
            listaDetalle.Add(item)

            ' The order of Detalles follows the Add calls above: Secreto first, then the three
            ' button entries.
            obj.Detalles = listaDetalle

            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

#Region "TRANSFERENCIAS - CURVAS "

    ''' <summary>
    ''' Registers the transfer curves program with the same four entries as the colours program.
    ''' Only the Codigo and the Programa title differ between the two.
    ''' </summary>
    Public Shared Function CurvasTransferencias_inventarios() As Boolean

        Try

            Dim obj As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim item As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim listaDetalle As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

            obj.Codigo = General.ePrograma.CurvasTransferencias_inventarios
            obj.IdModulo = General.eModulo.inventarios
            obj.Programa = "TRANSFERENCIAS - CURVAS "
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)

            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.Secreto
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnMostarDeshabilitados
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnEditar
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnEliminar
            listaDetalle.Add(item)

            obj.Detalles = listaDetalle

            ' Insert or update is decided the same way as in every other function, by whether the
            ' looked-up id is above zero.
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

#Region "TRANSFERENCIAS - IMPORTAR PARÁMETROS "

    ''' <summary>
    ''' Registers the transfer parameter import program with only the Secreto entry.
    ''' </summary>
    Public Shared Function ImportarParametrosTransferencias_inventarios() As Boolean

        Try

            Dim obj As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim item As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim listaDetalle As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

            obj.Codigo = General.ePrograma.ImportarParametrosTransferencias_inventarios
            obj.IdModulo = General.eModulo.inventarios
            obj.Programa = "TRANSFERENCIAS - IMPORTAR PARÁMETROS "
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)

            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.Secreto
            listaDetalle.Add(item)

            obj.Detalles = listaDetalle

            ' When Obtener_IdPrograma finds no match and yields a value of zero or less, this goes
            ' to Nuevo with a single-entry Detalles list.
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

#Region "TRANSFERENCIAS - LISTAR PARÁMETROS "

    ''' <summary>
    ''' Registers the transfer parameter listing program with only the Secreto entry, built the same
    ''' way as the import program above.
    ''' </summary>
    Public Shared Function ListarParametrosTransferencias_inventarios() As Boolean

        Try

            Dim obj As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim item As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim listaDetalle As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

            obj.Codigo = General.ePrograma.ListarParametrosTransferencias_inventarios
            obj.IdModulo = General.eModulo.inventarios
            obj.Programa = "TRANSFERENCIAS - LISTAR PARÁMETROS "
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)

            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.Secreto
            listaDetalle.Add(item)

            obj.Detalles = listaDetalle

            ' The returned Boolean comes straight from Actualiza or Nuevo. Any exception goes to
            ' the Catch below instead of producing False.
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region


#Region "TRANSFERENCIAS - CUBIVAJE"

    ''' <summary>
    ''' Registers the transfer cubicage program with four entries: Secreto, BtnMostarDeshabilitados,
    ''' BtnEditar and BtnEliminar, which is the same set as the colours and curves programs.
    ''' </summary>
    Public Shared Function CubicajesTransferencias_inventarios() As Boolean

        Try

            Dim obj As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim item As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim listaDetalle As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

            obj.Codigo = General.ePrograma.CubicajesTransferencias_inventarios
            obj.IdModulo = General.eModulo.inventarios
            ' The Programa title is stored exactly as written here. It is set independently of
            ' Codigo, which alone, together with IdModulo, drives the lookup.
            obj.Programa = "TRANSFERENCIAS - CUBIVAJE"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)

            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.Secreto
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnMostarDeshabilitados
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnEditar
            listaDetalle.Add(item)
            item = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            item.IdAcceso = Definiciones.eTipoAcceso.BtnEliminar
            listaDetalle.Add(item)

            obj.Detalles = listaDetalle

            ' A positive id means Actualiza and anything else means Nuevo. This is the last
            ' function in the file to follow that rule.
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If

        Catch ex As Exception
            ' As in every function here, the exception passed on keeps the original message but
            ' not its type.
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

#End Region
End Class
