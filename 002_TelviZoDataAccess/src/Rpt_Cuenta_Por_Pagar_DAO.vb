Imports TelviZo.BusinessEntities
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports System.Data.SqlClient

''' <summary>
''' Report data access for accounts payable, with only Shared functions and no instance state. Each
''' function builds one SELECT string, runs it through a new SqlDatabase on General.Conexion, and
''' returns a DataSet whose first table gets a fixed TB_ name. The parameterless functions return an
''' empty table that carries only the column layout. The others return filtered rows from
''' cabecera_provision or detalle_chequera for the company read from the idempresa app setting.
''' </summary>
Public Class Rpt_Cuenta_Por_Pagar_DAO

    ''' <summary>
    ''' Returns an empty TB_PROGRAMACION_PAGOS table whose columns are defined by the constant
    ''' SELECT below. It reads no business data, so the caller fills the rows itself. The SQL types
    ''' only set the DataColumn types: VARCHAR gives String, INT gives Int32, DECIMAL gives Decimal
    ''' and GETDATE() gives DateTime.
    ''' </summary>
    Public Shared Function Listar_Programacion_Pagos() As DataSet

        Dim strSQL As String

        ' With no FROM clause this SELECT always returns exactly one row of placeholder values.
        ' Only its column names and types matter, because the row is removed after loading.
        ' Renaming or retyping a column here changes the schema every consumer of this table
        ' receives.
        strSQL = "SELECT CAST('' AS VARCHAR) AS empresa,CAST('' AS VARCHAR) AS ruc,CAST('' AS VARCHAR) AS proyecto,CAST('' AS VARCHAR) AS responsable_proyecto,CAST(0 AS INT) AS semana_proyecto," + _
                                               "CAST(0 AS INT) AS semana_anio,GETDATE() AS fecha_entrega,GETDATE() AS fecha_pago,CAST('' AS VARCHAR) AS doc, " + _
                                               "CAST('' AS VARCHAR) AS proveedor,CAST('' AS VARCHAR) AS partida,CAST('' AS VARCHAR) AS obs_partida,CAST('' AS VARCHAR) AS moneda,CAST('' AS VARCHAR) AS concepto," + _
                                               "CAST('' AS VARCHAR) AS aprueba_proyecto,CAST('' AS VARCHAR) AS entrega_proyecto,CAST('' AS VARCHAR) AS numeracion_proyecto,CAST('' AS VARCHAR) AS recibe_proyecto," + _
                                               "CAST(0 AS INT) AS item,CAST(0.0 AS DECIMAL) AS total_soles,CAST(0.0 AS DECIMAL) AS total_dolares,CAST(0.0 AS DECIMAL) AS neto_pagar_soles," + _
                                               "CAST(0.0 AS DECIMAL) AS neto_pagar_dolares,CAST(0.0 AS DECIMAL) AS fondo_garantia_soles,CAST(0.0 AS DECIMAL) AS fondo_garantia_dolares,CAST(0.0 AS DECIMAL) AS detraccion_soles,CAST(0.0 AS DECIMAL) AS detraccion_dolares,CAST('' AS VARCHAR) AS partida_nombre"


        ' A new SqlDatabase is built per call from the shared General.Conexion string, so no
        ' connection object outlives this function.
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Dim ds As New DataSet

        Try

            ' CommandTimeout is in seconds, so this value is roughly 1157 days.
            dbCommand.CommandTimeout = 100000000
            ' ExecuteDataSet loads the single result set into Tables(0), which starts out with the
            ' default name "Table".
            ds = db.ExecuteDataSet(dbCommand)
            ' Removes the one placeholder row so the caller receives zero rows but keeps every
            ' column. Rows.Clear removes the rows outright rather than marking them Deleted.
            ds.Tables(0).Rows.Clear()
            ' After Clear there is nothing to commit, so the returned table has no rows and no
            ' pending row changes.
            ds.Tables(0).AcceptChanges()
            ' Callers look the table up by this name, so it has to stay in step with whatever
            ' binds to TB_PROGRAMACION_PAGOS.
            ds.Tables(0).TableName = "TB_PROGRAMACION_PAGOS"

            Return ds

        Catch ex As Exception
            ' Only the message text is carried over; the new Exception has its own stack trace and
            ' no InnerException.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Same empty-schema pattern as Listar_Programacion_Pagos, here for TB_CHEQUE_RECIBO.
    ''' </summary>
    Public Shared Function Listar_Cheque_Recibo() As DataSet

        Dim strSQL As String

        ' Header columns (empresa, banco, cuenta, importe_total, total_letras) and the *_det
        ' detail columns sit side by side in one flat row layout. Each row the caller adds
        ' therefore carries both sets of values.
        strSQL = "SELECT CAST('' AS VARCHAR) AS empresa,CAST('' AS VARCHAR) AS ruc,CAST('' AS VARCHAR) AS banco, CAST('' AS VARCHAR) AS cuenta," + _
                                               "CAST('' AS VARCHAR) AS cheque_recibo,CAST('' AS VARCHAR) AS responsable,CAST('' AS VARCHAR) AS concepto,GETDATE() AS fecha," + _
                                               "CAST(0.0 AS DECIMAL) AS importe_total,CAST(0.0 AS DECIMAL) AS tipo_cambio,CAST('' AS VARCHAR) AS doc_det,CAST('' AS VARCHAR) AS auxiliar_det," + _
                                               "CAST('' AS VARCHAR) AS glosa_det,CAST(0.0 AS DECIMAL) AS importe_det,CAST('' AS VARCHAR) AS proyecto,CAST(0 AS INT) AS item,CAST('' AS VARCHAR) AS moneda," + _
                                               "CAST('' AS VARCHAR) AS partida_nombre,CAST('' AS VARCHAR) AS total_letras,CAST('' AS VARCHAR) AS lugar"


        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Dim ds As New DataSet

        Try

            dbCommand.CommandTimeout = 100000000
            ds = db.ExecuteDataSet(dbCommand)
            ' Drops the placeholder row; only the schema reaches the caller.
            ds.Tables(0).Rows.Clear()
            ds.Tables(0).AcceptChanges()
            ds.Tables(0).TableName = "TB_CHEQUE_RECIBO"

            Return ds

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Empty-schema loader for TB_VOUCHER_EGRESOS, following the same load, clear and rename steps
    ''' as the other parameterless functions.
    ''' </summary>
    Public Shared Function Listar_Voucher_Egresos() As DataSet

        Dim strSQL As String

        ' Unlike most text fields here, cheque is typed INT, so the caller must place a numeric
        ' cheque value in that column.
        strSQL = "SELECT CAST('' AS VARCHAR) AS empresa,CAST('' AS VARCHAR) AS ruc,CAST('' AS VARCHAR) AS proyecto,CAST('' AS VARCHAR) AS banco,CAST('' AS VARCHAR) AS cuenta," + _
                                               "CAST('' AS VARCHAR) AS numeracion_proyecto,CAST('' AS VARCHAR) AS moneda,GETDATE() AS fecha_giro,CAST(0 AS INT) AS cheque,CAST('' AS VARCHAR) AS persona," + _
                                               "CAST('' AS VARCHAR) AS concepto,CAST(0.0 AS DECIMAL) AS importe,CAST(0 AS INT) AS item,CAST('' AS VARCHAR) AS partida,CAST(0.0 AS DECIMAL) AS detraccion," + _
                                               "CAST(0.0 AS DECIMAL) AS fondo_garantia,CAST(0.0 AS DECIMAL) AS total,GETDATE() AS fecha,CAST('' AS VARCHAR) AS responsable_voucher_egreso,CAST('' AS VARCHAR) AS revisa_voucher_egreso," + _
                                               "CAST('' AS VARCHAR) AS aprueba_voucher_egreso"


        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Dim ds As New DataSet

        Try

            dbCommand.CommandTimeout = 100000000
            ds = db.ExecuteDataSet(dbCommand)
            ds.Tables(0).Rows.Clear()
            ds.Tables(0).AcceptChanges()
            ' The TB_VOUCHER_EGRESOS name is what identifies this table to its consumers.
            ds.Tables(0).TableName = "TB_VOUCHER_EGRESOS"

            Return ds

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists provision documents with signed amounts per currency. The date, project, person and
    ''' currency filters are optional and are appended in that order. Tables are joined by LEFT
    ''' JOIN, so a document with no project, person or reception record still appears; proyecto then
    ''' reads 'SIN PROYECTO' and numeracion_proyecto reads ''. Estado comes from m_estados through
    ''' the stored codigo_estado, or through one derived from the anulado, cancelado and programado
    ''' flags.
    ''' </summary>
    Public Shared Function Listar_Registro_Documentos(ByVal Fecha_Inicio As DateTime, ByVal Fecha_Fin As DateTime,
                                                      ByVal IdProyecto As Integer, IdPersona As Integer, ByVal Codigo_Moneda As String) As DataSet

        Dim strSQL As String

        ' The currency is codigo_moneda, or else '01' when moneda is 'S' or NULL and '02'
        ' otherwise. Every amount is 0.0 for annulled rows; otherwise it takes the soles or
        ' dolares column of that currency, as an absolute value negated for credit-note types.
        ' Example: '01' with total 1000, fondo_garantia 50, detraccion 100 and a_cuenta 300 gives
        ' neto_pagar 850 and saldo 700, or -850 and -700 for a credit note. The *_soles and
        ' *_dolares columns hold 0.0 outside their own currency.
        strSQL = "SELECT (b.abreviado + ' ' + a.documento) AS doc,a.programacion,ISNULL(a.idproyecto,0) AS idproyecto,ISNULL(d.proyecto,'SIN PROYECTO') AS proyecto,a.idpersona,c.persona," + _
                                                 "f.moneda AS mon,ISNULL(k.numeracion_proyecto,'') AS numeracion_proyecto,g.empresa,g.ruc,a.fecha,e.estado," + _
                                                 "total=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.total_soles,0.0)) * -1 ELSE ABS(ISNULL(a.total_soles,0.0)) END ELSE CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.total_dolares,0.0)) * -1 ELSE ABS(ISNULL(a.total_dolares,0.0)) END END END," + _
                                                 "neto_pagar=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.total_soles,0.0)) - ABS(ISNULL(a.fondo_garantia_soles,0.0)) - ABS(ISNULL(a.detraccion_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.total_soles,0.0)) - ABS(ISNULL(a.fondo_garantia_soles,0.0)) - ABS(ISNULL(a.detraccion_soles,0.0))) END)" + _
                                                 " ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.total_dolares,0.0)) - ABS(ISNULL(a.fondo_garantia_dolares,0.0)) - ABS(ISNULL(a.detraccion_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.total_dolares,0.0)) - ABS(ISNULL(a.fondo_garantia_dolares,0.0)) - ABS(ISNULL(a.detraccion_dolares,0.0))) END) END END,detraccion=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.detraccion_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.detraccion_soles,0.0))) END)" + _
                                                 " ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.detraccion_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.detraccion_dolares,0.0))) END) END END," + _
                                                 "fondo_garantia=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.fondo_garantia_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.fondo_garantia_soles,0.0))) END)" + _
                                                 " ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.fondo_garantia_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.fondo_garantia_dolares,0.0))) END) END END," + _
                                                 "acuenta=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.a_cuenta_soles,0.0)) * -1 ELSE ABS(ISNULL(a.a_cuenta_soles,0.0)) END ELSE CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.a_cuenta_dolares,0.0)) * -1 ELSE ABS(ISNULL(a.a_cuenta_dolares,0.0)) END END END," + _
                                                 "saldo=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.total_soles,0.0)) - ABS(ISNULL(a.a_cuenta_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.total_soles,0.0)) - ABS(ISNULL(a.a_cuenta_soles,0.0))) END)" + _
                                                 " ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.total_dolares,0.0)) - ABS(ISNULL(a.a_cuenta_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.total_dolares,0.0)) - ABS(ISNULL(a.a_cuenta_dolares,0.0))) END) END END," + _
                                                 "ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END) AS codigo_moneda,total_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.total_soles,0.0)) * -1 ELSE ABS(ISNULL(a.total_soles,0.0)) END" + _
                                                 " ELSE 0.0 END END,total_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN 0.0 ELSE CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.total_dolares,0.0)) * -1 ELSE ABS(ISNULL(a.total_dolares,0.0)) END END END," + _
                                                 "neto_pagar_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.total_soles,0.0)) - ABS(ISNULL(a.fondo_garantia_soles,0.0)) - ABS(ISNULL(a.detraccion_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.total_soles,0.0)) - ABS(ISNULL(a.fondo_garantia_soles,0.0)) - ABS(ISNULL(a.detraccion_soles,0.0))) END)" + _
                                                 " ELSE 0.0 END END,neto_pagar_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.total_dolares,0.0)) - ABS(ISNULL(a.fondo_garantia_dolares,0.0)) - ABS(ISNULL(a.detraccion_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.total_dolares,0.0)) - ABS(ISNULL(a.fondo_garantia_dolares,0.0)) - ABS(ISNULL(a.detraccion_dolares,0.0))) END) END END," + _
                                                 "detraccion_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.detraccion_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.detraccion_soles,0.0))) END) ELSE 0.0 END END," + _
                                                 "detraccion_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.detraccion_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.detraccion_dolares,0.0))) END) END END," + _
                                                 "fondo_garantia_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.fondo_garantia_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.fondo_garantia_soles,0.0))) END)" + _
                                                 " ELSE 0.0 END END,fondo_garantia_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.fondo_garantia_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.fondo_garantia_dolares,0.0))) END) END END," + _
                                                 "acuenta_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.a_cuenta_soles,0.0)) * -1 ELSE ABS(ISNULL(a.a_cuenta_soles,0.0)) END ELSE 0.0 END END," + _
                                                 "acuenta_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN 0.0 ELSE CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.a_cuenta_dolares,0.0)) * -1 ELSE ABS(ISNULL(a.a_cuenta_dolares,0.0)) END END END," + _
                                                 "saldo_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.total_soles,0.0)) - ABS(ISNULL(a.a_cuenta_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.total_soles,0.0)) - ABS(ISNULL(a.a_cuenta_soles,0.0))) END)" + _
                                                 " ELSE 0.0 END END,saldo_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.total_dolares,0.0)) - ABS(ISNULL(a.a_cuenta_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.total_dolares,0.0)) - ABS(ISNULL(a.a_cuenta_dolares,0.0))) END) END END" + _
                                                 " FROM cabecera_provision a " + _
                                                 "LEFT JOIN documentos b ON a.codigo_documento=b.codigo_documento " + _
                                                 "LEFT JOIN m_personas c ON a.idpersona=c.idpersona " + _
                                                 "LEFT JOIN proyectos d ON a.idproyecto=d.idproyecto " + _
                                                 "LEFT JOIN m_estados e ON ISNULL(a.codigo_estado,CASE WHEN ISNULL(a.anulado,'N')='S' THEN '05' ELSE CASE WHEN ISNULL(a.cancelado,'N')='S' THEN '12' ELSE CASE WHEN ISNULL(a.programado,'N')='S' THEN '14' ELSE '09' END END END)=e.codigo_estado " + _
                                                 "LEFT JOIN m_moneda f ON ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)=f.codigo_moneda " + _
                                                 "LEFT JOIN empresas g ON a.idempresa=g.idempresa " + _
                                                 "LEFT JOIN documentos_recepcion_cabecera j ON a.idempresa=j.idempresa AND ISNULL(a.codigo_recepcion,0)=j.codigo_recepcion " + _
                                                 "LEFT JOIN documentos_recepcion_programacion k ON ISNULL(j.codigo_programacion,0)=k.codigo_programacion " + _
                                                 "WHERE a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND a.codigo_estado<>'05' "

        ' The date filter is added only when both dates are set. A VB time-only literal such as
        ' #12:00:00 AM# equals the default Date value, so passing Nothing for either date lists
        ' all dates. The upper bound is the end day at 23:59:00, so a Fecha_Fin carrying any time
        ' of day still covers that whole day up to 23:59:00. MiFecha turns each bound into the
        ' text placed between the quotes.
        If Fecha_Inicio <> #12:00:00 AM# And Fecha_Fin <> #12:00:00 AM# Then
            strSQL = strSQL & "AND a.fecha BETWEEN '" & MiFecha(Fecha_Inicio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If

        ' Zero or a negative IdProyecto means no project filter.
        If IdProyecto > 0 Then strSQL = strSQL & "AND a.idproyecto='" & IdProyecto & "' "

        ' The person filter also requires tipo_persona '2', so an IdPersona whose document rows
        ' carry another tipo_persona returns no rows.
        If IdPersona > 0 Then strSQL = strSQL & "AND a.tipo_persona='2' AND a.idpersona='" & IdPersona & "' "

        ' The currency is compared through the same ISNULL/CASE resolution used in the SELECT, so
        ' legacy rows with only moneda set still match '01' or '02'. The value arrives as the
        ' @codigo_moneda parameter added further down.
        If Codigo_Moneda <> "" Then strSQL = strSQL & "AND ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)=@codigo_moneda "

        ' The command is created only after all conditions have been appended, because
        ' GetSqlStringCommand takes the finished text.
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Dim ds As New DataSet

        ' This must follow the same test as the filter above. A @codigo_moneda placeholder without
        ' a declared parameter makes SQL Server reject the query, and an unused parameter is
        ' harmless.
        If Codigo_Moneda <> "" Then db.AddInParameter(dbCommand, "@codigo_moneda", DbType.String, Codigo_Moneda)

        Try

            dbCommand.CommandTimeout = 100000000
            ds = db.ExecuteDataSet(dbCommand)
            ' Unlike the schema-only loaders, the rows are kept here; only the table name changes.
            ds.Tables(0).TableName = "TB_REGISTRO_DOCUMENTOS"
            ' Leaves every loaded row in the Unchanged state before the DataSet is returned.
            ds.Tables(0).AcceptChanges()

            Return ds

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists only documents with flag_fondo_garantia 'S', ordered by fecha, with no currency
    ''' filter. The amount rules match Listar_Registro_Documentos (annulled rows 0.0, credit notes
    ''' negated), but dollars are chosen by testing for '02' directly. Neto subtracts only the
    ''' guarantee fund, not the detraccion. Example: '02' with total 2000 and fondo_garantia 100
    ''' gives neto_pagar_dolares 1900 and neto_pagar_soles 0.0.
    ''' </summary>
    Public Shared Function Listar_Documentos_Fondo_Garantia(ByVal Fecha_Inicio As DateTime, ByVal Fecha_Fin As DateTime,
                                                            ByVal IdProyecto As Integer, IdPersona As Integer) As DataSet

        Dim strSQL As String

        ' The porcentaje columns are a ratio, not multiplied by 100: a fund of 100 on a total of
        ' 2000 yields 0.05, or -0.05 for a credit note. Mon here takes m_moneda.abreviado, whereas
        ' Listar_Registro_Documentos uses moneda.
        strSQL = "SELECT ISNULL(d.proyecto,'SIN PROYECTO') AS proyecto,c.persona,(b.abreviado + ' ' + a.documento) AS doc,f.abreviado AS mon,e.estado,a.fecha," + _
                 "ISNULL(a.idproyecto,0) AS idproyecto,a.idpersona,g.empresa,g.ruc,total_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='02' THEN CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.total_dolares,0.0)) * -1 ELSE ABS(ISNULL(a.total_dolares,0.0)) END ELSE 0.0 END END," + _
                 "total_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.total_soles,0.0)) * -1 ELSE ABS(ISNULL(a.total_soles,0.0)) END ELSE 0.0 END END," + _
                 "fondo_garantia_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='02' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.fondo_garantia_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.fondo_garantia_dolares,0.0))) END) ELSE 0.0 END END," + _
                 "fondo_garantia_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.fondo_garantia_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.fondo_garantia_soles,0.0))) END) ELSE 0.0 END END," + _
                 "neto_pagar_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='02' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.total_dolares,0.0)) - ABS(ISNULL(a.fondo_garantia_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.total_dolares,0.0)) - ABS(ISNULL(a.fondo_garantia_dolares,0.0))) END) ELSE 0.0 END END," + _
                 "neto_pagar_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.total_soles,0.0)) - ABS(ISNULL(a.fondo_garantia_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.total_soles,0.0)) - ABS(ISNULL(a.fondo_garantia_soles,0.0))) END) ELSE 0.0 END END," + _
                 "porcentaje_fondo_garantia_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='02' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.fondo_garantia_dolares,0.0)) / ABS(ISNULL(a.total_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.fondo_garantia_dolares,0.0)) / ABS(ISNULL(a.total_dolares,0.0))) END) ELSE 0.0 END) END," + _
                 "porcentaje_fondo_garantia_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.fondo_garantia_soles,0.0)) / ABS(ISNULL(a.total_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.fondo_garantia_soles,0.0)) / ABS(ISNULL(a.total_soles,0.0))) END) ELSE 0.0 END) END" + _
                 " FROM cabecera_provision a " + _
                 "LEFT JOIN documentos b ON a.codigo_documento=b.codigo_documento " + _
                 "LEFT JOIN m_personas c ON a.idpersona=c.idpersona " + _
                 "LEFT JOIN proyectos d ON a.idproyecto=d.idproyecto " + _
                 "LEFT JOIN m_estados e ON ISNULL(a.codigo_estado,CASE WHEN ISNULL(a.anulado,'N')='S' THEN '05' ELSE CASE WHEN ISNULL(a.cancelado,'N')='S' THEN '12' ELSE CASE WHEN ISNULL(a.programado,'N')='S' THEN '14' ELSE '09' END END END)=e.codigo_estado " + _
                 "LEFT JOIN m_moneda f ON ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)=f.codigo_moneda " + _
                 "LEFT JOIN empresas g ON a.idempresa=g.idempresa " + _
                 "WHERE a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND a.codigo_estado<>'05' AND a.flag_fondo_garantia='S' "

        ' Same date window as Listar_Registro_Documentos: both dates must be set, and the end is
        ' extended to 23:59:00.
        If Fecha_Inicio <> #12:00:00 AM# And Fecha_Fin <> #12:00:00 AM# Then
            strSQL = strSQL & "AND a.fecha BETWEEN '" & MiFecha(Fecha_Inicio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If

        ' Project and person filters behave as in Listar_Registro_Documentos, including the
        ' tipo_persona '2' requirement.
        If IdProyecto > 0 Then strSQL = strSQL & "AND a.idproyecto='" & IdProyecto & "' "

        If IdPersona > 0 Then strSQL = strSQL & "AND a.tipo_persona='2' AND a.idpersona='" & IdPersona & "' "

        ' ORDER BY has to be the last clause, so any new filter must be appended before this line.
        strSQL = strSQL & "ORDER BY a.fecha"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Dim ds As New DataSet

        Try

            dbCommand.CommandTimeout = 100000000
            ' No Rows.Clear here, so the returned table holds the matching documents.
            ds = db.ExecuteDataSet(dbCommand)
            ds.Tables(0).TableName = "TB_DOCUMENTOS_FONDO_GARANTIA"

            Return ds

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists issued cheques for the configured company. Filtro is raw SQL placed after "AND ", so
    ''' it must be a complete boolean condition written against the aliases a to f used below. No
    ''' trailing space or further clause follows it, which lets it end the statement. An empty
    ''' Filtro applies only the fixed conditions.
    ''' </summary>
    Public Shared Function Listar_Cheques(ByVal Filtro As String) As DataSet

        Dim strSQL As String

        ' Estado maps codes '04', '27', '23' and '28' to their captions; any other code yields
        ' NULL. The importe is split by the bank account's currency. A cheque whose account is
        ' missing from m_cuentabanco has a NULL codigo_moneda, so both importes are 0.0. Under SQL
        ' Server's default NULL handling for +, cuenta_banco and id_cuenta_banco become NULL if
        ' any joined part is NULL.
        strSQL = "SELECT b.empresa,b.ruc,ISNULL(a.idproyecto,0) AS idproyecto,ISNULL(c.proyecto,'SIN PROYECTO') AS proyecto, ISNULL(a.codigo_estado,'') AS codigo_estado," + _
                 "estado=CASE WHEN ISNULL(a.codigo_estado,'')='04' THEN 'CHEQUES EMITIDOS POR FIRMAR' WHEN ISNULL(a.codigo_estado,'')='27' THEN 'CHEQUES FIRMADOS POR ENTREGAR' WHEN ISNULL(a.codigo_estado,'')='23' THEN 'CHEQUES ENTREGADOS POR COBRAR' WHEN ISNULL(a.codigo_estado,'')='28' THEN 'CHEQUES COBRADOS' END," + _
                 "(a.codigo_banco + '-' + a.cuenta_banco) AS id_cuenta_banco,(d.caja_banco + ' ' + f.abreviado + ' ' + e.descripcion) AS cuenta_banco,a.fecha_emision,a.cheque,ISNULL(a.responsable,'') AS responsable," + _
                 "importe_soles=CASE WHEN e.codigo_moneda='01' THEN ISNULL(a.importe,0.0) ELSE 0.0 END,importe_dolares=CASE WHEN e.codigo_moneda='02' THEN ISNULL(a.importe,0.0) ELSE 0.0 END,ISNULL(a.concepto,'') AS concepto,e.codigo_moneda" + _
                 " FROM detalle_chequera a " + _
                 "LEFT JOIN empresas b ON a.idempresa=b.idempresa " + _
                 "LEFT JOIN proyectos c ON a.idproyecto=c.idproyecto " + _
                 "LEFT JOIN m_cajabanco d ON a.codigo_banco=d.codigo_banco " + _
                 "LEFT JOIN m_cuentabanco e ON a.idempresa=e.idempresa AND a.codigo_banco=e.codigo_banco AND a.cuenta_banco=e.cuenta_banco " + _
                 "LEFT JOIN m_moneda f ON e.codigo_moneda=f.codigo_moneda " + _
                 "WHERE ISNULL(a.flag_anulado,'N')<>'S' AND a.secuencia>0 AND ISNULL(a.flag_emitido,'N')='S' AND ISNULL(a.importe,0.0)<>0.0 AND a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "

        ' The caller owns the contents of Filtro; it is concatenated verbatim, not passed as a
        ' parameter.
        If Filtro <> "" Then strSQL = strSQL & "AND " & Filtro

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Dim ds As New DataSet

        Try

            dbCommand.CommandTimeout = 100000000
            ' The rows come back in whatever order SQL Server returns them, because no ORDER BY is
            ' added.
            ds = db.ExecuteDataSet(dbCommand)
            ds.Tables(0).TableName = "TB_CHEQUES"

            Return ds

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Totals of Listar_Cheques, using the same fixed WHERE conditions, grouped per project, state
    ''' and bank account description. Example: two cheques of 500 and 300 from one soles account,
    ''' with the same project and state, give a single row with importe_soles 800 and
    ''' importe_dolares 0. Empresa and ruc are not included here.
    ''' </summary>
    Public Shared Function Listar_Cheques_Resumen(ByVal Filtro As String) As DataSet

        Dim strSQL As String

        ' Every non-aggregated SELECT expression is built from columns in the GROUP BY at the end.
        ' A new plain column must also be added there, or SQL Server rejects the query.
        strSQL = "SELECT ISNULL(a.idproyecto,0) AS idproyecto,ISNULL(a.codigo_estado,'') AS codigo_estado,ISNULL(c.proyecto,'SIN PROYECTO') AS proyecto," + _
                 "estado=CASE WHEN ISNULL(a.codigo_estado,'')='04' THEN 'CHEQUES EMITIDOS POR FIRMAR' WHEN ISNULL(a.codigo_estado,'')='27' THEN 'CHEQUES FIRMADOS POR ENTREGAR' WHEN ISNULL(a.codigo_estado,'')='23' THEN 'CHEQUES ENTREGADOS POR COBRAR' WHEN ISNULL(a.codigo_estado,'')='28' THEN 'CHEQUES COBRADOS' END," + _
                 "(d.caja_banco + ' ' + f.abreviado + ' ' + e.descripcion) AS cuenta_banco,importe_soles=SUM(CASE WHEN e.codigo_moneda='01' THEN ISNULL(a.importe,0.0) ELSE 0.0 END),importe_dolares=SUM(CASE WHEN e.codigo_moneda='02' THEN ISNULL(a.importe,0.0) ELSE 0.0 END) " + _
                 "FROM detalle_chequera a " + _
                 "LEFT JOIN proyectos c ON a.idproyecto=c.idproyecto " + _
                 "LEFT JOIN m_cajabanco d ON a.codigo_banco=d.codigo_banco " + _
                 "LEFT JOIN m_cuentabanco e ON a.idempresa=e.idempresa AND a.codigo_banco=e.codigo_banco AND a.cuenta_banco=e.cuenta_banco " + _
                 "LEFT JOIN m_moneda f ON e.codigo_moneda=f.codigo_moneda " + _
                 "WHERE ISNULL(a.flag_anulado,'N')<>'S' AND a.secuencia>0 AND ISNULL(a.flag_emitido,'N')='S' AND ISNULL(a.importe,0.0)<>0.0 AND a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "

        ' Here Filtro gets a trailing space because the GROUP BY clause is appended right after
        ' it.
        If Filtro <> "" Then strSQL = strSQL & "AND " & Filtro & " "

        ' Grouping uses the raw columns rather than the ISNULL forms, so rows with NULL idproyecto
        ' form their own group, shown as project 0 'SIN PROYECTO'.
        strSQL = strSQL & "GROUP BY a.idproyecto,c.proyecto,a.codigo_estado,d.caja_banco,f.abreviado,e.descripcion"


        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Dim ds As New DataSet

        Try

            dbCommand.CommandTimeout = 100000000
            ds = db.ExecuteDataSet(dbCommand)
            ' TB_CHEQUES_RESUMEN holds one row per group, not per cheque.
            ds.Tables(0).TableName = "TB_CHEQUES_RESUMEN"

            Return ds

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists documents with tiene_detraccion 'S', ordered by fecha. Estado is 'CANCELADO' when
    ''' flag_cancelado_detraccion is 'S', otherwise 'PENDIENTE'. Neto_pagar is the pending
    ''' detraccion: detraccion_soles, negated for credit notes, while the flag is not 'S', and 0.0
    ''' once it is. That expression reads detraccion_soles for either currency.
    ''' Porcentaje_detraccion is detraccion divided by total in the document's currency, e.g. 100 /
    ''' 1000 = 0.1.
    ''' </summary>
    Public Shared Function Listar_Documentos_Detraccion(ByVal Fecha_Inicio As DateTime, ByVal Fecha_Fin As DateTime,
                                                        ByVal IdProyecto As Integer, IdPersona As Integer, ByVal Codigo_Moneda As String,
                                                        ByVal Flag_Cancelado_Detraccion As String, ByVal Flag_Fecha_Cancelacion As Boolean) As DataSet

        Dim strSQL As String

        ' Fecha_cancelacion is the fecha_emision of one cheque found through movimiento_provision
        ' and detalle_chequera_item. The matching item belongs to this idprovision, has
        ' es_detraccion 'S', is not a guarantee-fund item and has no_registrado 'N'. It is NULL
        ' when no such cheque exists. The same subquery text is repeated in the date filter below,
        ' so the two must change together.
        strSQL = "SELECT ISNULL(d.proyecto,'SIN PROYECTO') AS proyecto,c.persona,(b.abreviado + ' ' + a.documento) AS doc,f.moneda AS mon,estado=CASE WHEN ISNULL(a.flag_cancelado_detraccion,'N')='S' THEN 'CANCELADO' ELSE 'PENDIENTE' END,a.fecha," + _
                 "ISNULL(a.idproyecto,0) AS idproyecto,a.idpersona,g.empresa,g.ruc,total_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='02' THEN CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.total_dolares,0.0)) * -1 ELSE ABS(ISNULL(a.total_dolares,0.0)) END ELSE 0.0 END END," + _
                 "total_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.total_soles,0.0)) * -1 ELSE ABS(ISNULL(a.total_soles,0.0)) END ELSE 0.0 END END," + _
                 "detraccion_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='02' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.detraccion_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.detraccion_dolares,0.0))) END) ELSE 0.0 END END," + _
                 "detraccion_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.detraccion_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.detraccion_soles,0.0))) END) ELSE 0.0 END END," + _
                 "total=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.total_soles,0.0)) * -1 ELSE ABS(ISNULL(a.total_soles,0.0)) END" + _
                 " ELSE CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.total_dolares,0.0)) * -1 ELSE ABS(ISNULL(a.total_dolares,0.0)) END END END," + _
                 "detraccion=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.detraccion_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.detraccion_soles,0.0))) END)" + _
                 " ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.detraccion_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.detraccion_dolares,0.0))) END) END END," + _
                 "neto_pagar=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.flag_cancelado_detraccion,'N')<>'S' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.detraccion_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.detraccion_soles,0.0))) END) ELSE 0.0 END END," + _
                 "porcentaje_detraccion=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.detraccion_soles,0.0)) / ABS(ISNULL(a.total_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.detraccion_soles,0.0)) / ABS(ISNULL(a.total_soles,0.0))) END)" + _
                 " ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.detraccion_dolares,0.0)) / ABS(ISNULL(a.total_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.detraccion_dolares,0.0)) / ABS(ISNULL(a.total_dolares,0.0))) END) END) END," + _
                 "fecha_cancelacion=(SELECT TOP 1 x.fecha_emision FROM movimiento_provision y LEFT JOIN detalle_chequera_item z ON a.idempresa=z.idempresa AND y.codigo_banco=z.codigo_banco AND y.cuenta_banco=z.cuenta_banco AND y.secuencia=z.secuencia And y.cheque=z.cheque LEFT JOIN detalle_chequera x ON a.idempresa=x.idempresa AND z.codigo_banco=x.codigo_banco AND z.cuenta_banco=x.cuenta_banco AND z.secuencia=x.secuencia And z.cheque=x.cheque WHERE y.idprovision=a.idprovision AND z.idprovision=a.idprovision AND z.es_detraccion='S' AND ISNULL(z.flag_fondo_garantia,'N')='N' AND z.no_registrado='N')," + _
                 "ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END) AS codigo_moneda" + _
                 " FROM cabecera_provision a " + _
                 "LEFT JOIN documentos b ON a.codigo_documento=b.codigo_documento " + _
                 "LEFT JOIN m_personas c ON a.idpersona=c.idpersona " + _
                 "LEFT JOIN proyectos d ON a.idproyecto=d.idproyecto " + _
                 "LEFT JOIN m_moneda f ON ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)=f.codigo_moneda " + _
                 "LEFT JOIN empresas g ON a.idempresa=g.idempresa " + _
                 "WHERE a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND a.codigo_estado<>'05' AND a.tiene_detraccion='S' "

        ' As in the other listings, the date window applies only when both dates are set.
        If Fecha_Inicio <> #12:00:00 AM# And Fecha_Fin <> #12:00:00 AM# Then
            ' True filters by the cheque date from the fecha_cancelacion subquery instead of the
            ' document date. Documents without a matching cheque give NULL and fall outside the
            ' window.
            If Flag_Fecha_Cancelacion Then
                strSQL = strSQL & "AND (SELECT TOP 1 x.fecha_emision FROM movimiento_provision y LEFT JOIN detalle_chequera_item z ON a.idempresa=z.idempresa AND y.codigo_banco=z.codigo_banco AND y.cuenta_banco=z.cuenta_banco AND y.secuencia=z.secuencia And y.cheque=z.cheque LEFT JOIN detalle_chequera x ON a.idempresa=x.idempresa AND z.codigo_banco=x.codigo_banco AND z.cuenta_banco=x.cuenta_banco AND z.secuencia=x.secuencia And z.cheque=x.cheque WHERE y.idprovision=a.idprovision AND z.idprovision=a.idprovision AND z.es_detraccion='S' AND ISNULL(z.flag_fondo_garantia,'N')='N' AND z.no_registrado='N') BETWEEN '" & MiFecha(Fecha_Inicio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
            Else
                ' False filters by the document date a.fecha, with the same 23:59:00 end bound
                ' used elsewhere.
                strSQL = strSQL & "AND a.fecha BETWEEN '" & MiFecha(Fecha_Inicio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
            End If
        End If

        ' Project and person filters behave as in the other listings; the person filter also
        ' requires tipo_persona '2'.
        If IdProyecto > 0 Then strSQL = strSQL & "AND a.idproyecto='" & IdProyecto & "' "

        If IdPersona > 0 Then strSQL = strSQL & "AND a.tipo_persona='2' AND a.idpersona='" & IdPersona & "' "

        ' The currency filter and its parameter follow the same pattern as in
        ' Listar_Registro_Documentos.
        If Codigo_Moneda <> "" Then strSQL = strSQL & "AND ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)=@codigo_moneda "

        ' A NULL flag counts as 'N', so passing 'N' returns pending documents, including those
        ' never flagged, and 'S' returns cancelled ones.
        If Flag_Cancelado_Detraccion <> "" Then strSQL = strSQL & "AND ISNULL(a.flag_cancelado_detraccion,'N')=@flag_cancelado_detraccion "

        ' ORDER BY stays last; new filters go above this line.
        strSQL = strSQL & "ORDER BY a.fecha"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Dim ds As New DataSet

        ' Each placeholder gets its parameter under the same condition that added it to the SQL
        ' text, keeping text and parameters matched.
        If Codigo_Moneda <> "" Then db.AddInParameter(dbCommand, "@codigo_moneda", DbType.String, Codigo_Moneda)

        If Flag_Cancelado_Detraccion <> "" Then db.AddInParameter(dbCommand, "@flag_cancelado_detraccion", DbType.String, Flag_Cancelado_Detraccion)

        Try

            dbCommand.CommandTimeout = 100000000
            ds = db.ExecuteDataSet(dbCommand)
            ds.Tables(0).TableName = "TB_DOCUMENTOS_DETRACCION"

            Return ds

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Empty-schema loader for TB_COMPROBANTE_RETENCION_ECUADOR. Per-line tax fields
    ''' (base_imponible, porc_retencion, valor_retenido) sit beside the total_valor_retenido and
    ''' nro_retencion header fields.
    ''' </summary>
    Public Shared Function Listar_Comprobante_Retencion_Ecuador() As DataSet

        Dim strSQL As String

        ' Porc_retencion is typed DECIMAL, so the caller supplies it as a Decimal value rather
        ' than formatted text.
        strSQL = "SELECT CAST('' AS VARCHAR) AS proveedor,CAST('' AS VARCHAR) AS direccion_proveedor,CAST('' AS VARCHAR) AS ruc_proveedor,GETDATE() AS fecha,CAST('' AS VARCHAR) AS tipo_documento," + _
                  "CAST('' AS VARCHAR) AS documento,CAST('' AS VARCHAR) AS ejercicio_fiscal,CAST(0.0 AS DECIMAL) AS base_imponible,CAST('' AS VARCHAR) AS impuesto,CAST('' AS VARCHAR) AS codigo_impuesto," + _
                  "CAST(0.0 AS DECIMAL) AS porc_retencion,CAST(0.0 AS DECIMAL) AS valor_retenido,CAST(0.0 AS DECIMAL) AS total_valor_retenido," + _
                  "CAST('' AS VARCHAR) AS nro_retencion"


        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Dim ds As New DataSet

        Try

            dbCommand.CommandTimeout = 100000000
            ds = db.ExecuteDataSet(dbCommand)
            ' Removes the placeholder row so only the column layout is returned.
            ds.Tables(0).Rows.Clear()
            ds.Tables(0).AcceptChanges()
            ds.Tables(0).TableName = "TB_COMPROBANTE_RETENCION_ECUADOR"

            Return ds

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Empty-schema loader for TB_CHEQUE with five columns: responsable, total, total_letras, lugar
    ''' and fecha.
    ''' </summary>
    Public Shared Function Listar_Cheque() As DataSet

        Dim strSQL As String

        ' Total_letras is a text column beside the numeric total; both are filled by the caller.
        strSQL = "SELECT CAST('' AS VARCHAR) AS responsable,CAST(0.0 AS DECIMAL) AS total,CAST('' AS VARCHAR) AS total_letras,CAST('' AS VARCHAR) AS lugar,GETDATE() AS fecha"


        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Dim ds As New DataSet

        Try

            dbCommand.CommandTimeout = 100000000
            ds = db.ExecuteDataSet(dbCommand)
            ' As in the other schema loaders, the placeholder row is discarded before returning.
            ds.Tables(0).Rows.Clear()
            ds.Tables(0).AcceptChanges()
            ds.Tables(0).TableName = "TB_CHEQUE"

            Return ds

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Empty-schema loader for TB_FINANCIAMIENTO. Header fields, provider fields and *_det detail
    ''' fields share one flat row, with separate importe_soles and importe_dolares columns.
    ''' </summary>
    Public Shared Function Listar_Financiamiento() As DataSet

        Dim strSQL As String

        ' Tipo_cambio is typed DECIMAL like the amounts, so the caller stores the exchange rate as
        ' a Decimal.
        strSQL = "SELECT CAST('' AS VARCHAR) AS empresa,CAST('' AS VARCHAR) AS ruc,GETDATE() AS fecha,CAST('' AS VARCHAR) AS moneda,CAST('' AS VARCHAR) AS glosa,CAST(0.0 AS DECIMAL) AS tipo_cambio,CAST(0.0 AS DECIMAL) AS total," + _
                 "CAST('' AS VARCHAR) AS proveedor,CAST('' AS VARCHAR) AS proveedor_direccion,CAST('' AS VARCHAR) AS proveedor_ruc,CAST('' AS VARCHAR) AS proveedor_telefono,CAST('' AS VARCHAR) AS documento_letra," + _
                 "GETDATE() AS fecha_det,CAST('' AS VARCHAR) AS glosa_det,CAST('' AS VARCHAR) AS documento_det,CAST(0.0 AS DECIMAL) AS importe_soles,CAST(0.0 AS DECIMAL) AS importe_dolares,CAST('' AS VARCHAR) AS proyecto"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Dim ds As New DataSet

        Try

            dbCommand.CommandTimeout = 100000000
            ds = db.ExecuteDataSet(dbCommand)
            ' Only the schema survives; the table reaches the caller with zero rows.
            ds.Tables(0).Rows.Clear()
            ds.Tables(0).AcceptChanges()
            ds.Tables(0).TableName = "TB_FINANCIAMIENTO"

            Return ds

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Empty-schema loader for TB_COMPROBANTE_RETENCION. Each row pairs the retention header
    ''' (nro_retencion, proveedor, ruc_proveedor, fecha) with one detail document's series,
    ''' correlative, date, base and retained value.
    ''' </summary>
    Public Shared Function Listar_Comprobante_Retencion() As DataSet

        Dim strSQL As String

        ' Total_valor_retenido_letras is text only, and no numeric total column is defined here.
        strSQL = "SELECT CAST('' AS VARCHAR) AS nro_retencion,CAST('' AS VARCHAR) AS proveedor,CAST('' AS VARCHAR) AS ruc_proveedor,GETDATE() AS fecha,CAST('' AS VARCHAR) AS codigo_tributario_det,CAST('' AS VARCHAR) AS documento_serie_det,CAST('' AS VARCHAR) AS documento_correlativo_det,GETDATE() AS fecha_det,CAST(0.0 AS DECIMAL) AS base_imponible,CAST(0.0 AS DECIMAL) AS valor_retenido,CAST('' AS VARCHAR) AS total_valor_retenido_letras"


        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Dim ds As New DataSet

        Try

            dbCommand.CommandTimeout = 100000000
            ds = db.ExecuteDataSet(dbCommand)
            ds.Tables(0).Rows.Clear()
            ds.Tables(0).AcceptChanges()
            ' TB_COMPROBANTE_RETENCION is distinct from TB_COMPROBANTE_RETENCION_ECUADOR, so
            ' consumers must ask for the exact name.
            ds.Tables(0).TableName = "TB_COMPROBANTE_RETENCION"

            Return ds

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
