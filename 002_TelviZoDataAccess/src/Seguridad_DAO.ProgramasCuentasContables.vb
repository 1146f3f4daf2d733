' Registers the security catalog entry for a set of accounting, finance and administration
' screens, one shared function per screen. Each function fills an Erp_Programa_BE with a program
' code, a module and a display name, then asks Erp_Programa_DAO.Obtener_IdPrograma for the id
' already stored under that code and module. It attaches a fresh list of DetalleBE rows, one per
' access type the screen offers. It then calls Erp_Programa_DAO.Nuevo when the id is not positive
' and Actualiza otherwise, returning that call's Boolean. The functions share no state, and none
' calls another, so they can run in any order or alone.
Imports TelviZo.Utilitario
Imports ADO = Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports General = TelviZo.BusinessEntities.General
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports TelviZo.DocumentosElectronicos
Imports TelviZo.Utilitarios
Imports TelviZo.SRI
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.RRHH
Imports TelviZo.Contabilidad
Imports TelviZo.BusinessEntities.SRI
Imports System.Web.UI


Imports TelviZo.BusinessEntities.ErrorApp


Imports TelviZo.BusinessEntities.Migracion.Precios
Imports TelviZo.BusinessEntities.Inventarios
Imports System.Data.Common
Imports TelviZo.Op
Imports System.Data.SqlServerCe


Partial Public Class Seguridad_DAO

    ''' <summary>
    ''' Upserts the period-closing program in the Contabilidad module with five access types.
    ''' Besides Consultar, Visualizador_de_Documento and Imprimir, it grants two closing-specific
    ''' accesses: LibroContableCierreAnioContabilidad and LibroAperturaAnioContabilidad. It returns
    ''' whatever Nuevo or Actualiza returns. Because the access list is rebuilt from scratch on
    ''' every call, this method alone defines which accesses the program is sent with; adding or
    ''' removing an access means editing the Add blocks below.
    ''' </summary>
    Public Shared Function Tran_Libro_Contable_Cierre_Anio_Contabilidad() As Boolean
        Try
            Dim _Erp_Program_BE As New Erp_Programa_BE
            Dim _Erp_Programa_Accesos As New List(Of Erp_Programa_BE.DetalleBE)
            Dim _Erp_Programa_BE_D As Erp_Programa_BE.DetalleBE
            _Erp_Program_BE.Codigo = General.ePrograma.CierrePeriodosContables
            _Erp_Program_BE.IdModulo = General.eModulo.Contabilidad
            _Erp_Program_BE.Programa = "CIERRE DE PERIODOS"
            ' This must come after Codigo and IdModulo are set, because the lookup reads them from
            ' the entity. The Programa text plays no part in the lookup, so renaming the display
            ' string still finds the same id, while changing the code or the module changes the
            ' key that is searched.
            _Erp_Program_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Erp_Program_BE.Codigo, _Erp_Program_BE.IdModulo)


            ' Each access gets its own New DetalleBE before Add. Reusing the variable without New
            ' would put the same object in the list several times, and the last IdAcceso assigned
            ' would show up in every entry. Only IdAcceso is filled here; the program id is left
            ' for the DAO to handle.
            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Consultar
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            ' The closing and opening ledger accesses are specific to this screen and appear in no
            ' other function of this class.
            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.LibroContableCierreAnioContabilidad
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.LibroAperturaAnioContabilidad
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Visualizador_de_Documento
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Imprimir
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Program_BE.Detalles = _Erp_Programa_Accesos

            ' The branch depends only on the looked-up id. For example, a lookup returning 0, or
            ' any negative value, gives Not (0 > 0) = True, so Nuevo inserts the program. A lookup
            ' returning 15 gives Not (15 > 0) = False, so Actualiza rewrites program 15 with this
            ' access list.
            If Not (_Erp_Program_BE.IdPrograma > 0) Then
                Return Erp_Programa_DAO.Nuevo(_Erp_Program_BE)
            Else
                Return Erp_Programa_DAO.Actualiza(_Erp_Program_BE)
            End If
        Catch ex As Exception
            ' The caller receives a plain Exception built only from the original message. The
            ' original exception type is not passed on, and it is not set as InnerException, so
            ' callers cannot catch specific database exception types from these functions.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the automatic ledger maintenance program in the Finanzas module. It offers
    ''' Consultar, Modificar, Visualizador_de_Documento and Imprimir but no Nuevo, so the grant set
    ''' covers viewing and editing existing entries only.
    ''' </summary>
    Public Shared Function Man_Libro_Contable_Automatico_Finanzas() As Boolean
        Try
            Dim _Erp_Program_BE As New Erp_Programa_BE
            Dim _Erp_Programa_Accesos As New List(Of Erp_Programa_BE.DetalleBE)
            Dim _Erp_Programa_BE_D As Erp_Programa_BE.DetalleBE
            _Erp_Program_BE.Codigo = General.ePrograma.MantenimientoLibroContableAutomatico
            _Erp_Program_BE.IdModulo = General.eModulo.Finanzas
            _Erp_Program_BE.Programa = "MANTENIMIENTO DE LIBRO CONTABLE AUTOMATICO"
            _Erp_Program_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Erp_Program_BE.Codigo, _Erp_Program_BE.IdModulo)


            ' The access order here sets the order of Detalles; the shown code gives no meaning to
            ' that order beyond the list sequence handed to the DAO.
            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Consultar
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Modificar
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Visualizador_de_Documento
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Imprimir
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Program_BE.Detalles = _Erp_Programa_Accesos

            If Not (_Erp_Program_BE.IdPrograma > 0) Then
                Return Erp_Programa_DAO.Nuevo(_Erp_Program_BE)
            Else
                Return Erp_Programa_DAO.Actualiza(_Erp_Program_BE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the cost-centre type maintenance program under the SistemasAdministrador module. It
    ''' is one of the fullest access sets in this class: Consultar, Nuevo, Modificar,
    ''' Visualizador_de_Documento and Imprimir.
    ''' </summary>
    Public Shared Function Man_Centro_Costo_Cabecera_Administrador() As Boolean
        Try
            Dim _Erp_Program_BE As New Erp_Programa_BE
            Dim _Erp_Programa_Accesos As New List(Of Erp_Programa_BE.DetalleBE)
            Dim _Erp_Programa_BE_D As Erp_Programa_BE.DetalleBE
            ' The Codigo enum value and the module together identify the record. Moving this
            ' program to another module would make Obtener_IdPrograma search a different key pair.
            _Erp_Program_BE.Codigo = General.ePrograma.MantenimientoTipoCentroCosto
            _Erp_Program_BE.IdModulo = General.eModulo.SistemasAdministrador
            _Erp_Program_BE.Programa = "MANTENIMIENTO DE TIPO DE CENTRO DE COSTO"
            _Erp_Program_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Erp_Program_BE.Codigo, _Erp_Program_BE.IdModulo)


            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Consultar
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Nuevo
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Modificar
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Visualizador_de_Documento
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Imprimir
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Program_BE.Detalles = _Erp_Programa_Accesos

            If Not (_Erp_Program_BE.IdPrograma > 0) Then
                Return Erp_Programa_DAO.Nuevo(_Erp_Program_BE)
            Else
                Return Erp_Programa_DAO.Actualiza(_Erp_Program_BE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the per-company cost-centre program, also under SistemasAdministrador. Unlike the
    ''' cost-centre type screen above, it grants Anular instead of Modificar, so the access set is
    ''' Consultar, Nuevo, Anular, Visualizador_de_Documento and Imprimir.
    ''' </summary>
    Public Shared Function Man_Centro_Costo_Empresa_Administrador() As Boolean
        Try
            Dim _Erp_Program_BE As New Erp_Programa_BE
            Dim _Erp_Programa_Accesos As New List(Of Erp_Programa_BE.DetalleBE)
            Dim _Erp_Programa_BE_D As Erp_Programa_BE.DetalleBE
            _Erp_Program_BE.Codigo = General.ePrograma.MantenimientoCentroCostoEmpresa
            _Erp_Program_BE.IdModulo = General.eModulo.SistemasAdministrador
            _Erp_Program_BE.Programa = "MANTENIMIENTO DE CENTRO DE COSTO POR EMPRESA"
            _Erp_Program_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Erp_Program_BE.Codigo, _Erp_Program_BE.IdModulo)


            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Consultar
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Nuevo
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            ' Anular is the access that sets this program apart from the other administrator
            ' programs here, which grant Modificar instead.
            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Anular
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Visualizador_de_Documento
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Imprimir
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Program_BE.Detalles = _Erp_Programa_Accesos

            If Not (_Erp_Program_BE.IdPrograma > 0) Then
                Return Erp_Programa_DAO.Nuevo(_Erp_Program_BE)
            Else
                Return Erp_Programa_DAO.Actualiza(_Erp_Program_BE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the account analysis query program in Contabilidad. Query-only programs like this
    ''' carry just two accesses, Consultar and Visualizador_de_Documento, with no Imprimir or edit
    ''' rights.
    ''' </summary>
    Public Shared Function Con_Analisis_Cuenta_Contabilidad() As Boolean
        Try
            Dim _Erp_Program_BE As New Erp_Programa_BE
            Dim _Erp_Programa_Accesos As New List(Of Erp_Programa_BE.DetalleBE)
            Dim _Erp_Programa_BE_D As Erp_Programa_BE.DetalleBE
            _Erp_Program_BE.Codigo = General.ePrograma.ConsultaAnalisisCuenta
            _Erp_Program_BE.IdModulo = General.eModulo.Contabilidad
            _Erp_Program_BE.Programa = "CONSULTA DE ANALISIS DE CUENTAS"
            _Erp_Program_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Erp_Program_BE.Codigo, _Erp_Program_BE.IdModulo)


            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Consultar
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Visualizador_de_Documento
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Program_BE.Detalles = _Erp_Programa_Accesos

            ' Same insert-or-update rule as every function in this class: a non-positive lookup
            ' result leads to Nuevo, and a positive one leads to Actualiza on that id.
            If Not (_Erp_Program_BE.IdPrograma > 0) Then
                Return Erp_Programa_DAO.Nuevo(_Erp_Program_BE)
            Else
                Return Erp_Programa_DAO.Actualiza(_Erp_Program_BE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the authorization maintenance program under SistemasAdministrador. It uses the same
    ''' five-access set as the cost-centre type program: Consultar, Nuevo, Modificar,
    ''' Visualizador_de_Documento and Imprimir.
    ''' </summary>
    Public Shared Function Man_SRI_Autorizacion_Administrador() As Boolean
        Try
            Dim _Erp_Program_BE As New Erp_Programa_BE
            Dim _Erp_Programa_Accesos As New List(Of Erp_Programa_BE.DetalleBE)
            Dim _Erp_Programa_BE_D As Erp_Programa_BE.DetalleBE
            _Erp_Program_BE.Codigo = General.ePrograma.MantenimientoAutorizacion
            _Erp_Program_BE.IdModulo = General.eModulo.SistemasAdministrador
            _Erp_Program_BE.Programa = "MANTENIMIENTO DE AUTORIZACIONES"
            ' On a second run the lookup returns the id that the first run's Nuevo stored,
            ' assuming the DAO persisted it under this code and module. In that case the Actualiza
            ' branch is taken, so calling this repeatedly does not go through Nuevo again.
            _Erp_Program_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Erp_Program_BE.Codigo, _Erp_Program_BE.IdModulo)


            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Consultar
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Nuevo
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Modificar
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Visualizador_de_Documento
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Imprimir
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Program_BE.Detalles = _Erp_Programa_Accesos

            If Not (_Erp_Program_BE.IdPrograma > 0) Then
                Return Erp_Programa_DAO.Nuevo(_Erp_Program_BE)
            Else
                Return Erp_Programa_DAO.Actualiza(_Erp_Program_BE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the analytic-by-account analysis query in Contabilidad with only Consultar and
    ''' Visualizador_de_Documento.
    ''' </summary>
    Public Shared Function Con_Analisis_Cuenta_Analitico_Contabilidad() As Boolean
        Try
            Dim _Erp_Program_BE As New Erp_Programa_BE
            Dim _Erp_Programa_Accesos As New List(Of Erp_Programa_BE.DetalleBE)
            Dim _Erp_Programa_BE_D As Erp_Programa_BE.DetalleBE
            _Erp_Program_BE.Codigo = General.ePrograma.ConsultaAnalisisCuentaAnalitico
            _Erp_Program_BE.IdModulo = General.eModulo.Contabilidad
            _Erp_Program_BE.Programa = "CONSULTA DE ANALISIS DE ANALITICO POR CUENTA"
            _Erp_Program_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Erp_Program_BE.Codigo, _Erp_Program_BE.IdModulo)


            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Consultar
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Visualizador_de_Documento
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Program_BE.Detalles = _Erp_Programa_Accesos

            If Not (_Erp_Program_BE.IdPrograma > 0) Then
                Return Erp_Programa_DAO.Nuevo(_Erp_Program_BE)
            Else
                Return Erp_Programa_DAO.Actualiza(_Erp_Program_BE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the cost-centre-by-account analysis query in Contabilidad. It uses the same
    ''' two-access query pattern as the other analysis programs.
    ''' </summary>
    Public Shared Function Con_Analisis_Cuenta_Centro_Costo_Contabilidad() As Boolean
        Try
            Dim _Erp_Program_BE As New Erp_Programa_BE
            Dim _Erp_Programa_Accesos As New List(Of Erp_Programa_BE.DetalleBE)
            Dim _Erp_Programa_BE_D As Erp_Programa_BE.DetalleBE
            _Erp_Program_BE.Codigo = General.ePrograma.ConsultaAnalisisCuentaCentroCosto
            _Erp_Program_BE.IdModulo = General.eModulo.Contabilidad
            _Erp_Program_BE.Programa = "CONSULTA DE ANALISIS DE CENTRO DE COSTO POR CUENTA"
            _Erp_Program_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Erp_Program_BE.Codigo, _Erp_Program_BE.IdModulo)


            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Consultar
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Visualizador_de_Documento
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Program_BE.Detalles = _Erp_Programa_Accesos

            If Not (_Erp_Program_BE.IdPrograma > 0) Then
                Return Erp_Programa_DAO.Nuevo(_Erp_Program_BE)
            Else
                Return Erp_Programa_DAO.Actualiza(_Erp_Program_BE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the automatic account maintenance program in Finanzas. It follows the
    ''' edit-without-create pattern: Consultar, Modificar, Visualizador_de_Documento and Imprimir.
    ''' </summary>
    Public Shared Function Man_Cuenta_Automatica_Finanzas() As Boolean
        Try
            Dim _Erp_Program_BE As New Erp_Programa_BE
            Dim _Erp_Programa_Accesos As New List(Of Erp_Programa_BE.DetalleBE)
            Dim _Erp_Programa_BE_D As Erp_Programa_BE.DetalleBE
            _Erp_Program_BE.Codigo = General.ePrograma.MantenimientoCuentaAutomatica
            _Erp_Program_BE.IdModulo = General.eModulo.Finanzas
            _Erp_Program_BE.Programa = "MANTENIMIENTO DE CUENTA AUTOMATICA"
            _Erp_Program_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Erp_Program_BE.Codigo, _Erp_Program_BE.IdModulo)


            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Consultar
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Modificar
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Visualizador_de_Documento
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Imprimir
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Program_BE.Detalles = _Erp_Programa_Accesos

            If Not (_Erp_Program_BE.IdPrograma > 0) Then
                Return Erp_Programa_DAO.Nuevo(_Erp_Program_BE)
            Else
                Return Erp_Programa_DAO.Actualiza(_Erp_Program_BE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the cash-and-bank account program in Finanzas. The display name differs from the
    ''' enum member name, but only the enum value and the module are used for the lookup. The access
    ''' set matches the other Finanzas maintenance programs that have no Nuevo.
    ''' </summary>
    Public Shared Function Man_Cuenta_Banco_Automatico_Finanzas() As Boolean
        Try
            Dim _Erp_Program_BE As New Erp_Programa_BE
            Dim _Erp_Programa_Accesos As New List(Of Erp_Programa_BE.DetalleBE)
            Dim _Erp_Programa_BE_D As Erp_Programa_BE.DetalleBE
            _Erp_Program_BE.Codigo = General.ePrograma.MantenimientoCuentaBanco
            _Erp_Program_BE.IdModulo = General.eModulo.Finanzas
            _Erp_Program_BE.Programa = "MANTENIMIENTO DE CUENTA PARA CAJA Y BANCO"
            _Erp_Program_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Erp_Program_BE.Codigo, _Erp_Program_BE.IdModulo)


            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Consultar
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Modificar
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Visualizador_de_Documento
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Imprimir
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Program_BE.Detalles = _Erp_Programa_Accesos

            If Not (_Erp_Program_BE.IdPrograma > 0) Then
                Return Erp_Programa_DAO.Nuevo(_Erp_Program_BE)
            Else
                Return Erp_Programa_DAO.Actualiza(_Erp_Program_BE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the voucher query program in Contabilidad with the two query accesses, Consultar and
    ''' Visualizador_de_Documento.
    ''' </summary>
    Public Shared Function Con_Comprobante_Contabilidad() As Boolean
        Try
            Dim _Erp_Program_BE As New Erp_Programa_BE
            Dim _Erp_Programa_Accesos As New List(Of Erp_Programa_BE.DetalleBE)
            Dim _Erp_Programa_BE_D As Erp_Programa_BE.DetalleBE
            _Erp_Program_BE.Codigo = General.ePrograma.ComprobanteConsulta
            _Erp_Program_BE.IdModulo = General.eModulo.Contabilidad
            _Erp_Program_BE.Programa = "CONSULTA DE COMPROBANTES"
            _Erp_Program_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Erp_Program_BE.Codigo, _Erp_Program_BE.IdModulo)


            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Consultar
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Visualizador_de_Documento
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Program_BE.Detalles = _Erp_Programa_Accesos

            If Not (_Erp_Program_BE.IdPrograma > 0) Then
                Return Erp_Programa_DAO.Nuevo(_Erp_Program_BE)
            Else
                Return Erp_Programa_DAO.Actualiza(_Erp_Program_BE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the inconsistent-voucher query program in Contabilidad. It is separate from the
    ''' plain voucher query because it has its own ePrograma code, so the two get independent ids
    ''' and access lists.
    ''' </summary>
    Public Shared Function Con_Comprobante_Inconsistente_Contabilidad() As Boolean
        Try
            Dim _Erp_Program_BE As New Erp_Programa_BE
            Dim _Erp_Programa_Accesos As New List(Of Erp_Programa_BE.DetalleBE)
            Dim _Erp_Programa_BE_D As Erp_Programa_BE.DetalleBE
            _Erp_Program_BE.Codigo = General.ePrograma.ComprobanteConsultaInconsistente
            _Erp_Program_BE.IdModulo = General.eModulo.Contabilidad
            _Erp_Program_BE.Programa = "CONSULTA DE COMPROBANTES INCONSISTENTES"
            _Erp_Program_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Erp_Program_BE.Codigo, _Erp_Program_BE.IdModulo)


            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Consultar
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Visualizador_de_Documento
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Program_BE.Detalles = _Erp_Programa_Accesos

            If Not (_Erp_Program_BE.IdPrograma > 0) Then
                Return Erp_Programa_DAO.Nuevo(_Erp_Program_BE)
            Else
                Return Erp_Programa_DAO.Actualiza(_Erp_Program_BE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the accounting entry maintenance program in Finanzas. Its four accesses are
    ''' Consultar, Modificar, Visualizador_de_Documento and Imprimir.
    ''' </summary>
    Public Shared Function Man_Partida_Contable_Finanzas() As Boolean
        Try
            Dim _Erp_Program_BE As New Erp_Programa_BE
            Dim _Erp_Programa_Accesos As New List(Of Erp_Programa_BE.DetalleBE)
            Dim _Erp_Programa_BE_D As Erp_Programa_BE.DetalleBE
            ' The enums here are written with the BusinessEntities prefix instead of the General
            ' alias; the lookup still receives whatever values these members hold.
            _Erp_Program_BE.Codigo = BusinessEntities.General.ePrograma.MantenimientoPartidaContable
            _Erp_Program_BE.IdModulo = BusinessEntities.General.eModulo.Finanzas
            _Erp_Program_BE.Programa = "MANTENIMIENTO DE PARTIDAS CONTABLES"
            _Erp_Program_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Erp_Program_BE.Codigo, _Erp_Program_BE.IdModulo)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Consultar
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Modificar
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Visualizador_de_Documento
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Imprimir
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Program_BE.Detalles = _Erp_Programa_Accesos

            If Not (_Erp_Program_BE.IdPrograma > 0) Then
                Return Erp_Programa_DAO.Nuevo(_Erp_Program_BE)
            Else
                Return Erp_Programa_DAO.Actualiza(_Erp_Program_BE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the linking-account query program in Contabilidad, written with the BusinessEntities
    ''' prefix like the entry maintenance function. It grants only Consultar and
    ''' Visualizador_de_Documento.
    ''' </summary>
    Public Shared Function Con_Cuenta_Amarre_Contabilidad() As Boolean
        Try
            Dim _Erp_Program_BE As New Erp_Programa_BE
            Dim _Erp_Programa_Accesos As New List(Of Erp_Programa_BE.DetalleBE)
            Dim _Erp_Programa_BE_D As Erp_Programa_BE.DetalleBE
            _Erp_Program_BE.Codigo = BusinessEntities.General.ePrograma.CuentaAmarreConsulta
            _Erp_Program_BE.IdModulo = BusinessEntities.General.eModulo.Contabilidad
            _Erp_Program_BE.Programa = "CONSULTA DE CUENTAS DE AMARRE"
            _Erp_Program_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Erp_Program_BE.Codigo, _Erp_Program_BE.IdModulo)


            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Consultar
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Visualizador_de_Documento
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Program_BE.Detalles = _Erp_Programa_Accesos

            If Not (_Erp_Program_BE.IdPrograma > 0) Then
                Return Erp_Programa_DAO.Nuevo(_Erp_Program_BE)
            Else
                Return Erp_Programa_DAO.Actualiza(_Erp_Program_BE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the general ledger report program in Contabilidad. It is the only function in this
    ''' class that grants Reporte, and it grants it in place of Visualizador_de_Documento, so the
    ''' program carries Consultar and Reporte.
    ''' </summary>
    Public Shared Function Rpt_Mayor_General_Contabilidad() As Boolean
        Try
            Dim _Erp_Program_BE As New Erp_Programa_BE
            Dim _Erp_Programa_Accesos As New List(Of Erp_Programa_BE.DetalleBE)
            Dim _Erp_Programa_BE_D As Erp_Programa_BE.DetalleBE
            _Erp_Program_BE.Codigo = General.ePrograma.ReporteMayorGeneral
            _Erp_Program_BE.IdModulo = General.eModulo.Contabilidad
            _Erp_Program_BE.Programa = "REPORTE DE MAYOR GENERAL"
            _Erp_Program_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Erp_Program_BE.Codigo, _Erp_Program_BE.IdModulo)


            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Consultar
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            ' Reporte replaces the viewer access here; a user granted this program gets no
            ' Visualizador_de_Documento entry from this list.
            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Reporte
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Program_BE.Detalles = _Erp_Programa_Accesos

            If Not (_Erp_Program_BE.IdPrograma > 0) Then
                Return Erp_Programa_DAO.Nuevo(_Erp_Program_BE)
            Else
                Return Erp_Programa_DAO.Actualiza(_Erp_Program_BE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the good-taxpayer maintenance program in Finanzas. It has three accesses, Consultar,
    ''' DetalleCuentamáximo and Visualizador_de_Documento, and no Imprimir, Nuevo or Modificar.
    ''' </summary>
    Public Shared Function Man_Buen_Contribuyente_Finanzas() As Boolean
        Try
            Dim _Erp_Program_BE As New Erp_Programa_BE
            Dim _Erp_Programa_Accesos As New List(Of Erp_Programa_BE.DetalleBE)
            Dim _Erp_Programa_BE_D As Erp_Programa_BE.DetalleBE
            _Erp_Program_BE.Codigo = General.ePrograma.MantenimientoBuenContribuyente
            _Erp_Program_BE.IdModulo = General.eModulo.Finanzas
            _Erp_Program_BE.Programa = "MANTENIMIENTO DE BUENOS CONTRIBUYENTES"
            _Erp_Program_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Erp_Program_BE.Codigo, _Erp_Program_BE.IdModulo)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Consultar
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            ' DetalleCuentamáximo is used only by this function among those in the class; the enum
            ' member name is taken as it stands.
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.DetalleCuentamáximo
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Programa_BE_D = New Erp_Programa_BE.DetalleBE
            _Erp_Programa_BE_D.IdAcceso = BusinessEntities.Definiciones.eTipoAcceso.Visualizador_de_Documento
            _Erp_Programa_Accesos.Add(_Erp_Programa_BE_D)

            _Erp_Program_BE.Detalles = _Erp_Programa_Accesos

            ' As in every function here, the Boolean returned comes straight from the DAO call.
            ' This method adds no check of its own on whether the insert or update took effect.
            If Not (_Erp_Program_BE.IdPrograma > 0) Then
                Return Erp_Programa_DAO.Nuevo(_Erp_Program_BE)
            Else
                Return Erp_Programa_DAO.Actualiza(_Erp_Program_BE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
