' Registers a fixed set of application programs in the program catalog and records which client
' version a user is running. Each registration method builds an Erp_Programa_BE with a program
' code, a module and a display name, then asks Erp_Programa_DAO.Obtener_IdPrograma for an id using
' that code and module. It attaches a single full-access detail and calls Actualiza when the id is
' positive or Nuevo otherwise. The registration methods share no state and can be called in any
' order. Grabar_Version_Usuarios works on its own, inserting one row into USUARIOS_VERSIONES
' inside its own transaction.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.Definiciones
Imports TelviZo.BusinessEntities.General

Partial Public Class Seguridad_DAO

    ''' <summary>
    ''' Registers the Rpl_inventarios program under the Bds_Movimientos module with full access, and
    ''' returns whatever Boolean Actualiza or Nuevo reports. Every registration method below follows
    ''' this same sequence, changing only the code, the module and the display name, so a change to
    ''' the pattern has to be repeated in each of them.
    ''' </summary>
    Public Shared Function Rpl_inventarios() As Boolean
        Try
            ' A new entity is created on every call, so nothing carries over between registration
            ' methods or between repeated calls to the same one.
            Dim aBE As New TelviZo.BusinessEntities.Erp_Programa_BE

            With aBE
                .Codigo = General.ePrograma.Rpl_inventarios
                .IdModulo = General.eModulo.Bds_Movimientos
                ' Display names follow a "CATEGORY - NAME" pattern. This is the only text field
                ' set, so editing it changes what Actualiza sends for an existing program the next
                ' time the method runs.
                .Programa = "CONSULTAS - RPL"

                ' Codigo and IdModulo must be assigned before this line because the lookup reads
                ' them back from aBE; moving it earlier would search with their default values.
                ' The returned id is stored on the entity so the update path knows which program
                ' it refers to.
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(aBE.Codigo, aBE.IdModulo)

                Dim aDE As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                Dim aDetalles As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

                ' Exactly one detail is built and only its IdAcceso is assigned; every other
                ' DetalleBE member keeps its default value.
                aDE = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                aDE.IdAcceso = Definiciones.eTipoAcceso.Full
                aDetalles.Add(aDE)

                ' Detalles is replaced with the new list rather than appended to, so the entity
                ' handed to the DAO carries just this one full-access entry.
                .Detalles = aDetalles

                ' A positive id means the lookup found the program and the update path runs; zero
                ' or any negative value sends the entity to Nuevo. Whether a second run takes the
                ' update branch after a first insert depends on the lookup then returning a
                ' positive id.
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(aBE)
                Else
                    Return Erp_Programa_DAO.Nuevo(aBE)
                End If
            End With

        Catch ex As Exception
            ' Only the message text survives this rethrow: callers receive a plain Exception,
            ' cannot filter on the original exception type, and get no InnerException or original
            ' stack trace.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same registration sequence as Rpl_inventarios, for the KPI query program in Bds_Movimientos.
    ''' </summary>
    Public Shared Function Consulta_KPI() As Boolean
        Try
            Dim aBE As New TelviZo.BusinessEntities.Erp_Programa_BE

            With aBE
                .Codigo = General.ePrograma.Consulta_KPI
                .IdModulo = General.eModulo.Bds_Movimientos
                .Programa = "CONSULTAS - KPI"


                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(aBE.Codigo, aBE.IdModulo)

                Dim aDE As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                Dim aDetalles As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

                aDE = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                aDE.IdAcceso = Definiciones.eTipoAcceso.Full
                aDetalles.Add(aDE)

                .Detalles = aDetalles

                ' Both branches return from inside the With block and the Catch always throws, so
                ' no path reaches the end of the function without a result or an exception.
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(aBE)
                Else
                    Return Erp_Programa_DAO.Nuevo(aBE)
                End If
            End With

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the inventory cut-off audit program; apart from the code and the "AUDITORÍA"
    ''' display name it matches the methods above.
    ''' </summary>
    Public Shared Function Corte_Inventario() As Boolean
        Try
            Dim aBE As New TelviZo.BusinessEntities.Erp_Programa_BE

            With aBE
                .Codigo = General.ePrograma.Corte_Inventario
                .IdModulo = General.eModulo.Bds_Movimientos
                ' The accented characters are part of the stored name, so the source file's
                ' encoding must keep them intact or the text written to the catalog will differ.
                .Programa = "AUDITORÍA - CORTE DE INVENTARIO"

                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(aBE.Codigo, aBE.IdModulo)

                Dim aDE As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                Dim aDetalles As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

                aDE = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                aDE.IdAcceso = Definiciones.eTipoAcceso.Full
                aDetalles.Add(aDE)

                .Detalles = aDetalles

                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(aBE)
                Else
                    Return Erp_Programa_DAO.Nuevo(aBE)
                End If
            End With

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the fabric transfer program in Bds_Movimientos with one full-access detail.
    ''' </summary>
    Public Shared Function Transferencia_Telas() As Boolean
        Try
            Dim aBE As New TelviZo.BusinessEntities.Erp_Programa_BE

            With aBE
                .Codigo = General.ePrograma.Transferencia_Telas
                .IdModulo = General.eModulo.Bds_Movimientos
                .Programa = "TRANSFERENCIAS - TELAS"

                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(aBE.Codigo, aBE.IdModulo)

                Dim aDE As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                Dim aDetalles As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

                aDE = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                aDE.IdAcceso = Definiciones.eTipoAcceso.Full
                aDetalles.Add(aDE)

                .Detalles = aDetalles

                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(aBE)
                Else
                    Return Erp_Programa_DAO.Nuevo(aBE)
                End If
            End With

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the supplies transfer program. Its module and access level match
    ''' Transferencia_Telas, so the two differ only in Codigo and display name.
    ''' </summary>
    Public Shared Function Transferencia_Suministros() As Boolean
        Try
            Dim aBE As New TelviZo.BusinessEntities.Erp_Programa_BE

            With aBE
                ' The enum member has the same name as the method, and together with IdModulo it
                ' forms the pair passed to the lookup below.
                .Codigo = General.ePrograma.Transferencia_Suministros
                .IdModulo = General.eModulo.Bds_Movimientos
                .Programa = "TRANSFERENCIAS - SUMINISTROS"

                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(aBE.Codigo, aBE.IdModulo)

                Dim aDE As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                Dim aDetalles As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

                aDE = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                aDE.IdAcceso = Definiciones.eTipoAcceso.Full
                aDetalles.Add(aDE)

                .Detalles = aDetalles

                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(aBE)
                Else
                    Return Erp_Programa_DAO.Nuevo(aBE)
                End If
            End With

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the interfaces maintenance program in Bds_Movimientos, following the same
    ''' lookup-then-update-or-insert steps.
    ''' </summary>
    Public Shared Function Man_Interfaces() As Boolean
        Try
            Dim aBE As New TelviZo.BusinessEntities.Erp_Programa_BE

            With aBE
                .Codigo = General.ePrograma.Man_Interfaces
                .IdModulo = General.eModulo.Bds_Movimientos
                .Programa = "MANTENIMIENTO - INTERFACES"

                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(aBE.Codigo, aBE.IdModulo)

                Dim aDE As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                Dim aDetalles As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

                aDE = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                aDE.IdAcceso = Definiciones.eTipoAcceso.Full
                aDetalles.Add(aDE)

                .Detalles = aDetalles

                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(aBE)
                Else
                    Return Erp_Programa_DAO.Nuevo(aBE)
                End If
            End With

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' First of the six Rep_Auto_* registrations. All of them use Bds_Movimientos and a display
    ''' name beginning "REPOSICIÓN AUTOMÁTICA - ", and each grants a single full-access detail.
    ''' </summary>
    Public Shared Function Rep_Auto_Parametro_Maximo() As Boolean
        Try
            Dim aBE As New TelviZo.BusinessEntities.Erp_Programa_BE

            With aBE
                .Codigo = General.ePrograma.Rep_Auto_Parametro_Maximo
                .IdModulo = General.eModulo.Bds_Movimientos
                .Programa = "REPOSICIÓN AUTOMÁTICA - PARÁMETRO MÁXIMO"

                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(aBE.Codigo, aBE.IdModulo)

                Dim aDE As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                Dim aDetalles As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

                aDE = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                aDE.IdAcceso = Definiciones.eTipoAcceso.Full
                aDetalles.Add(aDE)

                .Detalles = aDetalles

                ' Returns Actualiza's result when the maximum-parameter program already has an id
                ' and Nuevo's otherwise; the caller gets that Boolean unchanged.
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(aBE)
                Else
                    Return Erp_Programa_DAO.Nuevo(aBE)
                End If
            End With

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the sales analysis program of the automatic replenishment group.
    ''' </summary>
    Public Shared Function Rep_Auto_Analisis_Venta() As Boolean
        Try
            Dim aBE As New TelviZo.BusinessEntities.Erp_Programa_BE

            With aBE
                .Codigo = General.ePrograma.Rep_Auto_Analisis_Venta
                .IdModulo = General.eModulo.Bds_Movimientos
                .Programa = "REPOSICIÓN AUTOMÁTICA - ANÁLISIS DE VENTAS"

                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(aBE.Codigo, aBE.IdModulo)

                Dim aDE As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                Dim aDetalles As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

                aDE = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                aDE.IdAcceso = Definiciones.eTipoAcceso.Full
                aDetalles.Add(aDE)

                .Detalles = aDetalles

                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(aBE)
                Else
                    Return Erp_Programa_DAO.Nuevo(aBE)
                End If
            End With

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the store-line parameter program of the automatic replenishment group.
    ''' </summary>
    Public Shared Function Rep_Auto_Parametro_Tienda_Linea() As Boolean
        Try
            Dim aBE As New TelviZo.BusinessEntities.Erp_Programa_BE

            With aBE
                .Codigo = General.ePrograma.Rep_Auto_Parametro_Tienda_Linea
                .IdModulo = General.eModulo.Bds_Movimientos
                .Programa = "REPOSICIÓN AUTOMÁTICA - PARÁMETRO TIENDA LÍNEA"

                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(aBE.Codigo, aBE.IdModulo)

                Dim aDE As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                Dim aDetalles As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

                aDE = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                aDE.IdAcceso = Definiciones.eTipoAcceso.Full
                aDetalles.Add(aDE)

                .Detalles = aDetalles

                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(aBE)
                Else
                    Return Erp_Programa_DAO.Nuevo(aBE)
                End If
            End With

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the SOQ calculation program; "SOQ" is used as it appears in the enum member and
    ''' the display name.
    ''' </summary>
    Public Shared Function Rep_Auto_Calculo_SOQ() As Boolean
        Try
            Dim aBE As New TelviZo.BusinessEntities.Erp_Programa_BE

            With aBE
                .Codigo = General.ePrograma.Rep_Auto_Calculo_SOQ
                .IdModulo = General.eModulo.Bds_Movimientos
                .Programa = "REPOSICIÓN AUTOMÁTICA - CÁLCULO SOQ"

                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(aBE.Codigo, aBE.IdModulo)

                Dim aDE As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                Dim aDetalles As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

                aDE = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                aDE.IdAcceso = Definiciones.eTipoAcceso.Full
                aDetalles.Add(aDE)

                .Detalles = aDetalles

                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(aBE)
                Else
                    Return Erp_Programa_DAO.Nuevo(aBE)
                End If
            End With

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the routes master program of the automatic replenishment group.
    ''' </summary>
    Public Shared Function Rep_Auto_Maestro_Rutas() As Boolean
        Try
            Dim aBE As New TelviZo.BusinessEntities.Erp_Programa_BE

            With aBE
                .Codigo = General.ePrograma.Rep_Auto_Maestro_Rutas
                .IdModulo = General.eModulo.Bds_Movimientos
                .Programa = "REPOSICIÓN AUTOMÁTICA - MAESTRO DE RUTAS"

                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(aBE.Codigo, aBE.IdModulo)

                Dim aDE As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                Dim aDetalles As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

                aDE = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                aDE.IdAcceso = Definiciones.eTipoAcceso.Full
                aDetalles.Add(aDE)

                .Detalles = aDetalles

                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(aBE)
                Else
                    Return Erp_Programa_DAO.Nuevo(aBE)
                End If
            End With

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the Maestro_Repo program, the last of the six automatic replenishment
    ''' registrations.
    ''' </summary>
    Public Shared Function Rep_Auto_Maestro_Repo() As Boolean
        Try
            Dim aBE As New TelviZo.BusinessEntities.Erp_Programa_BE

            With aBE
                .Codigo = General.ePrograma.Rep_Auto_Maestro_Repo
                .IdModulo = General.eModulo.Bds_Movimientos
                .Programa = "REPOSICIÓN AUTOMÁTICA - MAESTRO REPO"

                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(aBE.Codigo, aBE.IdModulo)

                Dim aDE As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                Dim aDetalles As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

                aDE = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                aDE.IdAcceso = Definiciones.eTipoAcceso.Full
                aDetalles.Add(aDE)

                .Detalles = aDetalles

                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(aBE)
                Else
                    Return Erp_Programa_DAO.Nuevo(aBE)
                End If
            End With

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the transfer parameters program, sharing the "TRANSFERENCIAS" display prefix with
    ''' the fabric and supplies transfer methods.
    ''' </summary>
    Public Shared Function Transferencias_Parametros() As Boolean
        Try
            Dim aBE As New TelviZo.BusinessEntities.Erp_Programa_BE

            With aBE
                .Codigo = General.ePrograma.Transferencias_Parametros
                .IdModulo = General.eModulo.Bds_Movimientos
                .Programa = "TRANSFERENCIAS - PARÁMETROS"

                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(aBE.Codigo, aBE.IdModulo)

                Dim aDE As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                Dim aDetalles As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

                aDE = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                aDE.IdAcceso = Definiciones.eTipoAcceso.Full
                aDetalles.Add(aDE)

                .Detalles = aDetalles

                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(aBE)
                Else
                    Return Erp_Programa_DAO.Nuevo(aBE)
                End If
            End With

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the program for pre-distributed transfers awaiting approval. It has the longest
    ''' display name here, so any column length limit in the catalog would affect this entry first.
    ''' </summary>
    Public Shared Function TRF_PreD_Por_Aprobar() As Boolean
        Try
            Dim aBE As New TelviZo.BusinessEntities.Erp_Programa_BE

            With aBE
                .Codigo = General.ePrograma.TRF_PreD_Por_Aprobar
                .IdModulo = General.eModulo.Bds_Movimientos
                .Programa = "TRANSFERENCIAS - TRANSFERENCIAS PRE-DISTRIBUÍDAS POR APROBAR"

                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(aBE.Codigo, aBE.IdModulo)

                Dim aDE As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                Dim aDetalles As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

                aDE = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                aDE.IdAcceso = Definiciones.eTipoAcceso.Full
                aDetalles.Add(aDE)

                .Detalles = aDetalles

                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(aBE)
                Else
                    Return Erp_Programa_DAO.Nuevo(aBE)
                End If
            End With

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the channel maintenance program in Bds_Movimientos.
    ''' </summary>
    Public Shared Function Man_Canal() As Boolean
        Try
            Dim aBE As New TelviZo.BusinessEntities.Erp_Programa_BE

            With aBE
                .Codigo = General.ePrograma.Man_Canal
                .IdModulo = General.eModulo.Bds_Movimientos
                .Programa = "MANTENIMIENTO - CANAL"

                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(aBE.Codigo, aBE.IdModulo)

                Dim aDE As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                Dim aDetalles As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

                aDE = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                aDE.IdAcceso = Definiciones.eTipoAcceso.Full
                aDetalles.Add(aDE)

                .Detalles = aDetalles

                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(aBE)
                Else
                    Return Erp_Programa_DAO.Nuevo(aBE)
                End If
            End With

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Registers the stock balance cross-check query. The slash in the display name is stored as
    ''' literal text.
    ''' </summary>
    Public Shared Function CruceSaldos_compras() As Boolean
        Try
            Dim aBE As New TelviZo.BusinessEntities.Erp_Programa_BE

            With aBE
                .Codigo = General.ePrograma.CruceSaldos_compras
                .IdModulo = General.eModulo.Bds_Movimientos
                .Programa = "CONSULTAS - CRUCE DE SALDOS/NIVELES DE STOCK"

                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(aBE.Codigo, aBE.IdModulo)

                Dim aDE As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                Dim aDetalles As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

                aDE = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                aDE.IdAcceso = Definiciones.eTipoAcceso.Full
                aDetalles.Add(aDE)

                .Detalles = aDetalles

                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(aBE)
                Else
                    Return Erp_Programa_DAO.Nuevo(aBE)
                End If
            End With

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Writes one audit row recording a user's client version. The parameters have no declared
    ''' type, so they arrive as Object and are converted when bound. The method returns True only
    ''' after a commit, returns False after a rollback when the row count is wrong, and rethrows any
    ''' failure as a plain Exception carrying the message.
    ''' </summary>
    Public Shared Function Grabar_Version_Usuarios(ByVal codigo_usuario, ByVal version, ByVal idsucursal) As Boolean
        ' A new SqlDatabase is built from General.Conexion on every call, so no connection or
        ' database object is shared between calls.
        Dim aDb As New SqlDatabase(General.Conexion)
        Dim aSQL As String
        Dim aCn As DbConnection
        Dim aTr As DbTransaction

        Dim aCmd As DbCommand
        Dim aEsExitoso As Boolean

        Try

            aCn = aDb.CreateConnection
            Try
                aCn.Open()
                ' The transaction covers this single insert, so the commit or rollback below
                ' depends only on the row count that this statement reports.
                aTr = aCn.BeginTransaction

                Try
                    ' The fecha column is filled by the server's getdate(), so the timestamp comes
                    ' from the database server's clock and not the client's. The sistema column
                    ' always receives the same fixed label.
                    aSQL = "INSERT INTO USUARIOS_VERSIONES (codigo_usuario, maquina,version,fecha, idsucursal, sistema ) " & _
                            "VALUES (@codigo_usuario, @maquina, @version, getdate(), @idsucursal, 'SoluFlex Comercial' )"


                    aCmd = aDb.GetSqlStringCommand(aSQL)
                    ' If(x, "") replaces Nothing with an empty string, so a missing user code or
                    ' version is stored as empty text rather than NULL. idsucursal gets no such
                    ' fallback and is bound as Int32 as given.
                    aDb.AddInParameter(aCmd, "@codigo_usuario", DbType.String, If(codigo_usuario, ""))
                    ' The machine value comes from Definiciones.Maquina(), with the same
                    ' empty-string fallback when it returns Nothing.
                    aDb.AddInParameter(aCmd, "@maquina", DbType.String, If(Definiciones.Maquina(), ""))
                    aDb.AddInParameter(aCmd, "@version", DbType.String, If(version, ""))
                    aDb.AddInParameter(aCmd, "@idsucursal", DbType.Int32, idsucursal)

                    ' CommandTimeout is measured in seconds, so this value lets the insert wait
                    ' far beyond the usual ADO.NET default of 30 seconds before giving up.
                    aCmd.CommandTimeout = 100000000

                    ' Only exactly one affected row counts as success; any other count, including
                    ' zero, leads to a rollback and a False result.
                    aEsExitoso = (aDb.ExecuteNonQuery(aCmd, aTr) = 1)

                    If aEsExitoso Then
                        aTr.Commit()
                        Return True
                    Else
                        aTr.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ' The transaction is rolled back before the rethrow so that no pending work is
                    ' left open when the Finally block disposes the connection.
                    aTr.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            Finally
                ' Finally also runs after the Return statements, so the connection is disposed on
                ' the commit, rollback and exception paths. If Open itself fails, no transaction
                ' exists yet and control goes straight here and then to the outer Catch.
                If Not aCn Is Nothing Then aCn.Dispose()
            End Try
        Catch ex As Exception
            ' The outer Catch wraps the error again; after two wrappings only the original message
            ' text is left.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the work order program. This and the next two methods use the Desarrollo module
    ''' instead of Bds_Movimientos.
    ''' </summary>
    Public Shared Function btnOT() As Boolean
        Try
            Dim aBE As New TelviZo.BusinessEntities.Erp_Programa_BE

            With aBE
                .Codigo = General.ePrograma.btnOT
                ' The lookup receives this module together with the code, so moving these three
                ' programs to another module would change the arguments passed to
                ' Obtener_IdPrograma and possibly which branch runs.
                .IdModulo = General.eModulo.Desarrollo
                .Programa = "DESARROLLO - ORDEN DE TRABAJO"

                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(aBE.Codigo, aBE.IdModulo)

                Dim aDE As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                Dim aDetalles As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

                aDE = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                aDE.IdAcceso = Definiciones.eTipoAcceso.Full
                aDetalles.Add(aDE)

                .Detalles = aDetalles

                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(aBE)
                Else
                    Return Erp_Programa_DAO.Nuevo(aBE)
                End If
            End With

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the development order program under Desarrollo with one full-access detail.
    ''' </summary>
    Public Shared Function btnOD() As Boolean
        Try
            Dim aBE As New TelviZo.BusinessEntities.Erp_Programa_BE

            With aBE
                .Codigo = General.ePrograma.btnOD
                .IdModulo = General.eModulo.Desarrollo
                .Programa = "DESARROLLO - ORDEN DE DESARROLLO"

                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(aBE.Codigo, aBE.IdModulo)

                Dim aDE As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                Dim aDetalles As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

                aDE = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                aDE.IdAcceso = Definiciones.eTipoAcceso.Full
                aDetalles.Add(aDE)

                .Detalles = aDetalles

                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(aBE)
                Else
                    Return Erp_Programa_DAO.Nuevo(aBE)
                End If
            End With

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the budgeted-versus-executed program, the last of the three Desarrollo
    ''' registrations.
    ''' </summary>
    Public Shared Function btnPresupuestadoEjecutado() As Boolean
        Try
            Dim aBE As New TelviZo.BusinessEntities.Erp_Programa_BE

            With aBE
                .Codigo = General.ePrograma.btnPresupuestadoEjecutado
                .IdModulo = General.eModulo.Desarrollo
                .Programa = "DESARROLLO - PRESUPUESTADO VS EJECUTADO"

                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(aBE.Codigo, aBE.IdModulo)

                Dim aDE As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                Dim aDetalles As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)

                aDE = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
                aDE.IdAcceso = Definiciones.eTipoAcceso.Full
                aDetalles.Add(aDE)

                .Detalles = aDetalles

                ' As in every registration here, a positive id sends the entity to Actualiza and
                ' anything else sends it to Nuevo, and the DAO's Boolean is returned as is.
                If .IdPrograma > 0 Then
                    Return Erp_Programa_DAO.Actualiza(aBE)
                Else
                    Return Erp_Programa_DAO.Nuevo(aBE)
                End If
            End With

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
