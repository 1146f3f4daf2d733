' Registers the access catalogue for a set of screens, each identified by a program code and a
' module. Every function fills one Erp_Programa_BE with its code, module and display name, asks
' Erp_Programa_DAO.Obtener_IdPrograma whether that code/module pair is already stored, and
' attaches a list of DetalleBE entries that carry only an IdAcceso. A positive id sends the entity
' to Actualiza, otherwise to Nuevo, and that call's Boolean is returned. The functions share no
' state, so they can run in any order, and running one again takes the Actualiza branch once the
' lookup finds the record.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class Seguridad_DAO
    ''' <summary>
    ''' Registers the third-party maintenance screen under the Finanzas module with five accesses.
    ''' True or False comes straight from Actualiza or Nuevo. Any exception from the lookup or the
    ''' save is rethrown.
    ''' </summary>
    Public Shared Function Man_Tercero_Finanzas() As Boolean
        Try

            ''*****************************************************************************
            'NUEVO MODULO - PROGRAMAS DE TRABAJO
            ''*****************************************************************************
            Dim bePrograma As New BusinessEntities.Erp_Programa_BE
            ' Declared without New on purpose: each access below gets its own instance. Reusing
            ' one instance would add the same object five times, and every entry would carry the
            ' last IdAcceso assigned.
            Dim bePrograma_Detalle As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim Lista_Detalle As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)

            ' Inside the With block, the unqualified members refer to bePrograma, so the lookup
            ' further down reads the Codigo and IdModulo set just above it.
            With bePrograma
                .Codigo = BusinessEntities.General.ePrograma.Man_Tercero
                .IdModulo = BusinessEntities.General.eModulo.Finanzas
                .Programa = "MANTENIMIENTO DE TERCEROS"
                ' The lookup has to come after Codigo and IdModulo are set, because it reads them
                ' from the entity. The display name is not an argument, so changing the text in
                ' Programa does not change which stored record is found.
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)


                'Accesos
                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                ' The list order follows the Add calls, so this entry is always first in Detalles.
                ' Nothing here checks for duplicate IdAcceso values, so adding the same access
                ' twice puts it in the list twice.
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Acceso_Al_Programa
                Lista_Detalle.Add(bePrograma_Detalle)

                ' A fresh DetalleBE before each assignment keeps the earlier entry in the list
                ' unchanged.
                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Editar
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Anular
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                ' This entry is set from the integer literal 8 instead of an eTipoAcceso member.
                ' Visual Basic converts it to the property's type, and it is stored as that value.
                bePrograma_Detalle.IdAcceso = 8
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Imprimir
                Lista_Detalle.Add(bePrograma_Detalle)

                ' Detalles gets the list object itself after all entries have been added, so the
                ' save below sees the full set of five.
                .Detalles = Lista_Detalle


            End With

            'Si ya existe
            If bePrograma.IdPrograma > 0 Then
                ' Branches on the id from the lookup. For example, a lookup result of 17 sends the
                ' entity to Actualiza with IdPrograma 17, while 0 or any negative result goes to
                ' Nuevo.
                Return Erp_Programa_DAO.Actualiza(bePrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(bePrograma)
            End If

        Catch ex As Exception
            ' Only the message text of the original exception is carried into the new one. Callers
            ' get a plain Exception with no inner exception and must match on the message if they
            ' need to tell failures apart.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds the same five accesses as the third-party screen, in the same order, for the worker
    ''' maintenance program in Finanzas.
    ''' </summary>
    Public Shared Function Man_Trabajador_Finanzas() As Boolean
        Try

            ''*****************************************************************************
            'NUEVO MODULO - PROGRAMAS DE TRABAJO
            ''*****************************************************************************
            Dim bePrograma As New BusinessEntities.Erp_Programa_BE
            Dim bePrograma_Detalle As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim Lista_Detalle As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)

            With bePrograma
                .Codigo = BusinessEntities.General.ePrograma.Man_Trabajador
                .IdModulo = BusinessEntities.General.eModulo.Finanzas
                .Programa = "MANTENIMIENTO DE TRABAJADORES"
                ' The pair Man_Trabajador with Finanzas is the lookup key, so this record is
                ' independent of every other program set up in this class.
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)


                'Accesos
                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Acceso_Al_Programa
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Editar
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Anular
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                ' The literal 8 again sits fourth, between Anular and Imprimir, matching the
                ' position it has in the other maintenance screens.
                bePrograma_Detalle.IdAcceso = 8
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Imprimir
                Lista_Detalle.Add(bePrograma_Detalle)

                .Detalles = Lista_Detalle

            End With

            'Si ya existe
            If bePrograma.IdPrograma > 0 Then
                ' A program already found by the lookup is passed to Actualiza with its existing
                ' id. A new one goes to Nuevo with the id that Obtener_IdPrograma returned.
                Return Erp_Programa_DAO.Actualiza(bePrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(bePrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' This is the first of three functions that register the same Man_Proveedor code. Each one
    ''' uses a different module, so each creates or updates its own record.
    ''' </summary>
    Public Shared Function Man_Proveedor_Finanzas() As Boolean
        Try

            ''*****************************************************************************
            'NUEVO MODULO - PROGRAMAS DE TRABAJO
            ''*****************************************************************************
            Dim bePrograma As New BusinessEntities.Erp_Programa_BE
            Dim bePrograma_Detalle As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim Lista_Detalle As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)

            With bePrograma
                .Codigo = BusinessEntities.General.ePrograma.Man_Proveedor
                .IdModulo = BusinessEntities.General.eModulo.Finanzas
                .Programa = "MANTENIMIENTO DE PROVEEDORES"
                ' Finanzas here makes this key differ from the Compras and Obra versions below,
                ' even though the code and display name are the same in all three.
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)


                'Accesos
                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Acceso_Al_Programa
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Editar
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Anular
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                ' The numeric access 8 is included here just as in the other maintenance screens.
                bePrograma_Detalle.IdAcceso = 8
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Imprimir
                Lista_Detalle.Add(bePrograma_Detalle)

                .Detalles = Lista_Detalle

            End With

            'Si ya existe
            If bePrograma.IdPrograma > 0 Then
                ' Running this after the Compras version does not touch that record, because the
                ' lookup key contains the module.
                Return Erp_Programa_DAO.Actualiza(bePrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(bePrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the supplier maintenance screen again, this time under Compras, with the same five
    ''' accesses as the Finanzas version.
    ''' </summary>
    Public Shared Function Man_Proveedor_Compras() As Boolean
        Try

            ''*****************************************************************************
            'NUEVO MODULO - PROGRAMAS DE TRABAJO
            ''*****************************************************************************
            Dim bePrograma As New BusinessEntities.Erp_Programa_BE
            Dim bePrograma_Detalle As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim Lista_Detalle As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)

            With bePrograma
                .Codigo = BusinessEntities.General.ePrograma.Man_Proveedor
                ' Only this module value separates this registration from the Finanzas and Obra
                ' ones.
                .IdModulo = BusinessEntities.General.eModulo.Compras
                .Programa = "MANTENIMIENTO DE PROVEEDORES"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)


                'Accesos
                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Acceso_Al_Programa
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Editar
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Anular
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                ' The same literal 8 is kept in fourth place, so all three supplier registrations
                ' end up with identical access lists.
                bePrograma_Detalle.IdAcceso = 8
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Imprimir
                Lista_Detalle.Add(bePrograma_Detalle)

                .Detalles = Lista_Detalle

            End With

            'Si ya existe
            If bePrograma.IdPrograma > 0 Then
                ' For example, if a supplier screen already exists for Compras but not for Obra,
                ' this function takes Actualiza, while Man_Proveedor_Obra still goes to Nuevo on
                ' its first run.
                Return Erp_Programa_DAO.Actualiza(bePrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(bePrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Third registration of the supplier maintenance code, for the Obra module. Its access list is
    ''' the same as the other two.
    ''' </summary>
    Public Shared Function Man_Proveedor_Obra() As Boolean
        Try

            ''*****************************************************************************
            'NUEVO MODULO - PROGRAMAS DE TRABAJO
            ''*****************************************************************************
            Dim bePrograma As New BusinessEntities.Erp_Programa_BE
            Dim bePrograma_Detalle As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim Lista_Detalle As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)

            With bePrograma
                .Codigo = BusinessEntities.General.ePrograma.Man_Proveedor
                ' Obra completes the key with Man_Proveedor, giving a record separate from the
                ' Finanzas and Compras ones.
                .IdModulo = BusinessEntities.General.eModulo.Obra
                .Programa = "MANTENIMIENTO DE PROVEEDORES"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)


                'Accesos
                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Acceso_Al_Programa
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Editar
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Anular
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                ' Literal 8 again. Changing it here alone would make the Obra access list differ
                ' from the other supplier screens.
                bePrograma_Detalle.IdAcceso = 8
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Imprimir
                Lista_Detalle.Add(bePrograma_Detalle)

                .Detalles = Lista_Detalle

            End With

            'Si ya existe
            If bePrograma.IdPrograma > 0 Then
                ' Returns whatever the chosen DAO call reports and does not check the value again.
                Return Erp_Programa_DAO.Actualiza(bePrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(bePrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Registers the bank-account income movement screen in Finanzas. Its ten accesses extend the
    ''' maintenance set with closing, reversing, approving, viewing registered documents and the
    ''' literal 28.
    ''' </summary>
    Public Shared Function Tran_Movimiento_Cuenta_Banco_Ingreso_Finanzas() As Boolean
        Try

            ''*****************************************************************************
            'NUEVO MODULO - PROGRAMAS DE TRABAJO
            ''*****************************************************************************
            Dim bePrograma As New BusinessEntities.Erp_Programa_BE
            Dim bePrograma_Detalle As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim Lista_Detalle As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)

            With bePrograma
                ' The income and expense screens use different program codes in the same module,
                ' so each has its own lookup key.
                .Codigo = BusinessEntities.General.ePrograma.Tran_Movimiento_Cuenta_Banco_Ingreso
                .IdModulo = BusinessEntities.General.eModulo.Finanzas
                .Programa = "MOVIMIENTOS DE INGRESOS"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)


                'Accesos



                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                ' Acceso_Al_Programa stays first, as in every other function in this class.
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Acceso_Al_Programa
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Editar
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Anular
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                ' Cierre_Definitivo is placed between Anular and the literal 8 here. The
                ' maintenance screens do not include it.
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Cierre_Definitivo
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                ' The literal 8 keeps the same relative place after the cancel and closing
                ' entries.
                bePrograma_Detalle.IdAcceso = 8
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Imprimir
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                ' Reversar and Aprobar follow Imprimir. Only the two bank movement screens include
                ' Reversar.
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Reversar
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Aprobar
                Lista_Detalle.Add(bePrograma_Detalle)


                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                ' Ver_Documentos_Registrados appears only in the income and expense registrations.
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Ver_Documentos_Registrados
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                ' The last entry is the literal 28 and not a named eTipoAcceso member. It is
                ' stored as that number.
                bePrograma_Detalle.IdAcceso = 28
                Lista_Detalle.Add(bePrograma_Detalle)


                ' At this point the list holds ten entries in the order they were added, and it is
                ' attached before the branch below reads IdPrograma.
                .Detalles = Lista_Detalle

            End With

            'Si ya existe
            If bePrograma.IdPrograma > 0 Then
                ' The same rule applies as in the other functions: a positive id updates the
                ' existing record, and zero or below inserts a new one.
                Return Erp_Programa_DAO.Actualiza(bePrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(bePrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the bank-account expense movement screen in Finanzas. Its ten accesses are the
    ''' same as the income screen's and are added in the same order.
    ''' </summary>
    Public Shared Function Tran_Movimiento_Cuenta_Banco_Egreso_Finanzas() As Boolean
        Try

            ''*****************************************************************************
            'NUEVO MODULO - PROGRAMAS DE TRABAJO
            ''*****************************************************************************
            Dim bePrograma As New BusinessEntities.Erp_Programa_BE
            Dim bePrograma_Detalle As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim Lista_Detalle As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)

            With bePrograma
                ' Only the program code and the display name differ from the income version. The
                ' module is Finanzas in both.
                .Codigo = BusinessEntities.General.ePrograma.Tran_Movimiento_Cuenta_Banco_Egreso
                .IdModulo = BusinessEntities.General.eModulo.Finanzas
                .Programa = "MOVIMIENTOS DE EGRESOS"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)


                'Accesos



                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Acceso_Al_Programa
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Editar
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Anular
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                ' The closing access is added in the same position as in the income screen, so
                ' both lists match entry for entry.
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Cierre_Definitivo
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = 8
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Imprimir
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Reversar
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Aprobar
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Ver_Documentos_Registrados
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                ' The literal 28 again closes the list, just as it does for income movements.
                bePrograma_Detalle.IdAcceso = 28
                Lista_Detalle.Add(bePrograma_Detalle)

                .Detalles = Lista_Detalle

            End With

            'Si ya existe
            If bePrograma.IdPrograma > 0 Then
                ' The expense and income records are saved separately, each depending on its own
                ' lookup result.
                Return Erp_Programa_DAO.Actualiza(bePrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(bePrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Registers the purchase order screen under Compras with eight accesses. These add the literal
    ''' 5, Aprobar and Revision_Automatica to the basic set.
    ''' </summary>
    Public Shared Function Tran_Orden_Compra_Compras() As Boolean
        Try

            ''*****************************************************************************
            'NUEVO MODULO - PROGRAMAS DE TRABAJO
            ''*****************************************************************************
            Dim bePrograma As New BusinessEntities.Erp_Programa_BE
            Dim bePrograma_Detalle As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim Lista_Detalle As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)

            With bePrograma
                ' Tran_Orden_Compra is also registered under Obra further down, so this function
                ' only touches the Compras record.
                .Codigo = BusinessEntities.General.ePrograma.Tran_Orden_Compra
                .IdModulo = BusinessEntities.General.eModulo.Compras
                .Programa = "REGISTRO DE ORDENES DE COMPRA"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)


                'Accesos

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Acceso_Al_Programa
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Editar
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Anular
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                ' The literal 5 comes fourth, ahead of the literal 8. It is stored as the number
                ' itself.
                bePrograma_Detalle.IdAcceso = 5
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = 8
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Imprimir
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                ' Aprobar and Revision_Automatica follow Imprimir, which brings the list to eight
                ' entries.
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Aprobar
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Revision_Automatica
                Lista_Detalle.Add(bePrograma_Detalle)

                .Detalles = Lista_Detalle

            End With

            'Si ya existe
            If bePrograma.IdPrograma > 0 Then
                ' If the Compras purchase order screen already exists, it is updated, and this has
                ' no effect on the Obra record.
                Return Erp_Programa_DAO.Actualiza(bePrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(bePrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same purchase order program and same eight accesses as the Compras version, registered under
    ''' Obra.
    ''' </summary>
    Public Shared Function Tran_Orden_Compra_Obra() As Boolean
        Try

            ''*****************************************************************************
            'NUEVO MODULO - PROGRAMAS DE TRABAJO
            ''*****************************************************************************
            Dim bePrograma As New BusinessEntities.Erp_Programa_BE
            Dim bePrograma_Detalle As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim Lista_Detalle As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)

            With bePrograma
                ' The key is Tran_Orden_Compra with Obra, which sets it apart from the Compras
                ' registration above.
                .Codigo = BusinessEntities.General.ePrograma.Tran_Orden_Compra
                .IdModulo = BusinessEntities.General.eModulo.Obra
                .Programa = "REGISTRO DE ORDENES DE COMPRA"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)


                'Accesos

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Acceso_Al_Programa
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Editar
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Anular
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                ' The literals 5 and 8 follow the same order as in the Compras version.
                bePrograma_Detalle.IdAcceso = 5
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = 8
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Imprimir
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Aprobar
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                ' Revision_Automatica is the last entry, matching the Compras list.
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Revision_Automatica
                Lista_Detalle.Add(bePrograma_Detalle)

                .Detalles = Lista_Detalle

            End With

            'Si ya existe
            If bePrograma.IdPrograma > 0 Then
                ' The returned Boolean belongs only to the Obra record's insert or update.
                Return Erp_Programa_DAO.Actualiza(bePrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(bePrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Despite the function name, this registers the Tran_Orden_Compra_Desde_SC code under Compras.
    ''' It has only four accesses, with no Anular, Aprobar or Revision_Automatica entries.
    ''' </summary>
    Public Shared Function Tran_Orden_Compra_Directa_Compras() As Boolean
        Try

            ''*****************************************************************************
            'NUEVO MODULO - PROGRAMAS DE TRABAJO
            ''*****************************************************************************
            Dim bePrograma As New BusinessEntities.Erp_Programa_BE
            Dim bePrograma_Detalle As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim Lista_Detalle As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)

            With bePrograma
                ' Tran_Orden_Compra_Desde_SC is a separate code from Tran_Orden_Compra, so this
                ' record never collides with the regular purchase order screen even in the same
                ' module.
                .Codigo = BusinessEntities.General.ePrograma.Tran_Orden_Compra_Desde_SC
                .IdModulo = BusinessEntities.General.eModulo.Compras
                .Programa = "REGISTRO DE ORDENES DE COMPRA DESDE SOLICITUDES RECEPCIONADAS"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)


                'Accesos

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Acceso_Al_Programa
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Editar
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                ' Here the literal 8 comes directly after Editar, because there is no Anular entry
                ' in front of it.
                bePrograma_Detalle.IdAcceso = 8
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Imprimir
                Lista_Detalle.Add(bePrograma_Detalle)

                .Detalles = Lista_Detalle

            End With

            'Si ya existe
            If bePrograma.IdPrograma > 0 Then
                ' With four accesses the entity follows the same branch as the larger ones. The
                ' size of the list has no effect on the choice between Actualiza and Nuevo.
                Return Erp_Programa_DAO.Actualiza(bePrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(bePrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Obra counterpart of the order-from-requests screen, with the same four accesses and in the
    ''' same order.
    ''' </summary>
    Public Shared Function Tran_Orden_Compra_Directa_Obra() As Boolean
        Try

            ''*****************************************************************************
            'NUEVO MODULO - PROGRAMAS DE TRABAJO
            ''*****************************************************************************
            Dim bePrograma As New BusinessEntities.Erp_Programa_BE
            Dim bePrograma_Detalle As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim Lista_Detalle As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)

            With bePrograma
                ' The key is Tran_Orden_Compra_Desde_SC with Obra, separate from the Compras
                ' registration just above.
                .Codigo = BusinessEntities.General.ePrograma.Tran_Orden_Compra_Desde_SC
                .IdModulo = BusinessEntities.General.eModulo.Obra
                .Programa = "REGISTRO DE ORDENES DE COMPRA DESDE SOLICITUDES RECEPCIONADAS"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)


                'Accesos

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Acceso_Al_Programa
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Editar
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                ' The same literal 8 comes third, right after Editar.
                bePrograma_Detalle.IdAcceso = 8
                Lista_Detalle.Add(bePrograma_Detalle)

                bePrograma_Detalle = New BusinessEntities.Erp_Programa_BE.DetalleBE
                bePrograma_Detalle.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Imprimir
                Lista_Detalle.Add(bePrograma_Detalle)

                .Detalles = Lista_Detalle

            End With

            'Si ya existe
            If bePrograma.IdPrograma > 0 Then
                ' An existing Obra record for this code is updated. Otherwise Nuevo inserts it.
                Return Erp_Programa_DAO.Actualiza(bePrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(bePrograma)
            End If

        Catch ex As Exception
            ' The exception is rethrown with its message only, just as in every other function in
            ' this class.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
